' Downloads incoming e-invoices from the EAK or Envoice operator over SOAP and imports them
' through the host's e-invoice import plugin, as a host import/export plugin. The constructor type
' picks both the SOAP client and the option-name prefix (tType), and every credential, URL and
' last-import-date lookup in ImportData is keyed by that prefix. ImportData checks its settings,
' builds the folder tree under the application data folder, then repeats batches: fetch since the
' last timestamp, save the XML, import it, file it away and confirm it to the operator. All
' failures converge on the CHYBA label, which reports through the callback and the log. Option
' Compare Text makes the string tests below, including =, Like and InStr, case-insensitive.
Option Compare Text
Option Explicit On
Imports System.Xml
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFEInvoiceImpExpNET
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.VB6Helper
Imports Mellaria.SAF.SAFPluginNET
''' <summary>
''' The ProgID lets the host create this plugin by name through COM.
''' </summary>
<System.Runtime.InteropServices.ProgId("EAKInvImp_NET.EAKInvImp")>
Public Class EAKInvImp
    Implements Mellaria.SAF.SAFPluginNET.ISAFImportExportNET

    ''' <summary>
    ''' Stored by the Callback setter, then used for the closing notification and message boxes and
    ''' handed to each inner importer.
    ''' </summary>
    Private mCallback As SAFTypeLibNET.ISAFCallback
    Private mProperties As ISAFParams
    Private mSAFConnect As ISAFConnect
    Private domOB As XmlDocument
    Private domE_Invoice As XmlNode
    Private domInvoice As XmlNode

    Private mDocTypeID As Integer
    Private mDocSeriesID As Integer
    Private mOwnerID As Integer
    Private mArticleID As Integer
    Private mCompanyID As Integer
    ''' <summary>
    ''' Pending error message: empty at the CHYBA label means the run succeeded.
    ''' </summary>
    Private mErrText As String
    ''' <summary>
    ''' True selects the Envoice SOAP client and the Envoice operator flag for the importer.
    ''' </summary>
    Private bEnvoice As Boolean
    ''' <summary>
    ''' Prefix for option and property names, such as EAKUrl or EnvoicePassphrase, and the name of
    ''' the working subfolder.
    ''' </summary>
    Private tType As String


    Private WriteOnly Property IISAFImportExportNET_Callback As SAFTypeLibNET.ISAFCallback Implements Mellaria.SAF.SAFPluginNET.ISAFImportExportNET.Callback
        Set(ByVal value As SAFTypeLibNET.ISAFCallback)
            mCallback = value
        End Set
    End Property

    Private ReadOnly Property IISAFImportExportNET_ImportFileMask As String Implements Mellaria.SAF.SAFPluginNET.ISAFImportExportNET.ImportFileMask
        Get
            IISAFImportExportNET_ImportFileMask = SStr(UIStrings.safStrings.strFileMask, "", "")
        End Get
    End Property

    ''' <summary>
    ''' Callers may set tType-prefixed Username, Passphrase, Identifier and LastImportDateOptionName
    ''' here, and SAFType is passed on to the inner importer.
    ''' </summary>
    Private Property IISAFImportExportNET_Properties As SAFParamsTypeLib.ISAFParams Implements Mellaria.SAF.SAFPluginNET.ISAFImportExportNET.Properties
        Get
            IISAFImportExportNET_Properties = mProperties
        End Get
        Set(ByVal value As SAFParamsTypeLib.ISAFParams)
            mProperties = value
        End Set
    End Property


    ''' <summary>
    ''' NoFileDialog is set because ImportData never reads its FileName argument and names its own
    ''' files.
    ''' </summary>
    Private Sub Class_Initialize_Renamed()
        mProperties = Mellaria.SAF.VB6Helper.VB6Helper.CreateParams()
        mProperties.set_ParamsValue("NeedLicense", SAFServerAttributeEnum.SAE_NEED_LICENSE)
        mProperties.set_ParamsValue("NoFileDialog", True)
    End Sub


    ''' <summary>
    ''' Only "Envoice", matched in any letter case, enables Envoice mode, and tType then keeps the
    ''' caller's spelling. Any other value falls back to EAK.
    ''' </summary>
    Public Sub New(Optional pType As String = "")
        Class_Initialize_Renamed()
        If pType = "Envoice" Then
            bEnvoice = True
            tType = pType
        Else
            bEnvoice = False
            tType = "EAK"
        End If
    End Sub

    Public Sub New()
        Class_Initialize_Renamed()
        bEnvoice = False
        tType = "EAK"

    End Sub

    Private Sub Class_Terminate_Renamed()
        mProperties = Nothing
    End Sub

    ''' <summary>
    ''' Runs batches until the SOAP client reports the last document. It returns Nothing, because
    ''' the function value is never assigned.
    ''' </summary>
    Private Function IISAFImportExportNET_ImportData(SAFConnect As Mellaria.SAF.SAFTypeLibNET.ISAFConnect, FileName As String) As Object Implements Mellaria.SAF.SAFPluginNET.ISAFImportExportNET.ImportData
        Dim tAppDataPath As String
        Dim mLastTS As String
        Dim lclDocs As Dictionary(Of String, String)

        Dim bAllReceived As Boolean

        Dim vURL As String
        Dim vXMLContent As String = ""
        Dim vLastImportDate As String
        Dim vEAKXMLFormat As String
        Dim vFileName As String
        Dim vIdentifier As String
        Dim vUsername As String
        Dim mSOAP As SOAPInterface

        Dim mLastdate As String
        Dim mImport As ISAFImportExportNET
        Dim pluginFactory As ISAFPluginNET
        Dim tFilename As String
        Dim vPassPhrase As String

        mLastdate = ""
        vIdentifier = ""

        ' Any runtime error jumps to CHYBA. It keeps the generic data-error text set just below
        ' and appends Err.Description to it.
        On Error GoTo CHYBA

        mErrText = SStr(UIStrings.safStrings.str_ErrDataError)

        mSAFConnect = SAFConnect


        ' Owner-level options give the defaults, and the tType-prefixed properties checked below
        ' override the passphrase.
        vPassPhrase = Convert.ToString(mSAFConnect.GetOption(0, "Owner", tType & "Passphrase", ""))
        vURL = Convert.ToString(mSAFConnect.GetOption(0, "Owner", tType & "Url", ""))
        ' By default the user option holding the last timestamp is named tType plus
        ' "LastImportDate", for example EAKLastImportDate.
        vLastImportDate = tType & "LastImportDate"

        If mProperties.Exists(tType & "Username") Then
            vUsername = Convert.ToString(mProperties.get_ParamsValue(tType & "Username"))
        End If

        If mProperties.Exists(tType & "Passphrase") Then
            vPassPhrase = Convert.ToString(mProperties.get_ParamsValue(tType & "Passphrase"))
        End If

        If mProperties.Exists(tType & "Identifier") Then
            vIdentifier = Convert.ToString(mProperties.get_ParamsValue(tType & "Identifier"))
        End If
        If mProperties.Exists(tType & "LastImportDateOptionName") Then
            vLastImportDate = Convert.ToString(mProperties.get_ParamsValue(tType & "LastImportDateOptionName"))
        End If

        ' The passphrase and URL are checked before any folder is created or any SOAP call is
        ' made.
        If vPassPhrase = "" Then
            mErrText = SStr(UIStrings.safStrings.str_ErrPassPhraseNotDefined)
            GoTo CHYBA
        End If

        If vURL = "" Then
            mErrText = SStr(UIStrings.safStrings.str_ErrURLNotDefined)
            GoTo CHYBA
        End If

        tAppDataPath = GetAppDataFolder()

        If Not System.IO.Directory.Exists(tAppDataPath) Then
            mErrText = SStr(UIStrings.safStrings.str_AppDataNotExist)
            GoTo CHYBA
        Else
            ' A trailing backslash is ensured so that the folder names can be appended by plain
            ' concatenation.
            If Right(tAppDataPath, 1) <> "\" Then
                tAppDataPath = tAppDataPath & "\"
            End If

            If Not System.IO.Directory.Exists(tAppDataPath & "Mellaria") Then
                System.IO.Directory.CreateDirectory(tAppDataPath & "Mellaria")
            End If
            If Not System.IO.Directory.Exists(tAppDataPath & "Mellaria\SAF") Then
                System.IO.Directory.CreateDirectory(tAppDataPath & "Mellaria\SAF")
            End If
            ' RootPath is assigned before InitPaths is called, and the Globals folder paths are
            ' read only after that call.
            RootPath = "Mellaria\SAF\" & tType
            If Not System.IO.Directory.Exists(tAppDataPath & RootPath) Then
                System.IO.Directory.CreateDirectory(tAppDataPath & RootPath)
            End If

            InitPaths()

            If Not System.IO.Directory.Exists(tAppDataPath & Globals.ExpErrorsPath) Then
                System.IO.Directory.CreateDirectory(tAppDataPath & Globals.ExpErrorsPath)
            End If
            If Not System.IO.Directory.Exists(tAppDataPath & Globals.ImpErrorsPath) Then
                System.IO.Directory.CreateDirectory(tAppDataPath & Globals.ImpErrorsPath)
            End If
            If Not System.IO.Directory.Exists(tAppDataPath & Globals.ExportPath) Then
                System.IO.Directory.CreateDirectory(tAppDataPath & Globals.ExportPath)
            End If
            If Not System.IO.Directory.Exists(tAppDataPath & Globals.ImportPath) Then
                System.IO.Directory.CreateDirectory(tAppDataPath & Globals.ImportPath)
            End If
            If Not System.IO.Directory.Exists(tAppDataPath & Globals.ImportedPath) Then
                System.IO.Directory.CreateDirectory(tAppDataPath & Globals.ImportedPath)
            End If
            If Not System.IO.Directory.Exists(tAppDataPath & Globals.SentPath) Then
                System.IO.Directory.CreateDirectory(tAppDataPath & Globals.SentPath)
            End If


            ' With tType EAK and identifier 2 this gives ...\Mellaria\SAF\EAK\EAKReceive2.log. An
            ' empty identifier gives EAKReceive.log.
            mLogFileName = tAppDataPath & "Mellaria\SAF\" & tType & "\" & tType & "Receive" & vIdentifier & ".log"


            ' Both clients are used only through SOAPInterface, so the rest of the loop does not
            ' depend on the operator.
            If bEnvoice = True Then
                mSOAP = New clsSOAP_Envoice
            Else
                mSOAP = New clsSOAP_EAK
            End If


            mSOAP.AuthPhrase = vPassPhrase
            mSOAP.URL = vURL

            bAllReceived = True
            ' If the user option has never been saved, the download starts from the default value
            ' passed here.
            mLastdate = Convert.ToString(mSAFConnect.GetUserOption(0, "E-Invoice", vLastImportDate, "01-01-2000 00:00:00"))

            vEAKXMLFormat = Convert.ToString(mSAFConnect.GetUserOption(0, "E_Invoice", "EAKXMLFormat", ""))
            ' Each pass handles one batch. The loop continues while LastDocument reports False.
            Do
                ' Randomize reseeds from the timer, so the suffix below varies between runs.
                Randomize()

                ' Gives a fourteen-digit day-month-year-hour-minute-second stamp, then an
                ' underscore, a number from 0 to 99 and .xml. Two batches in the same second
                ' collide only if their suffixes match.
                vFileName = Vb6Format(Now, "DDMMYYYYHHNNSS") & "_" & Int(Rnd() * 100) & ".xml"
                tFilename = tAppDataPath & Globals.ImportPath & "\" & vFileName


                mSOAP.Since = mLastdate


                ' The batch text comes back in vXMLContent. On failure, the operator's Result text
                ' is added to the message.
                If mSOAP.ReceiveInvoices(vXMLContent, vEAKXMLFormat) = False Then
                    mErrText = SStr(UIStrings.safStrings.str_ErrDataLoad) & vbNewLine & mSOAP.Result
                    GoTo CHYBA
                End If

                ' The new timestamp moves the in-memory start point even when it is not saved
                ' below.
                mLastTS = mSOAP.LastTS
                mLastdate = mLastTS

                bAllReceived = mSOAP.LastDocument

                mSOAP.Since = mLastdate

                If SaveXML(tFilename, vXMLContent) = False Then
                    mErrText = SStr(UIStrings.safStrings.str_ErrCannotCreateFile) & tFilename
                    GoTo CHYBA
                End If

                ' The file is checked as well, because the importer reads from this path rather
                ' than from memory.
                If System.IO.File.Exists(tFilename) = False Then
                    mErrText = SStr(UIStrings.safStrings.str_ErrCannotCreateFile) & tFilename

                    GoTo CHYBA
                End If

                ' A fresh importer is created for each batch and released at the end of the pass,
                ' so no properties carry over between batches.
                pluginFactory = New Mellaria.SAF.SAFEInvoiceImpExpNET.DefaultPlugin
                mImport = pluginFactory.CreatePlugin("EInvoiceImp", gSAFLanguage)
                mImport.Properties.set_ParamsValue("SAFType", mProperties.get_ParamsValue("SAFType"))
                mImport.Properties.set_ParamsValue("EAK", True)

                If bEnvoice Then
                    mImport.Properties.set_ParamsValue("Operator", "Envoice")
                Else
                    mImport.Properties.set_ParamsValue("Operator", "EAK")
                End If
                mImport.Callback = mCallback
                mImport.ImportData(mSAFConnect, tFilename)
                ' The timestamp is reordered from yyyy-mm-dd...: for example, yyyy-mm-ddThh:nn:ss
                ' becomes dd-mm-yyyy hh:nn:ss, because Mid from character 12 skips the separator.
                ' A value without dashes is not saved.
                If mLastTS Like "*-*-*" Then
                    mLastTS = Mid(mLastTS, 9, 2) & "-" & Mid(mLastTS, 6, 2) & "-" & Left(mLastTS, 4) & " " & Mid(mLastTS, 12)

                    ' The timestamp is saved once the batch has been imported, so a batch that
                    ' could not be saved or imported is fetched again on the next run.
                    mSAFConnect.SetUserOption(0, "E-Invoice", vLastImportDate, mLastTS)
                End If
                ' A non-empty EAKError from the importer sends the file, under the same name, to
                ' the import-errors folder and writes it to the log. Otherwise the file goes to
                ' the imported folder.
                If Convert.ToString(mImport.Properties.get_ParamsValue("EAKError")) <> "" Then
                    WriteLog(Convert.ToString(mImport.Properties.get_ParamsValue("EAKError")), False)
                    System.IO.File.Move(tFilename, tAppDataPath & Globals.ImpErrorsPath & "\" & vFileName)
                Else
                    System.IO.File.Move(tFilename, tAppDataPath & Globals.ImportedPath & "\" & vFileName)
                End If
                ' Invoices the importer registered are confirmed to the operator even when
                ' EAKError was set. A False result stops the loop with the operator's reason.
                If mImport.Properties.Exists("EAKInvoices") Then
                    lclDocs = mImport.Properties.get_ParamsValue("EAKInvoices")
                    If mSOAP.SendRegisteredInvoices(lclDocs) = False Then
                        mErrText = SStr(UIStrings.safStrings.str_ErrDataLoad) & vbNewLine & mSOAP.Result
                        GoTo CHYBA
                    End If
                End If

                mImport = Nothing
                pluginFactory = Nothing
                lclDocs = Nothing

                ' A False LastDocument means more batches are waiting, so the loop runs again from
                ' the updated Since value.
                If bAllReceived = False Then
                    bAllReceived = True
                Else
                    Exit Do
                End If
            Loop
            ' This point is reached only on success. Clearing both values makes the CHYBA block
            ' take the success branch.
            mErrText = ""
            Err.Clear()
        End If

CHYBA:


        ' For the explicit GoTo cases Err.Description is normally empty, so only mErrText is
        ' reported.
        If Err.Description <> "" Then
            mErrText = mErrText & vbNewLine & Err.Description
        End If
        ' Resume Next keeps the cleanup and the notifications from raising a further error.
        On Error Resume Next

        mSOAP = Nothing

        If mErrText <> "" Then
            mImport = Nothing
            pluginFactory = Nothing
            lclDocs = Nothing
        End If

        If mErrText = "" Then
            If Not mCallback Is Nothing Then
                mCallback.Notify(124, SAFTypeLibNET.enuSAFNotifies.SNOTIFY_CONFIRM)
            End If
        Else
            If Not mCallback Is Nothing Then
                mCallback.Notify(124, SAFTypeLibNET.enuSAFNotifies.SNOTIFY_CONFIRM, " ")
                ' When the operator's result says there is nothing new, an information box naming
                ' the start timestamp is shown instead of an error box. The message is still
                ' written to the log.
                If InStr(1, mErrText, "No invoices to return") > 0 Then
                    mCallback.MsgBox(124, SStr(UIStrings.safStrings.str_NoInvoicesToReturn, mLastdate) & vbNewLine & Err.Description, SAFTypeLibNET.SAFMsgBoxStyle.SMSGBOX_ICONINFORMATION)
                Else
                    mCallback.MsgBox(124, mErrText & vbNewLine & Err.Description, SAFTypeLibNET.SAFMsgBoxStyle.SMSGBOX_ICONERROR)
                End If
                WriteLog(mErrText & vbNewLine & Err.Description, False)

            End If
        End If
        ' Leaves no pending error for the host after the messages have been shown.
        Err.Clear()
    End Function

    ''' <summary>
    ''' Export is not performed, and Nothing is returned.
    ''' </summary>
    Function ExportData(SAFObject As SAFTypeLibNET.ISAFObject, Selection As Object, FileName As String) As Object Implements Mellaria.SAF.SAFPluginNET.ISAFImportExportNET.ExportData
        Return Nothing

    End Function

    Public Property IsNETPlugin As Boolean Implements SAFPluginNET.ISAFImportExportNET.IsNETPlugin
    Public Property Mode As String Implements SAFPluginNET.ISAFImportExportNET.Mode

    ''' <summary>
    ''' Returns False, the default value of a Boolean function with an empty body.
    ''' </summary>
    Public Function SetOptions(SAFObject As SAFTypeLibNET.ISAFObject, Selection As Object) As Boolean Implements SAFPluginNET.ISAFImportExportNET.SetOptions

    End Function


End Class
