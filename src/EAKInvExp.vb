' Sends invoices or consignment notes to an e-invoicing SOAP service in batches, acting as an
' export plugin for the host. ExportData turns the selection into a record filter, reads the
' passphrase and URL from owner options (Properties can override them), and prepares a folder tree
' under the application data folder. Each batch of up to BatchSize ids is written to XML by the
' EInvoiceExp plugin, and can be paired with Base64 PDF reports keyed by document id. The batch is
' sent through the EAK or Envoice SOAP class, and its files are moved to the sent or error folder.
' Each outcome is logged to saflog when auditing allows and stamped on the invoice rows, while
' messages gather in mErrText for one dialog at the end.
Option Compare Text

Imports Mellaria.SAF.SAFTypeLibNET
Imports System.Xml
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.VB6Helper
Imports Mellaria.SAF.SAFPluginNET
Imports mellaria.saf.SAFEInvoiceImpExpNET
Imports Mellaria.SAF.ScriptProxy
Imports System.IO


''' <summary>
''' The host drives this class through ISAFImportExportNET: it may set Callback and replace
''' Properties, then calls ExportData, which reads its options from Properties and writes Refresh
''' and ExportedCount back into it.
''' </summary>
<ProgId("EAKInvExp_NET.EAKInvExp")>
Public Class EAKInvExp
    Implements ISAFImportExportNET
#Region "Interface Declarations and Implementation"
    ''' <summary>
    ''' Host callback for status text and message boxes, also handed to the inner EInvoiceExp
    ''' plugin; when it is Nothing the final dialog and the log write are skipped.
    ''' </summary>
    Private mCallback As ISAFCallback
    ''' <summary>
    ''' Option bag shared with the host: XMLString, UseCompanyReports, SelectedReportID,
    ''' DefaultReportID, BankAccountID, NoOKDialog and the prefixed passphrase and identifier are
    ''' read from it.
    ''' </summary>
    Private mProperties As ISAFParams
    Private mSAFConnect As ISAFConnect

    Private domOB As XmlDocument
    Private domE_Invoice As XmlElement
    ''' <summary>
    ''' Read-only record set of the selected documents, walked batch by batch in ExportData and
    ''' released at the end.
    ''' </summary>
    Private mSAFObj As ISAFObject
    Private mInvoicesNumber As Integer
    Private mInvoicesTotal As Decimal
    Private mRowCount As Integer
    ''' <summary>
    ''' Upper bound on ids per XML file and SOAP call; 2500 selected records go out as batches of
    ''' 1000, 1000 and 500.
    ''' </summary>
    Const BatchSize As Integer = 1000
    ''' <summary>
    ''' Collects configuration errors and per-batch messages, shown together in one message box once
    ''' all batches are done.
    ''' </summary>
    Private mErrText As String
    Private bEnvoice As Boolean
    ''' <summary>
    ''' Prefix for option names (e.g. EAKPassphrase, EAKUrl), for the folder under Mellaria\SAF and
    ''' for the log file name.
    ''' </summary>
    Private tType As String

    Private WriteOnly Property SAFEAKImpExpNET_ISAFImportExportNET_Callback() As ISAFCallback Implements ISAFImportExportNET.Callback
        Set(value As ISAFCallback)
            mCallback = value
        End Set
    End Property

    Private Property SAFEAKImpExpNET_ISAFImportExportNET_Properties() As ISAFParams Implements ISAFImportExportNET.Properties
        Get
            SAFEAKImpExpNET_ISAFImportExportNET_Properties = mProperties
        End Get
        Set(value As ISAFParams)
            mProperties = value
        End Set
    End Property
    ''' <summary>
    ''' Sets the defaults the host reads: a license is needed, no file dialog is shown and a default
    ''' report id is requested.
    ''' </summary>
    Private Sub Class_Initialize_Renamed()
        mProperties = CreateParams()

        ParamsValue(mProperties, "NeedLicense") = SAFServerAttributeEnum.SAF_NeedLicense
        ParamsValue(mProperties, "FileMask") = SStr(safStrings.strFileMask, "", "")
        ParamsValue(mProperties, "NoFileDialog") = True
        ParamsValue(mProperties, "NeedDefaultReportID") = True
    End Sub

    Public Sub New(Optional pType As String = "")
        Class_Initialize_Renamed()
        ' Option Compare Text makes this match in any letter case, and tType then keeps the
        ' caller's casing for option names and folders.
        If pType = "Envoice" Then
            bEnvoice = True
            tType = pType
        Else
            bEnvoice = False
            tType = "EAK"
        End If

    End Sub
    Private Sub Class_Terminate_Renamed()
        mProperties = Nothing
    End Sub

#End Region
    ''' <summary>
    ''' Always returns True without looking at its arguments.
    ''' </summary>
    Private Function SAFEAKImpExpNET_ISAFImportExportNET_SetOptions(SAFObject As ISAFObject, Selection As Object) As Boolean Implements ISAFImportExportNET.SetOptions
        Return True
    End Function
    ''' <summary>
    ''' The function's own return value is never assigned; results reach the caller through
    ''' ExportedCount in Properties and the message box. FileName is not used, since file names are
    ''' generated per batch.
    ''' </summary>
    Private Function SAFEAKImpExpNET_ISAFImportExportNET_ExportData(SAFObject As ISAFObject, Selection As Object, FileName As String) As Object Implements ISAFImportExportNET.ExportData
        Dim rows As String = "", fname As String, i As Integer
        Dim sSend As String = "", sID As String = "", s_Join As String
        Dim arr() As String, send_success As Boolean, xml_string As String = "", fname_path As String
        Dim sPassPhrase As String, bPdf As Boolean, AppDataPath As String
        Dim pdf_string As String, bin As Byte(), pdf_fname As String, pdf_fname_path As String, rs As ISAFObject
        Dim ExportReports As Dictionary(Of String, String) = Nothing, sErr As String = ""
        Dim pluginFactory As ISAFPluginNET, invExp As ISAFImportExportNET, MsgText As String, irecs As Integer
        Dim langID As Integer, idgrcompreport As Integer = 0, scr As ScriptProxy.SAFSBEproxy, Log As Boolean, sEAKURL As String, sidentifier As String = ""
        Dim bUseCompanyReports As Boolean = True
        Dim ExportedCount As Integer = 0
        Dim docstatus As Boolean
        Dim so As SOAPInterface
        On Error GoTo err_
        ' A supplied XMLString is sent as is instead of generated XML, so only SAFObject's current
        ' id is selected.
        If mProperties.Exists("XMLString") Then
            xml_string = Convert.ToString(ParamsValue(mProperties, "XMLString"))
        End If
        If mProperties.Exists("UseCompanyReports") Then
            bUseCompanyReports = CBool(ParamsValue(mProperties, "UseCompanyReports"))
        End If
        If xml_string.Length > 0 Then
            s_Join = "id=" & Convert.ToString(SAFObject.Field("id"))
            ParamsValue(mProperties, "Refresh") = "RefreshCurrent"
        Else
            If Not IsNothing(Selection) Then
                If IsArray(Selection) Then
                    For i = LBound(Selection) To UBound(Selection)
                        sID = sID & "," & CStr(CType(Selection, Array).GetValue(i))
                    Next i
                    ' After the loop i is UBound+1, so a one-element zero-based array leaves i = 1
                    ' and refreshes the current record only; ids {7, 9} give sID ",7,9", i = 2,
                    ' RefreshAll and the filter ID IN (7,9).
                    If i = 1 Then
                        ParamsValue(mProperties, "Refresh") = "RefreshCurrent"
                    Else
                        ParamsValue(mProperties, "Refresh") = "RefreshAll"
                    End If

                    s_Join = "ID IN (" & Mid(sID, 2) & ")"
                Else
                    ' A numeric Selection is one record id; any other scalar is used as ready-made
                    ' filter text.
                    If IsNumeric(Selection) Then
                        s_Join = "ID=" & CStr(Selection)
                        ParamsValue(mProperties, "Refresh") = "RefreshCurrent"
                    Else
                        ParamsValue(mProperties, "Refresh") = "RefreshAll"
                        s_Join = Convert.ToString(Selection)
                    End If
                End If
            Else
                ParamsValue(mProperties, "Refresh") = "RefreshAll"
                s_Join = SAFObject.Filter
            End If
        End If
        ' Opens a read-only set of this type restricted by s_Join; the batch loop below walks this
        ' set.
        mSAFObj = SAFObject.SAFConnect.Parent.InitObject(SAFObject.SAFType, "", s_Join, "", SAFRecordSetType.SAF_ro)
        scr = ParamsValue(mProperties, "SBEProxy")
        mSAFConnect = SAFObject.SAFConnect
        ' The audit flags are masked with the insert bit, and a nonzero result turns on saflog
        ' entries for each batch.
        Log = GetOAByName(mSAFConnect, SAFObject.SAFType, 0, SAFObjectAudits.SAF_AllowAudit) And SAFObjectAudits.SAF_OA_Insert
        sPassPhrase = Convert.ToString(mSAFConnect.GetOption(0, "Owner", tType & "Passphrase", "", False))
        sEAKURL = Convert.ToString(mSAFConnect.GetOption(0, "Owner", tType & "Url", "", False))
        ' Values from Properties override the owner options; the identifier only changes the log
        ' file name.
        If mProperties.Exists(tType & "Passphrase") Then sPassPhrase = Convert.ToString(ParamsValue(mProperties, tType & "Passphrase"))
        If mProperties.Exists(tType & "Identifier") Then sidentifier = Convert.ToString(ParamsValue(mProperties, tType & "Identifier"))
        ' A missing passphrase or URL stops before any batch is processed; Err_ then shows
        ' mErrText and stores ExportedCount 0.
        If sPassPhrase = "" Then
            mErrText = SStr(safStrings.str_ErrPassPhraseNotDefined)
            GoTo Err_
        End If
        If sEAKURL = "" Then
            mErrText = SStr(safStrings.str_ErrURLNotDefined)
            GoTo Err_
        End If
        ' When the user's AddPdf option is set, a rendered PDF per document accompanies each
        ' batch.
        bPdf = CBool(SAFObject.SAFConnect.GetUserOption(SAFObject.SAFConnect.UserID, "E_Invoice", "AddPdf", False, False))

        AppDataPath = GetAppDataFolder()
        If Not Directory.Exists(AppDataPath) Then
            mErrText = SStr(safStrings.str_AppDataNotExist)
            GoTo err_
        End If

        ' The trailing backslash lets every folder below be built by plain concatenation.
        If Right(AppDataPath, 1) <> "\" Then AppDataPath = AppDataPath & "\"
        If Not Directory.Exists(AppDataPath & "Mellaria") Then
            Directory.CreateDirectory(AppDataPath & "Mellaria")
        End If
        If Not Directory.Exists(AppDataPath & "Mellaria\SAF") Then
            Directory.CreateDirectory(AppDataPath & "Mellaria\SAF")
        End If
        RootPath = "Mellaria\SAF\" & tType
        If Not Directory.Exists(AppDataPath & RootPath) Then
            Directory.CreateDirectory(AppDataPath & RootPath)
        End If
        ' The export, error, import and sent folder paths are checked below only after InitPaths
        ' has run with RootPath set for this tType.
        InitPaths()
        If Not Directory.Exists(AppDataPath & ExpErrorsPath) Then
            Directory.CreateDirectory(AppDataPath & ExpErrorsPath)
        End If

        If Not Directory.Exists(AppDataPath & ImpErrorsPath) Then
            Directory.CreateDirectory(AppDataPath & ImpErrorsPath)
        End If
        If Not Directory.Exists(AppDataPath & ExportPath) Then
            Directory.CreateDirectory(AppDataPath & ExportPath)
        End If
        If Not Directory.Exists(AppDataPath & ImportPath) Then
            Directory.CreateDirectory(AppDataPath & ImportPath)
        End If
        If Not Directory.Exists(AppDataPath & ImportedPath) Then
            Directory.CreateDirectory(AppDataPath & ImportedPath)
        End If
        If Not Directory.Exists(AppDataPath & SentPath) Then
            Directory.CreateDirectory(AppDataPath & SentPath)
        End If
        ' With tType EAK and identifier 5 this becomes ...\Mellaria\SAF\EAK\EAKSend5.log.
        mLogFileName = AppDataPath & "Mellaria\SAF\" & tType & "\" + tType + "Send" + sidentifier + ".log"

        MsgText = ""
        mSAFObj.FirstRec()
        Do While Not mSAFObj.EOF()
            send_success = False
            rows = ""
            irecs = 0
            ExportReports = Nothing
            ' Takes up to BatchSize ids from the current position; leaving the loop puts mSAFObj
            ' on the first record of the next batch, or at EOF.
            For i = 1 To BatchSize
                rows = rows & "," & CStr(mSAFObj.Field("id"))
                irecs = irecs + 1
                mSAFObj.NextRec()
                If mSAFObj.EOF Then Exit For
            Next i
            ' sID keeps the bare list for the PDF loop, while rows becomes a filter such as id in
            ' (4,5,6), reused by the XML plugin, the saflog insert and the status updates.
            sID = Mid(rows, 2)
            rows = "id in (" & Mid(rows, 2) & ")"

            ' The name is built from the current time down to seconds as day, month, year, hour,
            ' minute, second, plus a random 0-99 suffix, so that batches made within the same
            ' second usually get distinct names.
            Randomize()
            fname = Vb6Format(Now(), "DDMMYYYYHHNNSS") & "_" & Int(Rnd() * 100) & ".xml"
            fname_path = AppDataPath & ExportPath & "\" & fname

            ' The PDF shares the XML base name, so X.xml pairs with X.pdf in the export, sent and
            ' error folders.
            pdf_fname = Left(fname, Len(fname) - 4) & ".pdf"
            pdf_fname_path = AppDataPath & ExportPath & "\" & pdf_fname

            ' With a supplied XMLString the plugin is skipped and fname_path never exists, so the
            ' later file moves do nothing.
            If xml_string.Length = 0 Then
                pluginFactory = New SAFEInvoiceImpExpNET.DefaultPlugin()
                invExp = pluginFactory.CreatePlugin("EInvoiceExp", gSAFLanguage)
                ParamsValue(invExp.Properties, "EAK") = True
                ParamsValue(invExp.Properties, "SBEProxy") = scr
                If mProperties.Exists("BankAccountID") Then
                    ParamsValue(invExp.Properties, "BankAccountID") = CInt(ParamsValue(mProperties, "BankAccountID"))
                End If
                invExp.Callback = mCallback
                ' The plugin gets the batch filter in place of a selection and writes the XML to
                ' fname_path.
                invExp.ExportData(SAFObject, rows, fname_path)
                ' The inner plugin reports failure through its EAKError property, not an
                ' exception; a non-empty value moves any partial file to the error folder and
                ' skips the send.
                If Convert.ToString(ParamsValue(invExp.Properties, "EAKError")) <> "" Then
                    MsgText = MsgText + vbCrLf + Convert.ToString(ParamsValue(invExp.Properties, "EAKError"))
                    If File.Exists(fname_path) Then
                        File.Move(fname_path, AppDataPath & ExpErrorsPath & "\" & fname)
                    End If
                    send_success = False
                    GoTo NextRecord
                End If
                If Not File.Exists(fname_path) Then
                    MsgText = MsgText + vbCrLf + SStr(safStrings.str_ErrCannotCreateFile) & fname_path
                    send_success = False
                    GoTo NextRecord
                End If
            End If
            If bPdf Then
                If SAFObject.SAFType = "SDInvoice" Then
                    ' For invoices the user's EAKReport option, when nonzero, is used as the
                    ' report id for every document; other types always go through the lookup
                    ' below.
                    langID = CInt(SAFObject.SAFConnect.GetUserOption(SAFObject.SAFConnect.UserID, "E_Invoice", "EAKReport", 0, False))
                Else
                    langID = 0
                End If
                arr = Split(sID, ",")
                For i = 0 To UBound(arr)
                    ' All documents of a batch render to the same pdf_fname_path, so each replaces
                    ' the previous file and only the last PDF is left to move; every document's
                    ' content is already held in ExportReports.
                    If System.IO.File.Exists(pdf_fname_path) Then
                        System.IO.File.Delete(pdf_fname_path)
                    End If
                    On Error GoTo Err_
                    idgrcompreport = 0
                    If langID = 0 Then
                        ' Report choice order is the company's report for this document type, then
                        ' SelectedReportID, then DefaultReportID; a document left at 0 gets no
                        ' PDF.
                        If bUseCompanyReports Then
                            sSend = "select idgrreport  from grcompreport where docname='" & SAFObject.SAFType & "' and idgrcompany=(select idgrcompany from gdocument where id=" & arr(i) & ")"
                            rs = mSAFConnect.Parent.InitObject(sSend, "", "", "", SAFRecordSetType.SAF_SQLro)
                            If Not rs.EOF Then
                                idgrcompreport = rs.Field("idgrreport")
                            End If
                        End If
                        If idgrcompreport = 0 Then
                            If mProperties.Exists("SelectedReportID") Then
                                idgrcompreport = ParamsValue(mProperties, "SelectedReportID")
                            End If
                        End If
                        If idgrcompreport = 0 Then
                            If mProperties.Exists("DefaultReportID") Then
                                idgrcompreport = ParamsValue(mProperties, "DefaultReportID")
                            End If
                        End If
                    Else
                        idgrcompreport = langID
                    End If
                    If idgrcompreport <> 0 Then
                        scr.ExportReport(idgrcompreport, arr(i), pdf_fname_path, Nothing)
                        ' A missing PDF abandons the whole batch, not just this document.
                        If Not File.Exists(pdf_fname_path) Then
                            MsgText = MsgText + vbCrLf + SStr(safStrings.str_ErrCannotCreateFile) & pdf_fname_path
                            send_success = False
                            GoTo NextRecord
                        End If
                        bin = File2Bin(pdf_fname_path, SAFServFunctions.ReadMode.Binary)
                        pdf_string = Convert.ToBase64String(bin)
                        If ExportReports Is Nothing Then
                            ExportReports = New Dictionary(Of String, String)()
                        End If
                        ' For consignment notes the PDF is keyed by the linked invoice id rather
                        ' than the note id, so notes of one invoice share one PDF.
                        If SAFObject.SAFType = "SDConsignmD" Then
                            sSend = "select IDSDInvoice from L_SDConsignmD with (nolock) where IDRef=" & arr(i)
                            Dim invrs As ISAFObject = mSAFConnect.Parent.InitObject(sSend, "", "", "", SAFRecordSetType.SAF_SQLro)
                            If Not invrs.EOF() Then
                                arr(i) = Convert.ToString(invrs.Field("idsdinvoice"))
                            End If
                        End If
                        ' Assigning through the indexer replaces an earlier entry with the same
                        ' key, so for consignment notes of one invoice the last note's PDF is
                        ' kept.
                        ExportReports(arr(i)) = pdf_string

                    End If
                Next i
            End If
            If xml_string.Length = 0 Then
                ' The generated file is read back into a string; an empty result counts as a
                ' failed batch.
                xml_string = LoadXML(fname_path, "")
                If xml_string = "" Then
                    MsgText = MsgText + vbCrLf + SStr(safStrings.str_ErrLoadingXML) & fname_path
                    send_success = False
                    GoTo NextRecord
                End If
            End If
            If bEnvoice Then
                so = New clsSOAP_Envoice()
            Else
                so = New clsSOAP_EAK()
            End If
            so.AuthPhrase = sPassPhrase
            so.URL = sEAKURL
            ' ExportReports is Nothing when the batch produced no PDF. On failure the service's
            ' Result text joins the message and both files go to the error folder; on success they
            ' go to the sent folder.
            If Not so.SendInvoices(xml_string, ExportReports) Then
                MsgText = MsgText + vbCrLf + SStr(safStrings.str_ErrSOAPSendFailed) & vbCrLf + so.Result
                If File.Exists(fname_path) Then
                    File.Move(fname_path, AppDataPath & ExpErrorsPath & "\" & fname)
                End If
                If bPdf Then
                    If File.Exists(pdf_fname_path) Then
                        File.Move(pdf_fname_path, AppDataPath & ExpErrorsPath & "\" & pdf_fname)
                    End If
                End If
            Else
                send_success = True
                If File.Exists(fname_path) Then
                    File.Move(fname_path, AppDataPath & SentPath & "\" & fname)
                End If
                If bPdf Then
                    If File.Exists(pdf_fname_path) Then
                        File.Move(pdf_fname_path, AppDataPath & SentPath & "\" & pdf_fname)
                    End If
                End If
            End If
' Every batch ends here, including early failures, so send_success False covers both build and
' send errors.
NextRecord:
            If MsgText <> "" Then
                mErrText = mErrText & vbCrLf + MsgText
            End If
            ' Clearing xml_string makes any later batch generate its own XML instead of resending
            ' the supplied string.
            xml_string = ""
            If send_success = False Then
                If Log Then
                    ' Inserts one saflog row per gdocument row matching the batch filter; quotes
                    ' in MsgText are doubled so the SQL literal stays intact.
                    sSend = "insert into saflog (ts,action,description,saftype,recid,idsafuser,name,docdate) select " & SQLDate(Now(), True, True) & "," & SAFLogActions.SAFLA_Error & ",'" & If(bEnvoice, "Envoice: ", "EAK: ") & SStr(safStrings.str_ErrSOAPSendFailed) & vbCrLf + Replace(MsgText, "'", "''") & "','" & SAFObject.SAFType & "',g.id," & mSAFConnect.UserID & ",g.sourcedocno,g.docdate from gdocument g where " & rows
                    mSAFConnect.ExecuteSQL(sSend, SQLExecuteEnum.SAF_ExecuteNoOutput)
                End If
                If SAFObject.SAFType = "SDInvoice" Then
                    ' A failed batch gets the fixed 1899-12-30 timestamp and the error text as
                    ' status; for consignment notes the linked invoices are updated through the
                    ' join, and "s." & rows works because rows begins with "id in".
                    sSend = "update sdinvoice set einvoicesentts='1899-12-30T00:00:00', EInvoiceSendStatus='" & Replace(MsgText, "'", "''") & "' where " & rows
                ElseIf SAFObject.SAFType = "SDConsignmD" Then
                    sSend = "update i set einvoicesentts='1899-12-30T00:00:00', EInvoiceSendStatus='" & Replace(MsgText, "'", "''") & "' from sdconsignmd s  inner join sdinvoice i on i.id=s.idsdinvoice where s." & rows
                End If
                mSAFConnect.ExecuteSQL(sSend, SQLExecuteEnum.SAF_ExecuteNoOutput)
            Else
                If Log Then
                    sSend = "insert into saflog (ts,action,description,saftype,recid,idsafuser,name,docdate) select " & SQLDate(Now(), True, True) & "," & SAFLogActions.saAuditSend & ",'" & If(bEnvoice, "Envoice: ", "EAK: ") & SStr(safStrings.str_SOAPSendSuccess) & "','" & SAFObject.SAFType & "',g.id," & mSAFConnect.UserID & ",g.sourcedocno,g.docdate from gdocument g where " & rows
                    mSAFConnect.ExecuteSQL(sSend, SQLExecuteEnum.SAF_ExecuteNoOutput)
                End If
                ' Counted only for batches the service accepted; irecs is that batch's record
                ' count.
                ExportedCount = ExportedCount + irecs
                If SAFObject.SAFType = "SDInvoice" Then
                    ' Accepted documents get the server's current time and status OK, updated
                    ' through the same invoice or consignment-note join as on failure.
                    sSend = "update sdinvoice set einvoicesentts=getdate(), EInvoiceSendStatus='OK' where " & rows
                ElseIf SAFObject.SAFType = "SDConsignmD" Then
                    sSend = "update i set einvoicesentts=getdate(), EInvoiceSendStatus='OK' from sdconsignmd s  inner join sdinvoice i on i.id=s.idsdinvoice where s." & rows
                End If
                mSAFConnect.ExecuteSQL(sSend, SQLExecuteEnum.SAF_ExecuteNoOutput)
            End If
            MsgText = ""
        Loop
' Reached both when the loop finishes and on any runtime error. ExportedCount is stored in either
' case, and a runtime error shows the error box as batch errors do.
Err_:
        ' Stored first so the host sees the count even if the cleanup or dialog below fails.
        ParamsValue(mProperties, "ExportedCount") = ExportedCount
        sErr = Err.Description
        ' From here on, errors in cleanup or in the dialogs are ignored.
        On Error Resume Next

        mSAFObj = Nothing
        so = Nothing
        If mErrText = "" And sErr = "" Then
            If Not mCallback Is Nothing Then
                mCallback.Notify(124, enuSAFNotifies.SAF_StatusText, "", Nothing)
                If docstatus Then
                Else
                    ' A true NoOKDialog skips the success box; the status text has still been
                    ' cleared.
                    If mProperties.Exists("NoOKDialog") Then
                        If ParamsValue(mProperties, "NoOKDialog") Then
                            GoTo next_
                        End If
                    End If
                    mCallback.MsgBox(124, SStr(safStrings.str_ExportOK), SAFMsgBoxStyle.SAF_MsgOKOnly, "", "", 0)
next_:
                End If
            End If
        Else
            ' Existing CRLF pairs are parked as Chr(255) so lone LFs can be widened without
            ' doubling them; "a"+CRLF+"b"+LF+"c" comes out with a single CRLF after both a and b.
            mErrText = Replace(mErrText, vbCrLf, Chr(255))
            mErrText = Replace(mErrText, Chr(10), vbCrLf)
            mErrText = Replace(mErrText, Chr(255), vbCrLf)
            If Not mCallback Is Nothing Then
                mCallback.Notify(124, enuSAFNotifies.SAF_StatusText, " ", Nothing)
                mCallback.MsgBox(124, mErrText & vbCrLf & sErr, SAFMsgBoxStyle.SAF_MsgExclamation, "", "", 0)
                ' The log file is written only when a callback is present, with the runtime error
                ' text appended if there is one.
                WriteLog(mErrText & If(sErr <> "", vbCrLf & sErr, ""), False)

            End If
        End If
        ' Clears the error state so the host does not see the error after the message box.
        Err.Clear()
    End Function

    ''' <summary>
    ''' Import is not supported: ImportData returns Nothing and ImportFileMask is empty.
    ''' </summary>
    Public Function ImportData(SAFConnect As ISAFConnect, FileName As String) As Object Implements ISAFImportExportNET.ImportData
        Return Nothing
    End Function

    Public ReadOnly Property ImportFileMask() As String Implements ISAFImportExportNET.ImportFileMask
        Get
            Return ""
        End Get
    End Property
    ''' <summary>
    ''' Auto-implemented host properties with no logic of their own.
    ''' </summary>
    Public Property IsNETPlugin As Boolean Implements ISAFImportExportNET.IsNETPlugin
    Public Property Mode As String Implements ISAFImportExportNET.Mode


End Class
