' Exports the selected sales documents as e-invoices in batches and sends them, with optional PDF
' attachments, to a remote e-invoice service through clsProxy, then writes the outcome back to the
' database. ExportData builds a record set from the selection or from a preset XML string, reads
' service credentials from owner options that Properties may override, and creates a working
' folder tree under the application data folder. For each batch of up to 1000 ids, the EInvoiceExp
' plugin writes an XML file, a report PDF is rendered for each document, and XML plus base64 PDFs
' are sent before the files move to the sent or export-errors folder. Each batch then updates
' status columns and, when auditing is on, saflog rows. Errors collected in mErrText are reported
' through the callback at the shared HError exit block, which both normal completion and runtime
' errors reach.
Option Compare Text
Option Explicit On

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFFitekProxy
Imports Mellaria.SAF.SAFPluginNET
Imports Mellaria.SAF.SAFEInvoiceImpExpNET

Imports Mellaria.SAF.SAFEAKImpExpNET.UIStrings
Imports Mellaria.SAF.SAFEAKImpExpNET.UIStrings.safStrings

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.ScriptProxy
Imports Mellaria.SAF.VB6Helper.VB6Helper
Imports Mellaria.SAF.ServFunctions.SAFServFunctions
Imports System.Xml
Imports System.IO

''' <summary>
''' Import/export plugin that only exports: ImportData and ImportFileMask return empty results, so
''' all work happens in ExportData, driven by the host through Callback, Properties, SetOptions and
''' ExportData.
''' </summary>
<ProgId("SAFEAKImpExpNET.FitekInvExp")>
Public Class FitekInvExp
    Implements Mellaria.SAF.SAFPluginNET.ISAFImportExportNET
    ''' <summary>
    ''' Host callback used for notifications, message boxes and passed on to the inner EInvoiceExp
    ''' plugin; every use is guarded by a Nothing check.
    ''' </summary>
    Private mCallback As ISAFCallback
    ''' <summary>
    ''' Shared parameter bag: the host reads FileMask and similar flags from it and passes inputs
    ''' such as XMLString and report ids, and ExportData writes Refresh and ExportedCount back into
    ''' it.
    ''' </summary>
    Private mProperties As ISAFParams

    Private mSAFConnect As ISAFConnect
    Private domOB As XmlDocument
    Private domE_Invoice As XmlElement
    ''' <summary>
    ''' Static record set of the documents to export; the batch loop advances its cursor, and it is
    ''' released at HError.
    ''' </summary>
    Private mSAFObj As ISAFObject
    Private mInvoicesNumber As Integer
    Private mInvoicesTotal As Decimal
    Private mRowCount As Integer
    ''' <summary>
    ''' Maximum number of document ids packed into one XML file and one send call.
    ''' </summary>
    Private Const BatchSize As Integer = 1000
    ''' <summary>
    ''' Accumulates error text across all batches and is shown once at the end; an empty value at
    ''' HError means success.
    ''' </summary>
    Private mErrText As String
    ''' <summary>
    ''' Prefix for option names, property names, the working folder and the log file name, such as
    ''' tType &amp; "Passphrase".
    ''' </summary>
    Private tType As String
    ''' <summary>
    ''' Fills a new parameter bag with the plugin's declared capabilities; each constructor calls it
    ''' before setting tType, so any Properties value assigned earlier is replaced.
    ''' </summary>
    Private Sub Class_Initialize_Renamed()
        mProperties = CreateParams()
        ParamsValue(mProperties, "NeedLicense") = SAFServerAttributeEnum.saNeedLicense
        ParamsValue(mProperties, "FileMask") = SStr(strFileMask, "", "")
        ParamsValue(mProperties, "NoFileDialog") = True
        ParamsValue(mProperties, "NeedDefaultReportID") = True
    End Sub
    ''' <summary>
    ''' The pType argument is ignored, so tType always ends up with the same fixed prefix.
    ''' </summary>
    Sub New(Optional pType As String = "")
        MyBase.New()
        Call Class_Initialize_Renamed()
        tType = "Fitek"
    End Sub
    Sub New()
        MyBase.New()
        Call Class_Initialize_Renamed()
        tType = "Fitek"
    End Sub

    Private Sub Class_Terminate_Renamed()
        mProperties = Nothing
    End Sub
    ''' <summary>
    ''' The host assigns the callback before ExportData runs; it is forwarded unchanged to the inner
    ''' invoice exporter.
    ''' </summary>
    Private WriteOnly Property ISAFImportExportNET_Callback As ISAFCallback Implements Mellaria.SAF.SAFPluginNET.ISAFImportExportNET.Callback
        Set(value As ISAFCallback)
            mCallback = value
        End Set
    End Property

    Private Property ISAFImportExportNET_Properties As ISAFParams Implements Mellaria.SAF.SAFPluginNET.ISAFImportExportNET.Properties
        Set(value As ISAFParams)
            mProperties = value
        End Set
        Get
            ISAFImportExportNET_Properties = mProperties
        End Get
    End Property

    ''' <summary>
    ''' Presents no options dialog and always reports success, so the host goes straight to
    ''' ExportData.
    ''' </summary>
    Private Function ISAFImportExportNET_SetOptions(SAFObject As ISAFObject, Selection As Object) As Boolean Implements Mellaria.SAF.SAFPluginNET.ISAFImportExportNET.SetOptions
        Return True
    End Function

    ''' <summary>
    ''' Returns nothing meaningful; results go to mProperties ("ExportedCount", "Refresh"), to the
    ''' database and to the callback. FileName is ignored, and output files are named by timestamp
    ''' inside the working folders.
    ''' </summary>
    Private Function ISAFImportExportNET_ExportData(SAFObject As ISAFObject, Selection As Object, FileName As String) As Object Implements Mellaria.SAF.SAFPluginNET.ISAFImportExportNET.ExportData
        Dim rsObjSQL As String 'Sisendandmete kogumise SQL lause
        Dim XMLString As String
        Dim ErrDescription As String
        Dim ExportedOK As Boolean
        Dim ExportedCount As Integer
        Dim ProcessedCount As Integer
        Dim i, iRepID As Integer
        Dim fn, fnp, PDFFileName As String
        Dim bPDF As Boolean
        Dim BinArray() As Byte
        Dim BinString As String
        Dim attfiles As Dictionary(Of String, String)
        Dim ErrText As String

        Dim rsRep As ISAFObject
        Dim SBEProxy As SAFSBEproxy
        Dim tFN As String
        Dim SelectedReportID As Integer

        Dim pluginFactory As ISAFPluginNET
        Dim invExp As ISAFImportExportNET
        Dim tRegNo As String
        Dim tFitekUsername As String
        Dim tFitekPassword As String
        Dim tURL As String
        Dim tProxy As clsProxy
        Dim rsTmp As ISAFObject
        Dim tReply As String
        Dim bAuditSave As Boolean
        Dim QueryDocNo As String
        Dim strID As String = ""
        Dim rsID As ISAFObject
        Dim PDFFileNameFull As String
        Dim UseCompanyReports As Boolean
        Dim SendSaleIDList As String
        Dim SendSaleArr() As String
        Dim bAutoExport As Boolean

        ' Defaults: no preset XML, company-specific reports allowed, and no identifier, so the log
        ' name has no identifier part.
        XMLString = ""
        rsObjSQL = ""
        attfiles = Nothing
        tRegNo = ""
        tFitekUsername = ""
        UseCompanyReports = True
        ErrText = ""

        ' Any runtime error jumps straight to the shared exit block, skipping the remaining
        ' batches and their status updates.
        On Error GoTo HError

        ' A non-empty XMLString means the caller already has the invoice XML, so only the current
        ' record is used and no XML file is generated for it.
        If mProperties.Exists("XMLString") Then
            XMLString = Convert.ToString(ParamsValue(mProperties, "XMLString"))
        End If

        If mProperties.Exists("UseCompanyReports") Then
            UseCompanyReports = CBool(ParamsValue(mProperties, "UseCompanyReports"))
        End If

        If XMLString.Length > 0 Then
            rsObjSQL = "id=" & Convert.ToString(SAFObject.Field("id"))
            ParamsValue(mProperties, "Refresh") = "RefreshCurrent"
        Else

            ' Selection decides both the filter and the refresh mode: an array becomes an ID IN
            ' list, a number becomes a single ID, any other value is used as a raw filter, and
            ' Nothing falls back to the object's current filter.
            If Not IsNothing(Selection) Then
                If IsArray(Selection) Then
                    For i = LBound(Selection) To UBound(Selection)
                        strID = strID & "," & CStr(CType(Selection, Array).GetValue(i))
                    Next i
                    ' After the For loop, i is UBound + 1, so for a zero-based array i = 1 only
                    ' when one id was selected. For example, ids {5, 9} leave i = 2 and give
                    ' RefreshAll.
                    If i = 1 Then
                        ParamsValue(mProperties, "Refresh") = "RefreshCurrent"
                    Else
                        ParamsValue(mProperties, "Refresh") = "RefreshAll"
                    End If
                    ' strID starts with a comma, for example ",5,9", and Mid from position 2 drops
                    ' it to give "5,9".
                    rsObjSQL = "ID IN (" & Mid(strID, 2) & ")"
                ElseIf IsNumeric(Selection) Then
                    rsObjSQL = "ID=" & CStr(Selection)
                    ParamsValue(mProperties, "Refresh") = "RefreshCurrent"
                Else
                    ParamsValue(mProperties, "Refresh") = "RefreshAll"
                    rsObjSQL = Convert.ToString(Selection)
                End If
            Else
                ParamsValue(mProperties, "Refresh") = "RefreshAll"
                rsObjSQL = SAFObject.Filter
            End If
        End If
        ' The record set is reopened as static with the built filter, so the batch loop can walk
        ' it independently of the caller's object.
        mSAFObj = SAFObject.SAFConnect.Parent.InitObject(SAFObject.SAFType, "", rsObjSQL, "", SAFRecordSetType.saOpenStatic)
        ' This proxy is passed to the invoice exporter and renders the PDF reports; it is read
        ' from Properties without a check.
        SBEProxy = ParamsValue(mProperties, "SBEProxy")
        mSAFConnect = SAFObject.SAFConnect
        ' Masks the object's audit flags with saObjAudit, so bAuditSave is true only when auditing
        ' is enabled for this document type.
        bAuditSave = GetOAByName(mSAFConnect, SAFObject.SAFType, 0, SAFObjectAudits.saObjAudit) And SAFObjectAudits.saObjAudit
        ' Owner-level options supply the defaults; the three Properties checks below override the
        ' password and username and provide the identifier, which has no option default.
        tFitekPassword = Convert.ToString(mSAFConnect.GetOption(0, "Owner", tType & "Passphrase", "", False))

        tURL = Convert.ToString(mSAFConnect.GetOption(0, "Owner", tType & "Url", "", False))
        tFitekUsername = Convert.ToString(mSAFConnect.GetOption(0, "Owner", tType & "Username", "", False))


        If mProperties.Exists(tType & "Passphrase") Then tFitekPassword = Convert.ToString(ParamsValue(mProperties, tType & "Passphrase"))
        If mProperties.Exists(tType & "Identifier") Then tRegNo = Convert.ToString(ParamsValue(mProperties, tType & "Identifier"))
        If mProperties.Exists(tType & "Username") Then tFitekUsername = Convert.ToString(ParamsValue(mProperties, tType & "Username"))

        ' Password, URL and username are all required; a missing one jumps to HError before any
        ' file or database work, leaving ExportedCount at 0.
        If tFitekPassword = "" Then
            mErrText = SStr(str_ErrPassPhraseNotDefined)
            GoTo HError
        End If

        If tURL = "" Then
            mErrText = SStr(str_ErrURLNotDefined)
            GoTo HError
        End If

        If tFitekUsername.Length = 0 Then
            mErrText = SStr(str_ErrUsernameNotDefined)
            GoTo HError
        End If

        ' Per-user switch that decides whether a PDF of each document is attached to the batch.
        bPDF = CBool(SAFObject.SAFConnect.GetUserOption(SAFObject.SAFConnect.UserID, "E_Invoice", "AddPdf", False, False))

        fnp = GetAppDataFolder()
        'Target folder checks
        If Not Directory.Exists(fnp) Then
            mErrText = SStr(str_AppDataNotExist)
            GoTo HError
        End If


        ' Ensures a trailing backslash so that the plain string concatenations below build valid
        ' paths.
        If Right(fnp, 1) <> "\" Then fnp = fnp & "\"
        If Not Directory.Exists(fnp & "Mellaria") Then
            Call Directory.CreateDirectory(fnp & "Mellaria")
        End If
        If Not Directory.Exists(fnp & "Mellaria\SAF") Then
            Call Directory.CreateDirectory(fnp & "Mellaria\SAF")
        End If
        ' RootPath is assigned before InitPaths runs; the folder variables checked next are used
        ' only after that call.
        RootPath = "Mellaria\SAF\" & tType

        If Not Directory.Exists(fnp & RootPath) Then
            Call Directory.CreateDirectory(fnp & RootPath)
        End If

        InitPaths()

        If Not Directory.Exists(fnp & ExpErrorsPath) Then
            Call Directory.CreateDirectory(fnp & ExpErrorsPath)
        End If
        If Not Directory.Exists(fnp & ImpErrorsPath) Then
            Call Directory.CreateDirectory(fnp & ImpErrorsPath)
        End If
        If Not Directory.Exists(fnp & ExportPath) Then
            Call Directory.CreateDirectory(fnp & ExportPath)
        End If
        If Not Directory.Exists(fnp & ImportPath) Then
            Call Directory.CreateDirectory(fnp & ImportPath)
        End If

        If Not Directory.Exists(fnp & ImportedPath) Then
            Call Directory.CreateDirectory(fnp & ImportedPath)
        End If

        If Not Directory.Exists(fnp & SentPath) Then
            Call Directory.CreateDirectory(fnp & SentPath)
        End If
        ' With an empty identifier this gives Mellaria\SAF\Fitek\FitekSend.log under the app data
        ' folder.
        mLogFileName = fnp + "Mellaria\SAF\" & tType & "\" & tType & "Send" + tRegNo + ".log"

        ' The outer loop runs once per batch, and the inner loop leaves the cursor on the first
        ' record of the next batch.
        mSAFObj.FirstRec()

        While Not mSAFObj.EOF

            '--------------------------- Document handling ---------------------------
            ExportedOK = False


            '************
            'Kirje valmistamise algus
            '************

            QueryDocNo = ""
            ProcessedCount = 0
            attfiles = Nothing

            'Package queries by 1000 records
            i = 1
            ' The counter stops after exactly BatchSize ids: after the 1000th id, i becomes 1001
            ' and the loop exits. With 2500 records this gives batches of 1000, 1000 and 500.
            While Not mSAFObj.EOF
                QueryDocNo = QueryDocNo & "," & CStr(mSAFObj.Field("id"))
                ProcessedCount += 1
                mSAFObj.NextRec()
                If mSAFObj.EOF Then Exit While
                i = i + 1
                If i > BatchSize Then Exit While
            End While


            ' SendSaleIDList keeps the bare comma-separated ids for the per-document PDF loop,
            ' while QueryDocNo becomes the SQL condition for the export, audit and status
            ' statements.
            SendSaleIDList = Mid(QueryDocNo, 2)
            QueryDocNo = "id in (" & Mid(QueryDocNo, 2) & ")"

            ' The name is 14 digits of day, month, year, hour, minute and second, a random 0-99
            ' suffix so that batches made within the same second usually differ, and ".xml". The
            ' PDF below shares the same stem.
            Randomize()
            fn = Vb6Format(Now(), "DDMMYYYYHHNNSS") & "_" & Int(Rnd() * 100) & ".xml"
            tFN = fnp + ExportPath + "\" + fn

            ' Drops the four-character ".xml" from fn, so a name ending "_42.xml" gives a PDF
            ' ending "_42.pdf".
            PDFFileName = Left(fn, Len(fn) - 4) & ".pdf"
            PDFFileNameFull = fnp + ExportPath + "\" & PDFFileName

            '************************
            'Create Filename which to export
            '************************
            If XMLString.Length = 0 Then
                ' The XML is produced by a separate EInvoiceExp plugin that writes directly to
                ' tFN; the EAK flag, SBEProxy and an optional BankAccountID are passed through its
                ' Properties.
                pluginFactory = New SAFEInvoiceImpExpNET.DefaultPlugin
                invExp = pluginFactory.CreatePlugin("EInvoiceExp", gSAFLanguage)

                ParamsValue(invExp.Properties, "EAK") = True
                ParamsValue(invExp.Properties, "SBEProxy") = SBEProxy
                If mProperties.Exists("BankAccountID") Then
                    ParamsValue(invExp.Properties, "BankAccountID") = CInt(ParamsValue(mProperties, "BankAccountID"))
                End If
                invExp.Callback = mCallback

                Call invExp.ExportData(SAFObject, QueryDocNo, tFN)

                ' The inner exporter reports problems through its EAKError property instead of
                ' raising, so a non-empty value fails the batch and moves any partial file to the
                ' export-errors folder.
                If Convert.ToString(ParamsValue(invExp.Properties, "EAKError")) <> "" Then
                    ErrText = ErrText & vbCrLf & Convert.ToString(ParamsValue(invExp.Properties, "EAKError"))
                    If File.Exists(tFN) Then
                        Call File.Move(tFN, fnp & ExpErrorsPath & "\" & fn)
                    End If

                    ExportedOK = False
                    GoTo L1010
                End If
                If Not File.Exists(tFN) Then
                    ErrText = ErrText & vbCrLf & SStr(str_ErrCannotCreateFile) & tFN
                    ExportedOK = False
                    GoTo L1010
                End If

            End If
            '************************
            'ATTACHMENT
            '************************

            If bPDF Then
                'PDF creation starts
                If SAFObject.SAFType = "SDInvoice" Then
                    ' Only SDInvoice uses a per-user fixed report; for other types the report is
                    ' chosen per document below.
                    SelectedReportID = CInt(SAFObject.SAFConnect.GetUserOption(SAFObject.SAFConnect.UserID, "E_Invoice", "EAKReport", 0, False))
                Else
                    SelectedReportID = 0
                End If

                ' Splits the bare id list into one entry per document; each id gets its own PDF
                ' render and attachment entry.
                SendSaleArr = Split(SendSaleIDList, ",")
                For i = 0 To UBound(SendSaleArr)


                    ' Every document in the batch renders to the same PDF path, so the previous
                    ' document's file is deleted first. Otherwise the existence check below could
                    ' pass on a stale file.
                    If File.Exists(PDFFileNameFull) Then
                        File.Delete(PDFFileNameFull)
                    End If

                    On Error GoTo HError
                    iRepID = 0
                    ' Report choice order: a per-user fixed report, otherwise the company report
                    ' for this type, then the SelectedReportID property, then DefaultReportID. If
                    ' all are 0, the document gets no attachment.
                    If SelectedReportID = 0 Then

                        If UseCompanyReports Then
                            'CREATE Report
                            rsObjSQL = "select idgrreport  from grcompreport where docname='" & SAFObject.SAFType & "' and idgrcompany=(select idgrcompany from gdocument where id=" & SendSaleArr(i) & ")"
                            rsRep = mSAFConnect.Parent.InitObject(rsObjSQL, "", "", "", SAFRecordSetType.saForwardOnly)

                            If Not rsRep.EOF Then
                                iRepID = CInt(rsRep.Field("idgrreport"))
                            End If

                        End If

                        If iRepID = 0 Then
                            If mProperties.Exists("SelectedReportID") Then
                                iRepID = CInt(ParamsValue(mProperties, "SelectedReportID"))
                            End If
                        End If


                        If iRepID = 0 Then
                            If mProperties.Exists("DefaultReportID") Then
                                iRepID = CInt(ParamsValue(mProperties, "DefaultReportID"))
                            End If
                        End If

                    Else
                        iRepID = SelectedReportID
                    End If

                    ' A missing output file after the render fails the whole batch, not just this
                    ' document.
                    If iRepID <> 0 Then
                        Call SBEProxy.ExportReport(iRepID, SendSaleArr(i), PDFFileNameFull, Nothing)
                        If Not File.Exists(PDFFileNameFull) Then
                            ErrText = ErrText & vbCrLf & SStr(str_ErrCannotCreateFile) & PDFFileNameFull
                            ExportedOK = False
                            GoTo L1010
                        End If
                        ' The PDF is kept as a base64 string in attfiles, keyed by document id,
                        ' for the send call.
                        BinArray = File2Bin(PDFFileNameFull)
                        BinString = Convert.ToBase64String(BinArray)

                        If attfiles Is Nothing Then
                            attfiles = New Dictionary(Of String, String)
                        End If
                        ' A delivery note linked to an invoice is keyed under the invoice id.
                        ' Otherwise it keeps its own id. Notes of one invoice share one PDF.
                        If SAFObject.SAFType = "SDConsignmD" Then
                            'OASI-2034: Kui SDConsignmD`s on link SDINvoice külge, siis võta info Sinna
                            rsObjSQL = "select IDSDInvoice from L_SDConsignmD with (nolock) where IDRef=" & SendSaleArr(i)
                            rsID = mSAFConnect.Parent.InitObject(rsObjSQL, "", "", "", SAFRecordSetType.saForwardOnly)

                            If Not rsID.EOF Then
                                SendSaleArr(i) = Convert.ToString(rsID.Field("idsdinvoice"))
                            End If
                        End If
                        ' Assigning by key replaces an earlier entry for the same id, so only the
                        ' last rendered PDF per key is kept.
                        attfiles(SendSaleArr(i)) = BinString
                    End If
                Next i
                'CREATE Report ends
            End If

            ' When no preset XML was given, the XML written by the inner exporter is read back
            ' from disk; empty content fails the batch.
            If XMLString.Length = 0 Then

                XMLString = LoadXML(tFN)

                If XMLString = "" Then
                    ErrText = ErrText & vbCrLf & SStr(str_ErrLoadingXML) & tFN
                    ExportedOK = False
                    GoTo L1010
                End If
            End If

            Dim sp As String = ""
            ' Looks up the registry code of the company set as owner; if nothing is found, sp
            ' stays empty and is still passed to the proxy.
            rsTmp = mSAFConnect.Parent.InitObject("select regno from grcompany where id=(select dbo.getOption(0,'owner','grcompany',''))", "", "", "", SAFRecordSetType.saForwardOnly)
            If Not rsTmp.EOF Then
                sp = Convert.ToString(rsTmp.Field("regno"))
            End If


            tProxy = New clsProxy()

            tProxy.Init(tFitekUsername, tFitekPassword, tURL, sp)

            ' attfiles is Nothing when PDFs are off or no report was rendered, so the invoices are
            ' then sent without attachments.
            tReply = tProxy.SendSaleInvoices(XMLString, attfiles)
            '------------------------ Error handling
            If tProxy.LastError = "" AndAlso tReply.Contains("<status>0</status>") Then
                ' Success requires both no proxy error and a status element of 0 in the reply
                ' text; anything else counts as a failed send.
                ExportedOK = True
                If File.Exists(tFN) Then
                    File.Move(tFN, fnp + SentPath + "\" + fn)
                End If
                If bPDF Then
                    If File.Exists(PDFFileNameFull) Then
                        File.Move(PDFFileNameFull, fnp + SentPath + "\" + PDFFileName)
                    End If

                End If

            Else
                ' The error text combines a fixed message, the proxy error and the raw reply, and
                ' the files move to the export-errors folder instead of the sent folder.
                ErrText = ErrText & vbCrLf & SStr(str_ErrSOAPSendFailed) & vbCrLf & tProxy.LastError & vbCrLf & tReply
                If File.Exists(tFN) Then
                    File.Move(tFN, fnp + ExpErrorsPath + "\" + fn)
                End If
                If bPDF Then
                    If File.Exists(PDFFileNameFull) Then
                        File.Move(PDFFileNameFull, fnp + ExpErrorsPath + "\" + PDFFileName)
                    End If
                End If
            End If

' Every batch outcome, whether the send succeeded or a step jumped here, passes this point before
' the database updates.
L1010:

            ' Each line is prefixed with a line break, so mErrText starts with one; the final
            ' message keeps it.
            If ErrText <> "" Then mErrText = mErrText & vbCrLf & ErrText

            XMLString = "" 'Ainult esimine dokument laetakse kettalt
            '************************
            'Dokument loodud, uuendame välja ja kirjutame logisse
            '************************

            If Not ExportedOK Then
                ' On failure the error text, with single quotes doubled for the SQL literal, goes
                ' both to saflog (when audited) and to the status column.
                If bAuditSave Then
                    rsObjSQL = "insert into saflog (ts,action,description,saftype,recid,idsafuser,name,docdate) select " & SQLDate(Now()) & "," & CStr(SAFLogActions.saAuditSend) & ",'Fitek: " + SStr(str_ErrSOAPSendFailed) & vbCrLf & Replace(ErrText, "'", "''") & "','" + SAFObject.SAFType + "',g.id," & CStr(mSAFConnect.UserID) & ",g.sourcedocno,g.docdate from gdocument g where " & QueryDocNo
                    mSAFConnect.ExecuteSQL(rsObjSQL, SQLExecuteEnum.saExecuteImmediate)
                End If
                If SAFObject.SAFType = "SDInvoice" Then
                    rsObjSQL = "update sdinvoice set einvoicesentts='1899-12-30T00:00:00', EInvoiceSendStatus='" & Replace(ErrText, "'", "''") & "' where " & QueryDocNo
                ElseIf SAFObject.SAFType = "SDConsignmD" Then
                    ' For delivery notes, the status is written to the linked sdinvoice rows
                    ' through the join, not to the note rows.
                    rsObjSQL = "update i set einvoicesentts='1899-12-30T00:00:00', EInvoiceSendStatus='" & Replace(ErrText, "'", "''") & "' from sdconsignmd s  inner join sdinvoice i on i.id=s.idsdinvoice where s." & QueryDocNo
                End If
                mSAFConnect.ExecuteSQL(rsObjSQL, SQLExecuteEnum.saExecuteImmediate)
            Else
                If bAuditSave Then
                    rsObjSQL = "insert into saflog (ts,action,description,saftype,recid,idsafuser,name,docdate) select " & SQLDate(Now()) & "," & CStr(SAFLogActions.saAuditSend) & ",'Fitek: " + SStr(str_SOAPSendSuccess) & "','" + SAFObject.SAFType + "',g.id," & CStr(mSAFConnect.UserID) & ",g.sourcedocno,g.docdate from gdocument g where " & QueryDocNo
                    mSAFConnect.ExecuteSQL(rsObjSQL, SQLExecuteEnum.saExecuteImmediate)
                End If

                ' Only batches confirmed by the service are counted, adding the number of ids in
                ' the batch.
                ExportedCount = ExportedCount + ProcessedCount
                If SAFObject.SAFType = "SDInvoice" Then
                    rsObjSQL = "update sdinvoice set einvoicesentts=getdate(), EInvoiceSendStatus='OK' where " & QueryDocNo
                ElseIf SAFObject.SAFType = "SDConsignmD" Then
                    rsObjSQL = "update i set einvoicesentts=getdate(), EInvoiceSendStatus='OK' from sdconsignmd s  inner join sdinvoice i on i.id=s.idsdinvoice where s." & QueryDocNo
                End If
                mSAFConnect.ExecuteSQL(rsObjSQL, SQLExecuteEnum.saExecuteImmediate)
            End If
            ' Reset so the next batch's audit and status text holds only its own errors.
            ErrText = ""

        End While ' While not SAFObj.EOF
' Reached when the loop ends normally or through an error jump; ExportedCount holds the ids
' counted for successful batches up to that point.
HError:
        ParamsValue(mProperties, "ExportedCount") = ExportedCount

        ' Captured before On Error Resume Next, which clears Err; empty when no runtime error
        ' occurred.
        ErrDescription = Err.Description
        On Error Resume Next

        mSAFObj = Nothing
        tProxy = Nothing

        ' No collected errors and no runtime error means a success notice. Otherwise a critical
        ' message is shown and the same text is logged.
        If mErrText = "" And ErrDescription = "" Then
            If Not mCallback Is Nothing Then
                Call mCallback.Notify(124, enuSAFNotifies.saDataRowsProcessed)
                If Not bAutoExport Then Call mCallback.MsgBox(124, SStr(str_ExportOK), SAFMsgBoxStyle.saInformation)
            End If
        Else
            ' Normalises line breaks: existing CRLF pairs are parked as Chr(255), lone LF becomes
            ' CRLF, then the parked pairs return as CRLF, so "a" & vbCrLf & "b" & vbLf & "c" ends
            ' with two CRLF breaks.
            mErrText = Replace(mErrText, vbCrLf, Chr(255))
            mErrText = Replace(mErrText, vbLf, vbCrLf)
            mErrText = Replace(mErrText, Chr(255), vbCrLf)

            If Not mCallback Is Nothing Then
                Call mCallback.Notify(124, enuSAFNotifies.saDataRowsProcessed, " ")
                Call mCallback.MsgBox(124, mErrText & vbCrLf & ErrDescription, SAFMsgBoxStyle.saCritical)
                ' The log entry is written only when a callback exists, using the path set in
                ' mLogFileName; it is skipped if the error happened before that path was set.
                WriteLog(mErrText & If(ErrDescription <> "", vbCrLf & ErrDescription, ""))
            End If
        End If

        Err.Clear()
    End Function

    ''' <summary>
    ''' Export-only plugin: importing does nothing and returns Nothing.
    ''' </summary>
    Public Function ImportData(SAFConnect As SAFTypeLibNET.ISAFConnect, FileName As String) As Object Implements Mellaria.SAF.SAFPluginNET.ISAFImportExportNET.ImportData
        Return Nothing
    End Function

    Public ReadOnly Property ImportFileMask As String Implements Mellaria.SAF.SAFPluginNET.ISAFImportExportNET.ImportFileMask
        Get
            Return ""
        End Get
    End Property

    Public Property IsNETPlugin As Boolean Implements ISAFImportExportNET.IsNETPlugin

    Public Property Mode As String Implements ISAFImportExportNET.Mode
End Class
