' Imports sale invoices from an e-invoice operator (EAK or Envoice) for the current owner and
' hands each downloaded batch to a separate e-invoice import plugin. ImportData reads connection
' options and prepares a folder tree under the application data folder. It then loops: it asks the
' SOAP client for invoices since the last timestamp, saves the reply as an XML batch file, imports
' that file through the plugin, stores the new timestamp and moves the file to an imported or
' error folder. The loop repeats until the client reports the last document, and any failure jumps
' to one error block that reports through the callback and the log. Option Compare Text makes
' every string comparison here case-insensitive.
Option Compare Text

Imports System.IO
Imports System.IO.File
Imports Mellaria.SAF.SAFEAKImpExpNET.UIStrings
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFPluginNET
Imports Mellaria.SAF.VB6Helper
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' Registers the class for COM under this ProgId so a host can create it by name.
''' </summary>
<System.Runtime.InteropServices.ProgId("EAKInvImp_NET.EAKSaleInvImp")> _
Public Class EAKSaleInvImp
   Implements ISAFImportExportNET

   ''' <summary>
   ''' Set by the host and passed on unchanged to each inner import plugin, so messages from both go
   ''' to the same place.
   ''' </summary>
   Private mCallback As ISAFCallback
 Private mProperties As ISAFParams
  Private mSAFConnect As ISAFConnect


  Private domOB As System.Xml.XmlDocument
  Private domE_Invoice As System.Xml.XmlNode
  Private domInvoice As System.Xml.XmlNode

  Private mDocTypeID As Integer
  Private mDocSeriesID As Integer
  Private mOwnerID As Integer
  Private mArticleID As Integer
  Private mCompanyID As Integer

  ''' <summary>
  ''' ImportData sets a generic text first and replaces it with a specific one before each jump to
  ''' the error block. It is cleared only when the loop ends normally.
  ''' </summary>
  Private mErrText As String
  Dim bEnvoice As Boolean
  ''' <summary>
  ''' Either "EAK" or the pType given to New. It is the prefix for option and property names, for
  ''' the folder under Mellaria\SAF and for the log file name.
  ''' </summary>
  Dim tType As String

  Friend WriteOnly Property Callback() As ISAFCallback Implements ISAFImportExportNET.Callback
      Set(ByVal Value As ISAFCallback)
         mCallback = Value
      End Set
  End Property

  Friend ReadOnly Property ImportFileMask() As String Implements ISAFImportExportNET.ImportFileMask
      Get
         ImportFileMask = SStr(safStrings.strFileMask, "", "")
      End Get
  End Property

  Friend Property Properties() As ISAFParams Implements ISAFImportExportNET.Properties
      Get
         Properties = mProperties
      End Get
      Set(ByVal Value As ISAFParams)
         mProperties = Value
      End Set
  End Property

   ''' <summary>
   ''' Sets the flags every instance starts with. NoFileDialog is True because ImportData ignores
   ''' FileName and builds its own batch files.
   ''' </summary>
   Private Sub Class_Initialize_Renamed()
      mProperties = CreateParams()

      SAFServFunctions.ParamsValue(mProperties, "NeedLicense") = SAFServerAttributeEnum.saServerNeedLicense
         SAFServFunctions.ParamsValue(mProperties, "NoFileDialog") = True
   End Sub

   ''' <summary>
   ''' With Option Compare Text, "envoice" in any case selects the Envoice client, but tType keeps
   ''' the text exactly as passed, so option names are built from that spelling.
   ''' </summary>
   Public Sub New(Optional ByVal pType As String = "")
      Class_Initialize_Renamed()
      If pType = "Envoice" Then
         bEnvoice = True
         tType = pType
      Else
         bEnvoice = False
         tType = "EAK"
      End If
   End Sub
   ''' <summary>
   ''' Gives COM creation through the ProgId a parameterless constructor; this path always selects
   ''' EAK.
   ''' </summary>
   Public Sub New()
      Class_Initialize_Renamed()
         bEnvoice = False
         tType = "EAK"
   End Sub

    Private Sub Class_Terminate_Renamed()
        mProperties = Nothing
    End Sub

  Friend Function ImportData(ByVal SAFConnect As ISAFConnect, _
    ByVal FileName As String) As Object Implements ISAFImportExportNET.ImportData

    Dim mDocID As Integer
    Dim mArticleNo As String
    Dim mAddID As Integer

    Dim eRecords() As Byte
    Dim eRecsText As String
    eRecsText = ""
    Dim rsDocs As Object
    Dim cDoc As Object
    Dim oResult As Object
    Dim lDate As String
    Dim tDocNo As String

    Dim xmlDoc As System.Xml.XmlDocument
    Dim eNode As System.Xml.XmlNode
    Dim aNode As System.Xml.XmlNode
    Dim fNode As System.Xml.XmlNode
    Dim cNode As System.Xml.XmlNode
    Dim apNode As System.Xml.XmlNode
    Dim afNode As System.Xml.XmlNode
    Dim acNode As System.Xml.XmlNode
    Dim rNode As System.Xml.XmlNode

    Dim docid As String
    Dim docNum As String
    Dim attribNode As System.Xml.XmlNode

    Dim SAFObject As ISAFObject
    Dim SAFDocObject As ISAFObject

    Dim sXML() As Byte

    Dim sLastIDs As String
    Dim sDocID As String

    Dim sPassPhrase As String
    Dim sURL As String
    Dim invoke As SOAPInterface
    Dim LastDocID As String
    Dim LastDocument As Boolean
    Dim LastTS As String

    Dim sLastDate As String = ""
    Dim sSID As String = ""
    Dim sUID As String
    Dim sNewDateOptionName As String
    Dim sBatchName As String
    Dim sXMLExt As String
    Dim sBatchPath As String
    Dim sSAFFolder As String


    Dim sAppDataPath As String
    Dim sLogFileName As String

    On Error GoTo E

    mErrText = SStr(safStrings.str_ErrDataError)

    mSAFConnect = SAFConnect

    Dim invImp As ISAFImportExportNET
    Dim pluginFactory As ISAFPluginNET

    ' The passphrase comes from the owner option unless Properties holds an entry, which then
    ' takes precedence. The URL comes only from the owner option.
    sPassPhrase = mSAFConnect.GetOption(ownerCurrent, _
                              "Owner", tType & "Passphrase", "", False)
    sURL = mSAFConnect.GetOption(ownerCurrent, _
                              "Owner", tType & "Url", "", False)
    sNewDateOptionName = tType & "LastImportDateS"
    '30-01-2010 12:30:00 dd-mm-yyyy hh:nn:ss

    If mProperties.Exists(tType & "Username") Then
      sUID = SAFServFunctions.ParamsValue(mProperties, tType & "Username")
    End If

    If mProperties.Exists(tType & "Passphrase") Then
      sPassPhrase = SAFServFunctions.ParamsValue(mProperties, tType & "Passphrase")
    End If

    If mProperties.Exists(tType & "Identifier") Then
      sSID = SAFServFunctions.ParamsValue(mProperties, tType & "Identifier")
    End If

    If mProperties.Exists(tType & "LastImportDateSOptionName") Then
      sNewDateOptionName = SAFServFunctions.ParamsValue(mProperties, tType & "LastImportDateSOptionName")
    End If

    ' Both values are required; an empty one goes straight to the error block without contacting
    ' the operator.
    If sPassPhrase = "" Then
      mErrText = SStr(safStrings.str_ErrPassPhraseNotDefined)
      GoTo E
    End If
    If sURL = "" Then
      mErrText = SStr(safStrings.str_ErrURLNotDefined)
      GoTo E
    End If

      sAppDataPath = GetAppDataFolder()
      If Not Directory.Exists(sAppDataPath) Then
         mErrText = SStr(safStrings.str_AppDataNotExist)
         GoTo E
      End If
      ' The path members below are appended directly to sAppDataPath, so it must end in a
      ' backslash.
      If Right(sAppDataPath, 1) <> "\" Then
         sAppDataPath = sAppDataPath & "\"
      End If
      If Not Directory.Exists(sAppDataPath & "Mellaria") Then
         Directory.CreateDirectory(sAppDataPath & "Mellaria")
      End If
      If Not Directory.Exists(sAppDataPath & "Mellaria\SAF") Then
         Directory.CreateDirectory(sAppDataPath & "Mellaria\SAF")
      End If

        ' Each type (EAK or Envoice) keeps its own folder tree under Mellaria\SAF.
        RootPath = "Mellaria\SAF\" & tType
        If Not Directory.Exists(sAppDataPath & RootPath) Then
            Directory.CreateDirectory(sAppDataPath & RootPath)
        End If
        InitPaths()


      If Not Directory.Exists(sAppDataPath & ExpErrorsPath) Then
         Directory.CreateDirectory(sAppDataPath & ExpErrorsPath)
      End If

      If Not Directory.Exists(sAppDataPath & ImpErrorsPath) Then
         Directory.CreateDirectory(sAppDataPath & ImpErrorsPath)
      End If


      If Not Directory.Exists(sAppDataPath & ExportPath) Then
         Directory.CreateDirectory(sAppDataPath & ExportPath)
      End If

      If Not Directory.Exists(sAppDataPath & ImportPath) Then
         Directory.CreateDirectory(sAppDataPath & ImportPath)
      End If

      If Not Directory.Exists(sAppDataPath & ImportedPath) Then
         Directory.CreateDirectory(sAppDataPath & ImportedPath)
      End If

      If Not Directory.Exists(sAppDataPath & SentPath) Then
         Directory.CreateDirectory(sAppDataPath & SentPath)
      End If


        ' For example, tType EAK and identifier 7 give ...\Mellaria\SAF\EAK\EAKReceive7.log; with
        ' no identifier the name is EAKReceive.log.
        mLogFileName = sAppDataPath & "Mellaria\SAF\" & tType & "\" & tType & "Receive" & sSID & ".log"


        If bEnvoice Then
            invoke = New clsSOAP_Envoice
        Else
            invoke = New clsSOAP_EAK
        End If
    invoke.AuthPhrase = sPassPhrase
    invoke.URL = sURL
    LastDocument = True

    ' The stored value, as written further down, is dd-mm-yyyy hh:nn:ss. The default or an empty
    ' value means nothing was imported yet, so the first request starts one year before today.
    sLastDate = mSAFConnect.GetUserOption(ownerCurrent, "E-Invoice", sNewDateOptionName, "01-01-2000 00:00:00", False)

    If sLastDate = "01-01-2000 00:00:00" Or sLastDate = "" Then
      sLastDate = VB6Helper.Vb6Format(DateAdd(DateInterval.Year, -1, Date.Today), "dd-mm-yyyy hh:nn:ss")
    End If

    Dim EAKFormat As String
    EAKFormat = mSAFConnect.GetUserOption(ownerCurrent, "E_Invoice", "EAKXMLFormat", "", False)

    ' Each pass fetches one batch; the operator may split results over several calls and signals
    ' this through LastDocument.
    While True
      Randomize()
      ' The name is the local time to the second plus a random number from 0 to 99, e.g.
      ' 30012010123000_42.xml, so two batches fetched within the same second usually get distinct
      ' names.
      sBatchName = VB6Helper.Vb6Format(Now, "DDMMYYYYHHNNSS") & "_" & CStr(Int(Rnd() * 100)) & ".xml"

      sBatchPath = sAppDataPath & ImportPath & "\" & sBatchName
      invoke.Since = sLastDate

      ' eRecsText receives the reply text that is saved as the batch; on failure the client's
      ' Result text is appended to the message.
      If Not invoke.ReceiveSaleInvoices(eRecsText, EAKFormat) Then
        mErrText = SStr(safStrings.str_ErrDataLoad) & vbCrLf & invoke.Result
        GoTo E
      End If
      LastTS = invoke.LastTS
      ' The timestamp from this reply becomes the Since value of the next pass, so each batch
      ' continues where the previous one ended.
      sLastDate = LastTS

      LastDocument = invoke.LastDocument

        invoke.Since = sLastDate

        If Not SaveXML(sBatchPath, eRecsText) Then
            mErrText = SStr(safStrings.str_ErrCannotCreateFile) & sBatchPath
            GoTo E
        End If

        ' Checked again because the import below works on the file path, not on eRecsText.
        If Not File.Exists(sBatchPath) Then
            mErrText = SStr(safStrings.str_ErrCannotCreateFile) & sBatchPath
            GoTo E
        End If

        ' A fresh plugin is made for each batch and released after it. It is told the operator,
        ' handed the same callback and then reads the saved file.
        pluginFactory = New SAFEInvoiceImpExpNET.DefaultPlugin()
        invImp = pluginFactory.CreatePlugin("EInvoiceImp", gSAFLanguage)
        SAFServFunctions.ParamsValue(invImp.Properties, "SAFType") = SAFServFunctions.ParamsValue(mProperties, "SAFType")
        SAFServFunctions.ParamsValue(invImp.Properties, "EAK") = True
        If bEnvoice Then
            SAFServFunctions.ParamsValue(invImp.Properties, "Operator") = "Envoice"
        Else
            SAFServFunctions.ParamsValue(invImp.Properties, "Operator") = "EAK"
        End If
        invImp.Callback = mCallback
        invImp.ImportData(mSAFConnect, sBatchPath)

        ' LastTS is saved only when it holds dashes, and only once the batch is imported, so a
        ' batch that could not be saved or imported is fetched again on the next run. The pattern
        ' yyyy-mm-dd?hh:nn:ss is stored as dd-mm-yyyy hh:nn:ss, dropping the separator at position
        ' 11. sLastDate keeps the operator's own format for the next request.
        If LastTS Like "*-*-*" Then
            ' Example: 2010-01-30T12:30:00 gives 30-01-2010 12:30:00.
            LastTS = Mid(LastTS, 9, 2) & "-" & Mid(LastTS, 6, 2) & "-" & Left(LastTS, 4) & " " & Mid(LastTS, 12)
            mSAFConnect.SetUserOption(ownerCurrent, "E-Invoice", sNewDateOptionName, LastTS, False)
        End If

        ' The plugin reports problems through its EAKError property rather than by raising an
        ' error. A non-empty value is logged and the batch file kept in the import-errors folder;
        ' otherwise the file goes to the imported folder.
        If CStr(SAFServFunctions.ParamsValue(invImp.Properties, "EAKError")) <> "" Then
            WriteLog(SAFServFunctions.ParamsValue(invImp.Properties, "EAKError"), False)
            Move(sBatchPath, sAppDataPath & ImpErrorsPath & "\" & sBatchName)
        Else
            Move(sBatchPath, sAppDataPath & ImportedPath & "\" & sBatchName)
        End If
        invImp = Nothing
        pluginFactory = Nothing
        ' A False flag sends the loop round again. Resetting it to True has no lasting effect
        ' because the next reply overwrites it.
        If Not LastDocument = True Then
            LastDocument = True
        Else
            Exit While
        End If
    End While

    ' Reaching here means success; clearing both makes the block at E report nothing.
    mErrText = ""
    Err.Clear()
E:
    If Err.Description <> "" Then
      mErrText = mErrText & vbCrLf & Err.Description
    End If
' From here on errors are ignored so the cleanup and the messages always run.
On Error Resume Next
    invoke = Nothing
    If mErrText <> "" Then
      invImp = Nothing
      pluginFactory = Nothing

    End If
    If mErrText = "" Then
      If Not mCallback Is Nothing Then
        mCallback.Notify(124, SAFNotifyShow)
      End If
    Else
      If Not mCallback Is Nothing Then
        mCallback.Notify(124, SAFNotifyShow, " ")
            ' When the operator's "No invoices to return" text appears anywhere in the error, in
            ' any case, a friendlier message is shown with the date that was requested.
            If InStr(1, mErrText, "No invoices to return", vbTextCompare) > 0 Then
                mCallback.MsgBox(124, SStr(safStrings.str_NoInvoicesToReturn, sLastDate) & vbCrLf & Err.Description, SAFMsgBoxStyle.saExclamation)
            Else
                mCallback.MsgBox(124, mErrText & vbCrLf & Err.Description, SAFMsgBoxStyle.saExclamation)
            End If
            WriteLog(mErrText & vbCrLf & Err.Description, False)
        End If
    End If
    ' The outcome is reported only through the callback and the log; the function sets no return
    ' value.
    Err.Clear()

End Function

    Public Function ExportData(ByVal SAFObject As ISAFObject, ByVal Selection As Object, _
     ByVal FileName As String) As Object Implements ISAFImportExportNET.ExportData

    End Function

    ''' <summary>
    ''' Plain stored values for the host; nothing in this class reads them.
    ''' </summary>
    Public Property IsNETPlugin As Boolean Implements ISAFImportExportNET.IsNETPlugin

    Public Property Mode As String Implements ISAFImportExportNET.Mode

    Public Function SetOptions(ByVal SAFObject As ISAFObject, ByVal Selection As Object) As Boolean Implements ISAFImportExportNET.SetOptions

    End Function

End Class
