' Downloads buy invoices from a remote e-invoicing service through a proxy and passes each batch
' to the application's standard e-invoice importer. ImportData reads the credentials from owner
' options, which plugin properties can override, and builds a folder tree under the application
' data folder. It then loops: it fetches a batch, saves it as XML, imports it with a plugin made
' by the default plugin factory, moves the file to the imported or error folder, and reports the
' received invoice ids back. Every failure and the final result go through one error label, which
' notifies the host callback and shows a message box. The constructors set the licence and
' no-file-dialog properties before the host calls ImportData.
Option Compare Text
Option Explicit On
Imports System.Xml
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFPluginNET
Imports Mellaria.SAF.SAFEInvoiceImpExpNET
Imports Mellaria.SAF.SAFFitekProxy
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' The ProgId lets COM clients create this class by name.
''' </summary>
<System.Runtime.InteropServices.ProgId("SAFEAKImpExpNET.FitekInvImp")> _
Public Class FitekInvImp
     Implements ISAFImportExportNET

    ''' <summary>
    ''' Set by the host through Callback and handed on to each inner importer; when it is Nothing,
    ''' ImportData shows no notification or message box and writes no final log entry.
    ''' </summary>
    Private mCallback As ISAFCallback
    ''' <summary>
    ''' Created during initialization; ImportData reads override keys from it and forwards its
    ''' SAFType value to every inner importer.
    ''' </summary>
    Private mProperties As Mellaria.SAF.SAFParamsTypeLib.ISAFParams
    Private mSAFConnect As Mellaria.SAF.SAFTypeLibNET.ISAFConnect
    Private domOB As XmlDocument

    Private domE_Invoice, domInvoice  As XmlNode

    Private mDocTypeID As Integer
    Private mDocSeriesID As Integer
    Private mOwnerID As Integer
    Private mArticleID As Integer
    Private mCompanyID As Integer
    ''' <summary>
    ''' Collects the error text for the current ImportData run; when it is empty at the error label,
    ''' the run counts as a success.
    ''' </summary>
    Private mErrText As String
    ''' <summary>
    ''' Prefix used for option keys, the folder name under the data root and the log file name; both
    ''' constructors set it to the same fixed value.
    ''' </summary>
    Private tType As String


    Property IsNETPlugin() As Boolean Implements ISAFImportExportNET.IsNETPlugin
    Property Mode() As String Implements ISAFImportExportNET.Mode


    Public Function SetOptions(ByVal SAFObject As ISAFObject, ByVal Selection As Object) As Boolean Implements ISAFImportExportNET.SetOptions

    End Function

    Private WriteOnly Property Callback() As ISAFCallback Implements ISAFImportExportNET.Callback
        Set(ByVal mvarValue As ISAFCallback)
            mCallback = mvarValue
        End Set
    End Property
    Private ReadOnly Property ImportFileMask() As String Implements ISAFImportExportNET.ImportFileMask
        Get
            ' The host's file mask comes from a localized string, not from a constant.
            ImportFileMask = SStr(UIStrings.safStrings.strFileMask, "", "")
        End Get
    End Property
    Private Property Properties() As Mellaria.SAF.SAFParamsTypeLib.ISAFParams Implements ISAFImportExportNET.Properties
        Get
            Properties = mProperties
        End Get
        Set(ByVal mvarParams As Mellaria.SAF.SAFParamsTypeLib.ISAFParams)
            mProperties = mvarParams
        End Set
    End Property

    ''' <summary>
    ''' NoFileDialog tells the host not to ask for a file; ImportData builds its own file names for
    ''' each downloaded batch.
    ''' </summary>
    Private Sub Class_Initialize_Renamed()
        mProperties = Mellaria.SAF.VB6Helper.VB6Helper.CreateParams()
        ParamsValue(mProperties, "NeedLicense") = Mellaria.SAF.SAFTypeLibNET.SAFServerAttributeEnum.FileExportFormatTechTest
        ParamsValue(mProperties, "NoFileDialog") = True
    End Sub
    ''' <summary>
    ''' Both constructors run the same initialization and set the same prefix, so the instance
    ''' behaves the same whichever one is used.
    ''' </summary>
    Public Sub New(Optional ByVal pType As String = "")
        MyBase.New()
        Class_Initialize_Renamed()
        tType = "Fitek"
    End Sub

    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
        tType = "Fitek"
    End Sub
    Private Sub Class_Terminate_Renamed()

        mProperties = Nothing
    End Sub
    Private Function ImportData(ByVal SAFConnect As SAFTypeLibNET.ISAFConnect, ByVal FileName As String) As Object Implements ISAFImportExportNET.ImportData
        Dim tdir As String

        Dim mPassPhrase As String
        Dim mIdentifier As String = ""
        Dim mEAKInvoices As Dictionary(Of String, String)
        Dim mImpFileName As String
        Dim mImport As ISAFImportExportNET
        Dim CompanyRegNo As String = ""
        Dim DefPlugin As ISAFPluginNET
        Dim xmlFormat As String
        Dim xmlFilename As String
        Dim MsgReplace As Boolean

        Dim rsOwner As ISAFObject
        Dim iEInvoiceCount As Integer
        Dim fitekProxy As clsProxy
        Dim aInvoices As String

        mIdentifier = ""
        CompanyRegNo = ""

        On Error GoTo Err_Renamed

        mErrText = SStr(UIStrings.safStrings.str_ErrDataError)
        mSAFConnect = SAFConnect

        ' Owner options give the defaults; any matching key in mProperties replaces them, so a
        ' caller can run with other credentials without changing the stored options.
        Dim sUser As String = Convert.ToString(mSAFConnect.GetOption(0, "Owner", tType & "Username", "", False))
        mPassPhrase = Convert.ToString(mSAFConnect.GetOption(0, "Owner", tType & "Passphrase", "", False))
        Dim sURL As String = Convert.ToString(mSAFConnect.GetOption(0, "Owner", tType & "Url", "", False))

        If (mProperties.Exists(tType & "Username")) Then
            sUser = Convert.ToString(ParamsValue(mProperties, tType & "Username"))
        End If
        If (mProperties.Exists(tType & "Passphrase")) Then
            mPassPhrase = Convert.ToString(ParamsValue(mProperties, tType & "Passphrase"))
        End If
        If (mProperties.Exists(tType & "Identifier")) Then
            mIdentifier = Convert.ToString(ParamsValue(mProperties, tType & "Identifier"))
        End If
        ' The checks run in order (passphrase, URL, user name), so only the first missing value is
        ' reported; Err.Description is empty here, so the message is just mErrText.
        If (mPassPhrase = "") Then
            mErrText = SStr(UIStrings.safStrings.str_ErrPassPhraseNotDefined)
            GoTo Err_Renamed
        End If

        If (sURL = "") Then
            mErrText = SStr(UIStrings.safStrings.str_ErrURLNotDefined)
            GoTo Err_Renamed
        End If

        If (sUser.Length = 0) Then
            mErrText = SStr(UIStrings.safStrings.str_ErrUsernameNotDefined)
            GoTo Err_Renamed
        End If
        tdir = Globals.GetAppDataFolder()
        If Not System.IO.Directory.Exists(tdir) Then
            mErrText = SStr(UIStrings.safStrings.str_AppDataNotExist)
            GoTo Err_Renamed
        End If

        ' A trailing backslash is added so every later concatenation such as tdir & "...\SAF"
        ' gives a valid path.
        If (Microsoft.VisualBasic.Strings.Right(tdir, 1) <> "\") Then
            tdir = tdir & "\"
        End If
        If Not System.IO.Directory.Exists(tdir & "Mellaria") Then
            System.IO.Directory.CreateDirectory(tdir & "Mellaria")
        End If
        If Not System.IO.Directory.Exists(tdir & "Mellaria\SAF") Then
            System.IO.Directory.CreateDirectory(tdir & "Mellaria\SAF")
        End If
        ' RootPath is set before InitPaths is called, and the Globals folder paths read afterwards
        ' are joined onto tdir and created if missing.
        Globals.RootPath = "Mellaria\SAF\" & tType
        If Not System.IO.Directory.Exists(tdir & Globals.RootPath) Then
            System.IO.Directory.CreateDirectory(tdir & Globals.RootPath)
        End If
        Globals.InitPaths()

        If Not (System.IO.Directory.Exists(tdir & Globals.ExpErrorsPath)) Then
            System.IO.Directory.CreateDirectory(tdir & Globals.ExpErrorsPath)
        End If
        If Not (System.IO.Directory.Exists(tdir & Globals.ImpErrorsPath)) Then
            System.IO.Directory.CreateDirectory(tdir & Globals.ImpErrorsPath)
        End If

        If Not (System.IO.Directory.Exists(tdir & Globals.ExportPath)) Then
            System.IO.Directory.CreateDirectory(tdir & Globals.ExportPath)
        End If
        If Not (System.IO.Directory.Exists(tdir & Globals.ImportPath)) Then
            System.IO.Directory.CreateDirectory(tdir & Globals.ImportPath)
        End If
        If Not (System.IO.Directory.Exists(tdir & Globals.ImportedPath)) Then
            System.IO.Directory.CreateDirectory(tdir & Globals.ImportedPath)
        End If
        If Not (System.IO.Directory.Exists(tdir & Globals.SentPath)) Then
            System.IO.Directory.CreateDirectory(tdir & Globals.SentPath)
        End If

        ' The identifier is part of the name, so runs with different identifiers log to separate
        ' files; with identifier 2 the name ends in "Receive2.log".
        Globals.mLogFileName = tdir & "Mellaria\SAF\" & tType & "\" & tType & "Receive" & mIdentifier & ".log"

        ' CompanyRegNo stays empty when the query returns no row, and the proxy is still
        ' initialized with it.
        rsOwner = mSAFConnect.Parent.InitObject("select regno from grcompany where id=(select dbo.getOption(0,'owner','grcompany',''))", "", "", "", SAFRecordSetType.safRSTDefault)
        If (Not rsOwner.EOF) Then
            CompanyRegNo = Convert.ToString(rsOwner.Field("regno"))
        End If
        fitekProxy = New clsProxy
        fitekProxy.Init(sUser, mPassPhrase, sURL, CompanyRegNo)

        xmlFormat = Convert.ToString(mSAFConnect.GetUserOption(0, "E_Invoice", "EAKXMLFormat", "", False))

        ' Checking the count before the loop catches a login or connection error early; a count of
        ' zero is stored as a fixed sentinel text that the error handler later matches.
        iEInvoiceCount = fitekProxy.GetBuyInvoicesCount()
        If (fitekProxy.LastError <> "") Then
            mErrText = fitekProxy.LastError
                 GoTo Err_Renamed
        End If
        If (iEInvoiceCount = 0) Then
                 mErrText = "No invoices to return"
            GoTo Err_Renamed
        End If
        ' Each pass downloads one batch and then asks for the count again, so the loop ends only
        ' when the service reports zero remaining invoices.
        While (iEInvoiceCount > 0)
            Randomize()
            ' The file name is a timestamp plus a number from 0 to 99; if Rnd() returns 0.537,
            ' Int(53.7) gives 53 and the name ends "_53.xml".
            xmlFilename = Mellaria.SAF.VB6Helper.VB6Helper.Vb6Format(Now, "DDMMYYYYHHNNSS") & "_" & Int(Rnd() * 100) & ".xml"
            mImpFileName = tdir & Globals.ImportPath & "\" & xmlFilename
            ' LastError is cleared so an error text left from an earlier pass does not stop this
            ' one.
            fitekProxy.LastError = ""
            aInvoices = fitekProxy.GetBuyInvoices()
            iEInvoiceCount = fitekProxy.GetBuyInvoicesCount()
            If (fitekProxy.LastError <> "") Then
                mErrText = SStr(UIStrings.safStrings.str_ErrDataLoad) & vbNewLine & fitekProxy.LastError
                GoTo Err_Renamed
            End If
            ' An empty batch while the count was still positive is treated as a load error.
            If (aInvoices = "") Then
                mErrText = SStr(UIStrings.safStrings.str_ErrDataLoad) & vbNewLine & fitekProxy.LastError
                GoTo Err_Renamed
            End If
            ' Both the return value of SaveXML and the file's existence on disk must confirm the
            ' write before the importer is given the path.
            If (Not (SaveXML(mImpFileName, aInvoices))) Then
                 mErrText = SStr(UIStrings.safStrings.str_ErrCannotCreateFile) & mImpFileName
                GoTo Err_Renamed
            End If
            If Not System.IO.File.Exists(mImpFileName) Then
                 mErrText = SStr(UIStrings.safStrings.str_ErrCannotCreateFile) & mImpFileName
                GoTo Err_Renamed
            End If

            ' A new importer is made for every batch, so no state carries over between files; only
            ' the callback and SAFType come from this instance.
            DefPlugin = New SAFEInvoiceImpExpNET.DefaultPlugin
            mImport = DefPlugin.CreatePlugin("EInvoiceImp", gSAFLanguage)

            ParamsValue(mImport.Properties, "SAFType") = ParamsValue(mProperties, "SAFType")
            ParamsValue(mImport.Properties, "EAK") = True
            ParamsValue(mImport.Properties, "KI") = True

            ParamsValue(mImport.Properties, "Operator") = "Fitek"
            mImport.Callback = mCallback
            mImport.ImportData(mSAFConnect, mImpFileName)
            ' A non-empty EAKError sends the file to the import-errors folder and writes it to the
            ' log; otherwise the file goes to the imported folder. Either way the import folder is
            ' left empty.
            If ((Convert.ToString(ParamsValue(mImport.Properties, "EAKError"))) <> "") Then
                WriteLog(Convert.ToString(ParamsValue(mImport.Properties, "EAKError")), False)
                System.IO.File.Move(mImpFileName, tdir & Globals.ImpErrorsPath & "\" & xmlFilename)
            Else
                System.IO.File.Move(mImpFileName, tdir & Globals.ImportedPath & "\" & xmlFilename)
            End If
            ' Ids are reported even when EAKError was set, for whatever invoices the importer
            ' listed. A failed report stops the loop with the operator's reason.
            If mImport.Properties.Exists("EAKInvoices") Then
                mEAKInvoices = ParamsValue(mImport.Properties, "EAKInvoices")
                If (fitekProxy.SendExternalIdsDict(mEAKInvoices) Is Nothing) Then
                    mErrText = SStr(UIStrings.safStrings.str_ErrDataLoad) & vbNewLine & fitekProxy.LastError
                    GoTo Err_Renamed
                End If
            End If
            ' Per-batch references are released before the next pass creates new ones.
            mImport = Nothing
            DefPlugin = Nothing
            mEAKInvoices = Nothing
        End While

        ' On the success path both mErrText and Err are cleared before control falls through to
        ' the label, which the handler reads as success.
        mErrText = ""
        Err.Clear()
        ' Process error in importing opened files
Err_Renamed:
        ' A runtime error caught by On Error adds its description to any text already set; Resume
        ' Next then keeps errors during cleanup from jumping back here.
        If Err.Description <> "" Then mErrText = mErrText & vbNewLine & Err.Description
        On Error Resume Next
        fitekProxy = Nothing
        If (mErrText <> "") Then
            mImport = Nothing
            DefPlugin = Nothing
            mEAKInvoices = Nothing
        End If
        ' The success path sends the finish notification and then, in the normal case, the
        ' localized import-OK message.
        If mErrText = "" Then
            If Not mCallback Is Nothing Then
                Call mCallback.Notify(124, enuSAFNotifies.safNotifyFinish, "", Nothing)
                If MsgReplace Then

                Else
                    Call mCallback.MsgBox(124, SStr(UIStrings.safStrings.str_ImportOK), SAFMsgBoxStyle.SAFMsgBoxOK, "", "", 0)
                End If
            End If
        Else
            If Not mCallback Is Nothing Then
                Call mCallback.Notify(124, enuSAFNotifies.safNotifyFinish, " ", Nothing)
                ' The sentinel set when the count is zero is found by a case-insensitive substring
                ' match and replaced by its localized message.
                If InStr(1, mErrText, "No invoices to return", CompareMethod.Text) > 0 Then
                    Call mCallback.MsgBox(124, SStr(UIStrings.safStrings.str_NoInvoicesToReturnFitek) & vbNewLine & Err.Description, SAFMsgBoxStyle.SAFMsgBoxOK Or SAFMsgBoxStyle.SAFMsgBoxIconExclamation, "", "", 0)
                Else
                    Call mCallback.MsgBox(124, mErrText & vbNewLine & Err.Description, SAFMsgBoxStyle.SAFMsgBoxOK Or SAFMsgBoxStyle.SAFMsgBoxIconExclamation, "", "", 0)
                End If
                ' The error is logged only inside the callback branch, together with any runtime
                ' error description.
                WriteLog(mErrText & vbNewLine & Err.Description, False)

            End If
        End If
        ' Err is cleared at the end so no error state is left over for the host after this call
        ' returns.
        Err.Clear()

    End Function
    Public Function ExportData(ByVal SAFObject As SAFTypeLibNET.ISAFObject, ByVal Selection As Object, ByVal FileName As String) As Object Implements ISAFImportExportNET.ExportData


    End Function

End Class
