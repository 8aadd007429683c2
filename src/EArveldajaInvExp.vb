Option Compare Text

Imports System.IO
Imports System.Xml
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFEInvoiceImpExpNET
Imports Mellaria.SAF.ScriptProxy
Imports Mellaria.SAF.SAFEArveldaja
Imports Mellaria.SAF.ServFunctions.SAFServFunctions
Imports Mellaria.SAF.VB6Helper.VB6Helper

''' <summary>
''' Host-facing export plugin that sends the selected sales invoices or consignment notes to an
''' e-invoicing channel as base64 XML plus an optional PDF, moving files and recording the outcome
''' per record.
''' </summary>
<ProgId("SAFEAKImpExpNET.EArveldajaInvExp")> _
Public Class EArveldajaInvExp
    Implements SAFPluginNET.ISAFImportExportNET

    ''' <summary>
    ''' Contract state parsed from the owner's contract option; export runs only when the state is
    ''' Created.
    ''' </summary>
    Enum ContractStateEnum
        Missing
        Created
        Terminated
    End Enum

    ''' <summary>
    ''' Host callback used for status text and message boxes at the end of ExportData, and also
    ''' handed to the inner XML exporter plugin.
    ''' </summary>
    Private mCallback As SAFTypeLibNET.ISAFCallback

    ''' <summary>
    ''' Parameter bag shared with the host, read for inputs such as XMLString, UseCompanyReports,
    ''' SBEProxy, BankAccountID, SelectedReportID and DefaultReportID, and written with Refresh and
    ''' ExportedCount as outputs.
    ''' </summary>
    Private mProperties As SAFParamsTypeLib.ISAFParams
    Private mSAFConnect As SAFTypeLibNET.ISAFConnect
    Private domOB As XmlDocument
    Private domE_Invoice As XmlElement
    ''' <summary>
    ''' Read-only record set over the selection, walked record by record in ExportData and released
    ''' at XExit.
    ''' </summary>
    Private mSAFObj As SAFTypeLibNET.ISAFObject
    Private mInvoicesNumber As Integer
    Private mInvoicesTotal As Decimal
    Private mRowCount As Integer
    ''' <summary>
    ''' Accumulates one line per failed record across the whole run, so a single message at the end
    ''' can list every partner whose invoice was not sent.
    ''' </summary>
    Private mErrText As String = ""
    ''' <summary>
    ''' Fixed working name used both as the last folder of the data path and as the log file prefix.
    ''' </summary>
    Private tType As String

    Private WriteOnly Property ISAFImportExportNET_Callback As SAFTypeLibNET.ISAFCallback Implements SAFPluginNET.ISAFImportExportNET.Callback
        Set(value As SAFTypeLibNET.ISAFCallback)
            mCallback = value
        End Set
    End Property

    Private Property ISAFImportExportNET_Properties As SAFParamsTypeLib.ISAFParams Implements SAFPluginNET.ISAFImportExportNET.Properties
        Get
            Return mProperties
        End Get
        Set(value As SAFParamsTypeLib.ISAFParams)
            mProperties = value
        End Set
    End Property

    ''' <summary>
    ''' Advertises the plugin's needs to the host: a licence request, a file mask, no file dialog
    ''' and a default report ID.
    ''' </summary>
    Private Sub Class_Initialize()
        mProperties = CreateParams()

        ParamsValue(mProperties, "NeedLicense") = SAFTypeLibNET.SAFServerAttributeEnum.safLicenseRequest
        ParamsValue(mProperties, "FileMask") = SStr(safStrings.strFileMask, "PDF", "OB")
        ParamsValue(mProperties, "NoFileDialog") = True
        ParamsValue(mProperties, "NeedDefaultReportID") = True
    End Sub

    ''' <summary>
    ''' Both constructors fill mProperties with the same defaults and set tType to the same fixed
    ''' name.
    ''' </summary>
    Public Sub New(Optional ByVal pType As String = "")
        Class_Initialize()
        tType = "EArveldaja"
    End Sub

    Public Sub New()
        Class_Initialize()
        tType = "EArveldaja"
    End Sub

    Private Sub Class_Terminate()
        mProperties = Nothing
    End Sub

    ''' <summary>
    ''' No options dialog is shown; the host is always told to carry on.
    ''' </summary>
    Private Function ISAFImportExportNET_SetOptions(ByVal SAFObject As SAFTypeLibNET.ISAFObject, ByVal Selection As Object) As Boolean Implements SAFPluginNET.ISAFImportExportNET.SetOptions
        Return True
    End Function

    ''' <summary>
    ''' Sends each selected record in turn, and the host reads the count of successful sends back
    ''' from ExportedCount.
    ''' </summary>
    Private Function ISAFImportExportNET_ExportData(ByVal SAFObject As SAFTypeLibNET.ISAFObject, ByVal Selection As Object, ByVal FileName As String) As Object Implements SAFPluginNET.ISAFImportExportNET.ExportData
        Dim pdfContent As Byte() = New Byte() {}
        Dim xmlContent As Byte() = New Byte() {}
        Dim addPdf As Boolean
        Dim pdfBase64 As String
        Dim XMLok As Boolean
        Dim ErrText As String = ""

        Dim idx As Integer
        Dim RecCount As Integer
        Dim uError As Boolean
        Dim contractOption As String = ""

        Dim xmlString As String = ""
        Dim pluginFactory As SAFPluginNET.ISAFPluginNET
        Dim exporterPlugin As SAFPluginNET.ISAFImportExportNET
        Dim mIdsList As String = ""
        Dim eaProxy As EArveldajaProxy = Nothing
        Dim AppPath As String
        Dim errDescription As String

        Dim useCompanyReports As Boolean = True
        Dim selParam As String
        Dim eInvoiceLog As Boolean
        Dim OwnerName As String = ""
        Dim defaultReport As Integer
        Dim defaultReportID As Integer
        Dim safObjEx As SAFTypeLibNET.ISAFObject
        Dim reportObj As SAFTypeLibNET.ISAFObject
        Dim SAFType As String = "SAF"
        Dim OwnerRegNo As String = ""
        Dim lastChangeDate As String = ""

        Dim xmlname As String
        Dim pdfname As String
        Dim xmlPath As String
        Dim pdfPath As String
        Dim identifier As String = ""
        Dim SendStatus As String = ""
        Dim channelID As String
        Dim SQL As String
        Dim ownerId As Integer
        Dim partnerName As String = ""
        Dim clientState As ContractStateEnum
        Dim SBEProxy As SAFSBEproxy
        Dim realInvoiceId As Integer
        Dim partnerCode As String
        Dim docNo As String

        ' Any runtime error in the body jumps to XExit, which still reports the count so far and
        ' shows the error text.
        On Error GoTo XExit

        If mProperties.Exists("XMLString") Then xmlString = Convert.ToString(ParamsValue(mProperties, "XMLString"))
        If mProperties.Exists("UseCompanyReports") Then useCompanyReports = CBool(ParamsValue(mProperties, "UseCompanyReports"))

        ' With caller-supplied XML only the current record is exported, selected by its id.
        If xmlString.Length > 0 Then
            selParam = "id=" & Convert.ToString(SAFObject.Field("id"))
            ParamsValue(mProperties, "Refresh") = "RefreshCurrent"
        Else
            If Not IsNothing(Selection) Then
                If IsArray(Selection) Then
                    ' The loop leaves idx at UBound + 1, so idx = 1 after it means one element
                    ' starting at index 0; for {42} the list is ",42" and selParam becomes "ID IN
                    ' (42)", for {5,7} idx ends at 2 and the refresh is RefreshAll.
                    For idx = LBound(Selection) To UBound(Selection)
                        mIdsList = mIdsList & "," & CStr(CType(Selection, Array).GetValue(idx))
                    Next idx
                    If idx = 1 Then
                        'Process only current record
                        ParamsValue(mProperties, "Refresh") = "RefreshCurrent"
                    Else
                        ParamsValue(mProperties, "Refresh") = "RefreshAll"
                    End If
                    ' Mid$ from position 2 drops the leading comma that the loop puts before every
                    ' id.
                    selParam = "ID IN (" & Mid$(mIdsList, 2) & ")"
                Else
                    ' A bare number is one record id; any other non-array value is taken as a
                    ' ready-made filter clause.
                    If IsNumeric(Selection) Then
                        selParam = "ID=" & CStr(Selection)
                        'Process only current record
                        ParamsValue(mProperties, "Refresh") = "RefreshCurrent"
                    Else 'It means FILTER
                        ParamsValue(mProperties, "Refresh") = "RefreshAll"
                        selParam = Convert.ToString(Selection)
                    End If
                End If
            Else
                ParamsValue(mProperties, "Refresh") = "RefreshAll"
                selParam = SAFObject.Filter
            End If
        End If

        ' Reopens the same document type with the built selection so the loop gets its own
        ' read-only cursor, independent of the caller's object.
        mSAFObj = SAFObject.SAFConnect.Parent.InitObject(SAFObject.SAFType, "", selParam, "", SAFTypeLibNET.SAFRecordSetType.safReadOnly)

        SBEProxy = ParamsValue(mProperties, "SBEProxy")
        mSAFConnect = SAFObject.SAFConnect
        ' Logging to saflog is on only when the audit flags for this document type include the
        ' adding bit.
        eInvoiceLog = (GetOAByName(mSAFConnect, SAFObject.SAFType, 0, SAFTypeLibNET.SAFObjectAudits.safOAadding) And SAFTypeLibNET.SAFObjectAudits.safOAadding) <> 0
        addPdf = CBool(SAFObject.SAFConnect.GetUserOption(SAFObject.SAFConnect.UserID, "E_Invoice", "AddPdf", False, False))
        AppPath = GetAppDataFolder()
        ' The owner company id comes from the Owner/GRCompany option and selects the grcompany row
        ' whose Regno and Name identify the sender.
        ownerId = CInt(mSAFConnect.GetOption(0, "Owner", "GRCompany", 0, False))
        safObjEx = mSAFConnect.Parent.InitObject("select * from grcompany where id=" & ownerId, "", "", "", SAFTypeLibNET.SAFRecordSetType.safForwardOnly)

        clientState = ContractStateEnum.Missing
        ' Only a contract in state Created passes; Missing or Terminated stops the run before any
        ' record is touched.
        ReadEArveldajaOption(mSAFConnect, contractOption, clientState, OwnerRegNo, lastChangeDate)
        If clientState <> ContractStateEnum.Created Then
            mErrText = SStr(safStrings.str_eaNoContract)
            GoTo XExit
        End If
        ' The registry code stored with the contract must match the owner company's Regno; under
        ' Option Compare Text this check ignores letter case.
        If OwnerRegNo <> Convert.ToString(safObjEx.Field("Regno")) Then
            mErrText = SStr(safStrings.str_eaOwnerRegNoMismatch)
            GoTo XExit
        End If
        OwnerName = Convert.ToString(safObjEx.Field("Name"))

        If Not Directory.Exists(AppPath) Then
            mErrText = SStr(safStrings.str_AppDataNotExist)
            GoTo XExit
        End If
        ' Guarantees a trailing backslash so the relative folder names below can simply be
        ' appended.
        If Right(AppPath, 1) <> "\" Then AppPath = AppPath & "\"
        If Not Directory.Exists(AppPath & "Mellaria") Then Directory.CreateDirectory(AppPath & "Mellaria")
        If Not Directory.Exists(AppPath & "Mellaria\SAF") Then Directory.CreateDirectory(AppPath & "Mellaria\SAF")

        ' RootPath is set before InitPaths is called, and every folder created after it is built
        ' under AppPath.
        RootPath = "Mellaria\SAF\" & tType
        If Not Directory.Exists(AppPath & RootPath) Then Directory.CreateDirectory(AppPath & RootPath)

        InitPaths()
        If Not Directory.Exists(AppPath & ExpErrorsPath) Then Directory.CreateDirectory(AppPath & ExpErrorsPath)
        If Not Directory.Exists(AppPath & ImpErrorsPath) Then Directory.CreateDirectory(AppPath & ImpErrorsPath)
        If Not Directory.Exists(AppPath & ExportPath) Then Directory.CreateDirectory(AppPath & ExportPath)
        If Not Directory.Exists(AppPath & ImportPath) Then Directory.CreateDirectory(AppPath & ImportPath)
        If Not Directory.Exists(AppPath & ImportedPath) Then Directory.CreateDirectory(AppPath & ImportedPath)
        If Not Directory.Exists(AppPath & SentPath) Then Directory.CreateDirectory(AppPath & SentPath)
        ' identifier is still empty at this point, so with the fixed tType the log file name ends
        ' in "EArveldajaSend.log".
        mLogFileName = AppPath & "Mellaria\SAF\" & tType & "\" & tType & "Send" & identifier & ".log"

        mSAFObj.FirstRec()
        While Not mSAFObj.EOF

            ErrText = ""
            XMLok = False
            ' Cleared for each record so that a record without a report does not send the previous
            ' record's PDF.
            pdfContent = New Byte() {}

            idx = CInt(mSAFObj.Field("id"))
            ' Single-record filter reused for the inner exporter, the saflog insert and the status
            ' update of this record.
            Dim recFilter As String = "id in (" & idx & ")"
            realInvoiceId = idx

            ' A consignment note is sent as the invoice linked to it, so its id is swapped for the
            ' invoice id found through IDRef.
            If SAFObject.SAFType = "SDConsignmD" Then
                'Get real invoice ID
                SQL = "select IDSDInvoice,companyname from L_SDConsignmD with (nolock) where IDRef=" & idx
                safObjEx = mSAFConnect.Parent.InitObject(SQL, "", "", "", SAFTypeLibNET.SAFRecordSetType.safForwardOnly)
                If Not safObjEx.EOF Then
                    realInvoiceId = CInt(safObjEx.Field("idsdinvoice"))
                    ' A link row with invoice id 0 means the note has no invoice yet; the record
                    ' is reported under the partner's company name and skipped.
                    If realInvoiceId = 0 Then
                        partnerName = Convert.ToString(safObjEx.Field("companyname"))
                        ErrText = partnerName & ": " & SStr(safStrings.str_eaInvoiceMissing)
                        mErrText = mErrText & vbCrLf & ErrText
                        XMLok = False
                        GoTo NextISAFObject
                    End If
                Else
                    'A note with no invoice link row has no invoice either
                    ErrText = Convert.ToString(mSAFObj.Field("sourcedocno")) & ": " & SStr(safStrings.str_eaInvoiceMissing)
                    mErrText = mErrText & vbCrLf & ErrText
                    GoTo NextISAFObject
                End If
            End If

            ' The receiving company is the invoice's own company if set, otherwise its partner;
            ' its channel, registry code and name drive the send.
            SQL = "select c.*  from sdinvoice s inner join grcompany c on c.id=isnull(s.idgrcompany, s.idpartner) where s.id=" & realInvoiceId
            safObjEx = mSAFConnect.Parent.InitObject(SQL, "", "", "", SAFTypeLibNET.SAFRecordSetType.safForwardOnly)
            channelID = Convert.ToString(safObjEx.Field("channelid"))
            partnerCode = Convert.ToString(safObjEx.Field("regno"))
            partnerName = Convert.ToString(safObjEx.Field("Name"))
            ' Falls back to the company code so error lines and the request always carry some
            ' partner label.
            If partnerName = "" Then partnerName = Convert.ToString(safObjEx.Field("Code"))

            Dim providerCode As String = ""
            ' Maps the partner's channel id to the provider code the service expects; Option
            ' Compare Text makes these matches case-insensitive, and any other value leaves the
            ' code empty.
            Select Case channelID
                Case "pEAB"
                    providerCode = "Omniva"
                Case "eEAb"
                    providerCode = "OpusCapita"
                Case "rEAb"
                    providerCode = "RIK"
                Case "tEAb"
                    providerCode = "10584597"
                Case "48EAb"
                    providerCode = "Amphora"
                Case Else
                    providerCode = ""
            End Select

            ' Without the partner's registry code the invoice cannot be addressed, so the record
            ' is reported and skipped.
            If partnerCode = "" Then
                'Partner registry code missing
                ErrText = partnerName & ": " & SStr(safStrings.str_eaRegNoMissing)
                mErrText = mErrText & vbCrLf & ErrText
                XMLok = False
                GoTo NextISAFObject
            End If

            ' An unknown or empty channel is reported together with the channel id that failed to
            ' map.
            If providerCode = "" Then
                'No Channel id for selected partner
                ErrText = partnerName & ": " & SStr(safStrings.str_eaWrongProviderCode, channelID)
                mErrText = mErrText & vbCrLf & ErrText
                XMLok = False
                GoTo NextISAFObject
            End If

            ' The name joins a 14-digit timestamp with the invoice id, so repeated sends of one
            ' invoice get separate files.
            xmlname = Mellaria.SAF.VB6Helper.VB6Helper.Vb6Format(Now, "DDMMYYYYHHNNSS") & "_" & realInvoiceId & ".xml"
            xmlPath = AppPath & ExportPath & "\" & xmlname

            ' Cutting the 4-character ".xml" gives the PDF the same base name, so both files move
            ' together to the sent or error folder.
            pdfname = Left(xmlname, Len(xmlname) - 4) & ".pdf"
            pdfPath = AppPath & ExportPath & "\" & pdfname
            docNo = Convert.ToString(Me.mSAFObj.Field("sourcedocno"))

            'Try to create XML file
            If xmlString.Length = 0 Then
                'Create plugin by yourself.
                'This method is preferred, because it is possible to pass initialized proxy object to it
                pluginFactory = New SAFEInvoiceImpExpNET.DefaultPlugin()
                ' The inner exporter is created here so it can receive the shared SBEProxy and an
                ' invoice id prefix through its properties.
                exporterPlugin = pluginFactory.CreatePlugin("EInvoiceExp", UIStrings.gSAFLanguage)
                ParamsValue(exporterPlugin.Properties, "EAK") = True
                ParamsValue(exporterPlugin.Properties, "SBEProxy") = SBEProxy
                ' With owner code R and document number D the prefix is "SAF_R_D_", matching the
                ' document id later sent as "SAF_R_D_" plus the invoice id.
                ParamsValue(exporterPlugin.Properties, "InvoiceIDPrefix") = SAFType & "_" & OwnerRegNo & "_" & docNo & "_"
                If mProperties.Exists("BankAccountID") Then
                    ParamsValue(exporterPlugin.Properties, "BankAccountID") = CInt(ParamsValue(mProperties, "BankAccountID"))
                End If
                exporterPlugin.Callback = mCallback
                ' The inner exporter writes the XML to xmlPath and reports problems through
                ' EAKError rather than a return value.
                exporterPlugin.ExportData(SAFObject, recFilter, xmlPath)

                ' An exporter error wins over a file check; any partial XML is moved to the export
                ' error folder for inspection.
                If Convert.ToString(ParamsValue(exporterPlugin.Properties, "EAKError")) <> "" Then
                    ErrText = partnerName & ": " & Convert.ToString(ParamsValue(exporterPlugin.Properties, "EAKError"))
                    mErrText = mErrText & vbCrLf & ErrText
                    If File.Exists(xmlPath) Then
                        'Move xml file into export error directory
                        File.Move(xmlPath, AppPath & ExpErrorsPath & "\" & xmlname)
                    End If
                    XMLok = False
                    GoTo NextISAFObject
                End If
                ' A missing file without an exporter error still counts as a failure of this
                ' record.
                If Not File.Exists(xmlPath) Then
                    ErrText = SStr(safStrings.str_ErrCannotCreateFile) & xmlPath
                    mErrText = mErrText & vbCrLf & ErrText
                    XMLok = False
                    GoTo NextISAFObject
                End If
            Else
                'The caller's XML is sent as it is
                File.WriteAllText(xmlPath, xmlString)
            End If

            addPdf = True
            If addPdf Then
                ' A user-level report choice applies only to sales invoices; other types start
                ' from zero and use the fallbacks.
                If SAFObject.SAFType = "SDInvoice" Then
                    defaultReportID = CInt(SAFObject.SAFConnect.GetUserOption(SAFObject.SAFConnect.UserID, "E_Invoice", "EAKReport", 0, False))
                Else
                    defaultReportID = 0
                End If

                ' An older PDF with the same name is removed first, so the File.Exists check after
                ' the report export only sees a new file.
                If File.Exists(pdfPath) Then
                    File.Delete(pdfPath)
                End If

                On Error GoTo XExit
                defaultReport = 0
                ' The report is picked in this order: user option, the company's report for this
                ' document type (when UseCompanyReports), SelectedReportID, then DefaultReportID;
                ' the first non-zero one wins.
                If defaultReportID = 0 Then
                    If useCompanyReports Then
                        ' Finds the report bound to the document's own company for this document
                        ' type through gdocument.
                        SQL = "select idgrreport " &
                                " from grcompreport" &
                                " where docname='" & SAFObject.SAFType & "' and idgrcompany=(select idgrcompany from gdocument where id=" & idx & ")"
                        reportObj = mSAFConnect.Parent.InitObject(SQL, "", "", "", SAFTypeLibNET.SAFRecordSetType.safForwardOnly)
                        If Not reportObj.EOF Then
                            defaultReport = CInt(reportObj.Field("idgrreport"))
                        End If
                    End If
                    If defaultReport = 0 Then
                        'Use the report specified by the mProperties
                        If mProperties.Exists("SelectedReportID") Then defaultReport = CInt(ParamsValue(mProperties, "SelectedReportID"))
                    End If
                    If defaultReport = 0 Then
                        'Try to read report from options
                        If mProperties.Exists("DefaultReportID") Then defaultReport = CInt(ParamsValue(mProperties, "DefaultReportID"))
                    End If

                Else
                    defaultReport = defaultReportID
                End If
                ' With no report at all the PDF is skipped and an empty byte array is sent in its
                ' place.
                If defaultReport <> 0 Then
                    'Export report
                    SBEProxy.ExportReport(defaultReport, idx, pdfPath, Nothing)
                    ' The report export is judged only by whether the PDF file now exists.
                    If Not File.Exists(pdfPath) Then
                        ErrText = SStr(safStrings.str_ErrCannotCreateFile) & pdfPath
                        mErrText = mErrText & vbCrLf & ErrText
                        XMLok = False
                        GoTo NextISAFObject
                    End If

                    'Read pdf content
                    pdfContent = File2Bin(pdfPath)
                    'Convert pdf content to base64 string
                    pdfBase64 = Convert.ToBase64String(pdfContent)
                End If
            End If

            'Read xml content
            xmlContent = File2Bin(xmlPath)

            ' One proxy instance is created on first use and reused for every later record in the
            ' run.
            If eaProxy Is Nothing Then
                eaProxy = New EArveldajaProxy
                eaProxy.Init("", "", Nothing, Nothing)
            End If

            'Send invoice as SOAP
            XMLok = eaProxy.ForwardInvoice(Convert.ToBase64String(xmlContent), _
                                            Convert.ToBase64String(pdfContent), _
                                            providerCode, _
                                            OwnerRegNo, _
                                            OwnerName, _
                                            partnerCode, _
                                            partnerName, _
                                            SAFType & "_" & OwnerRegNo & "_" & docNo & "_" & realInvoiceId, _
                                            SendStatus)

            ' Success needs all three: a true return, no LastError and status "OK"; then the
            ' status and message become the text stored on the invoice.
            If XMLok AndAlso eaProxy.LastError = "" AndAlso eaProxy.Status = "OK" Then
                ErrText = eaProxy.Status & ": " & eaProxy.Message
                If File.Exists(xmlPath) Then
                    File.Move(xmlPath, AppPath & SentPath & "\" & xmlname)
                End If
                If addPdf Then
                    If File.Exists(pdfPath) Then
                        File.Move(pdfPath, AppPath & SentPath & "\" & pdfname)
                    End If
                End If
            Else
                ' The failure line puts LastError first when present, then status and message,
                ' prefixed with the partner name.
                XMLok = False
                ErrText = partnerName & ": " & If(eaProxy.LastError <> "", eaProxy.LastError & vbCrLf, "") &
                    eaProxy.Status & " - " & eaProxy.Message
                mErrText = mErrText & vbCrLf & ErrText
                If File.Exists(xmlPath) Then
                    File.Move(xmlPath, AppPath & ExpErrorsPath & "\" & xmlname)
                End If
                If addPdf Then
                    If File.Exists(pdfPath) Then
                        File.Move(pdfPath, AppPath & ExpErrorsPath & "\" & pdfname)
                    End If
                End If
            End If


' Every record, sent or skipped, ends here to log its outcome and update the invoice row.
NextISAFObject:

            ' Clearing it means caller-supplied XML is used for at most the first record; later
            ' records go through the exporter plugin.
            xmlString = ""
            ' Doubling single quotes keeps ErrText valid inside the SQL string literals built
            ' below.
            ErrText = Replace(ErrText, "'", "''")

            'Export log
            If Not XMLok Then
                ' The saflog row takes its record id, name and date from gdocument through the
                ' same single-record filter.
                If eInvoiceLog Then
                    SQL = "insert into saflog (ts,action,description,saftype,recid,idsafuser,name,docdate)" &
                            " select " & SQLDate(Now, True, True) & "," &
                            SAFTypeLibNET.SAFLogActions.safETInvSOAP_Error &
                            ",'" & "E-arveldaja: " & SStr(safStrings.str_ErrSOAPSendFailed) & vbCrLf & ErrText &
                            "','" & SAFObject.SAFType & "',g.id," & mSAFConnect.UserID & ",g.sourcedocno,g.docdate" &
                            " from gdocument g where " & recFilter
                    mSAFConnect.ExecuteSQL(SQL, SAFTypeLibNET.SQLExecuteEnum.safExec)
                End If
                'Update sdinvoice record
                If SAFObject.SAFType = "SDInvoice" Then
                    ' A failed send stores the error text and resets the sent timestamp to a fixed
                    ' early value rather than the current time.
                    SQL = "update sdinvoice set einvoicesentts='1899-12-30T00:00:00', EInvoiceSendStatus='" & ErrText & "' where " & recFilter
                ElseIf SAFObject.SAFType = "SDConsignmD" Then
                    ' For a consignment note the update goes to the linked invoice, joined through
                    ' idsdinvoice.
                    SQL = "update i set einvoicesentts='1899-12-30T00:00:00', EInvoiceSendStatus='" & ErrText & "' from sdconsignmd s " &
                        " inner join sdinvoice i on i.id=s.idsdinvoice where s." & recFilter
                End If
                ' A document type other than these two leaves SQL as the last statement built, so
                ' that statement runs again here.
                mSAFConnect.ExecuteSQL(SQL, SAFTypeLibNET.SQLExecuteEnum.safExec)
            Else
                ' Success is logged with the send-audit action instead of the error action.
                If eInvoiceLog Then
                    SQL = "insert into saflog (ts,action,description,saftype,recid,idsafuser,name,docdate)" &
                            " select " & SQLDate(Now, True, True) & "," &
                            SAFTypeLibNET.SAFLogActions.saAuditSend &
                            ",'" & "E-arveldaja: " & SStr(safStrings.str_SOAPSendSuccess) & vbCrLf & ErrText &
                            "','" & SAFObject.SAFType & "',g.id," & mSAFConnect.UserID & ",g.sourcedocno,g.docdate" &
                            " from gdocument g where " & recFilter
                    mSAFConnect.ExecuteSQL(SQL, SAFTypeLibNET.SQLExecuteEnum.safExec)
                End If
                'Update sdinvoice record
                RecCount = RecCount + 1
                If SAFObject.SAFType = "SDInvoice" Then
                    ' The invoice gets the server time as its sent timestamp and the proxy status
                    ' text as its send status.
                    SQL = "update sdinvoice set einvoicesentts=getdate(), EInvoiceSendStatus='" & ErrText & "' where " & recFilter
                ElseIf SAFObject.SAFType = "SDConsignmD" Then
                    SQL = "update i set einvoicesentts=getdate(), EInvoiceSendStatus='" & ErrText & "' from sdconsignmd s " &
                        " inner join sdinvoice i on i.id=s.idsdinvoice where s." & recFilter
                End If
                mSAFConnect.ExecuteSQL(SQL, SAFTypeLibNET.SQLExecuteEnum.safExec)
            End If

            mSAFObj.NextRec()
        End While

' Reached after the last record, after a failed contract or folder check, or from a runtime error
' through On Error.
XExit:
        ParamsValue(mProperties, "ExportedCount") = RecCount

        ' Captured before On Error Resume Next, which resets Err and would lose the message.
        errDescription = Err.Description
        On Error Resume Next
        mSAFObj = Nothing
        eaProxy = Nothing

        ' Success is reported only when no record failed and no runtime error occurred.
        If mErrText = "" And errDescription = "" Then
            If Not mCallback Is Nothing Then
                mCallback.Notify(124, SAFTypeLibNET.enuSAFNotifies.SAF_StatusText, "", Nothing)
                If uError Then
                    'If there is warning and no confirmation, do not display final message
                Else
                    mCallback.MsgBox(124, SStr(safStrings.str_ExportOK), SAFTypeLibNET.SAFMsgBoxStyle.SAF_MsgOKOnly, "", "", 0)
                End If
            End If
        Else
            ' Normalises line ends: CRLF is parked as Chr(255), bare LF becomes CRLF, then
            ' Chr(255) returns as CRLF; "a" CRLF "b" LF "c" ends as "a" CRLF "b" CRLF "c".
            mErrText = Replace(mErrText, vbCrLf, Chr(255))
            mErrText = Replace(mErrText, vbLf, vbCrLf)
            mErrText = Replace(mErrText, Chr(255), vbCrLf)
            If Not mCallback Is Nothing Then
                mCallback.Notify(124, SAFTypeLibNET.enuSAFNotifies.SAF_StatusText, " ", Nothing)
                mCallback.MsgBox(124, mErrText & vbCrLf & errDescription, SAFTypeLibNET.SAFMsgBoxStyle.SAF_MsgExclamation, "", "", 0)
                ' Errors are written to the log file only when a callback exists, together with
                ' the message box.
                WriteLog(mErrText & If(errDescription <> "", vbCrLf & errDescription, ""), False)
            End If
        End If
        Err.Clear()

    End Function

    ''' <summary>
    ''' Import is not offered; the plugin only exports.
    ''' </summary>
    Public Function ImportData(ByVal SAFConnect As SAFTypeLibNET.ISAFConnect, ByVal FileName As String) As Object Implements SAFPluginNET.ISAFImportExportNET.ImportData
        Return Nothing
    End Function

    Public ReadOnly Property ImportFileMask As String Implements SAFPluginNET.ISAFImportExportNET.ImportFileMask
        Get
            Return ""
        End Get
    End Property

    Public Property IsNETPlugin As Boolean Implements SAFPluginNET.ISAFImportExportNET.IsNETPlugin

    Public Property Mode As String Implements SAFPluginNET.ISAFImportExportNET.Mode

    ''' <summary>
    ''' Parses the Owner/EArveldajaContract option laid out as regno#date#flag: flag "1" gives
    ''' Created, "0" gives Terminated, and anything else keeps Missing.
    ''' </summary>
    Public Shared Sub ReadEArveldajaOption(pConnect As SAFTypeLibNET.ISAFConnect, ByRef outValue As String, ByRef outState As ContractStateEnum, ByRef outRegNo As String, ByRef outDate As String)
        Dim param() As String = {}

        Try
            outValue = Convert.ToString(pConnect.GetOption(0, "Owner", "EArveldajaContract", "", False))
            outState = ContractStateEnum.Missing
            ' With no "#" the state stays Missing and the registry code and date keep whatever the
            ' caller passed in.
            If outValue.Contains("#") Then
                param = Split(outValue, "#")
                outRegNo = param(0)
                outDate = param(1)
                ' A value with fewer than three "#"-separated parts makes this index throw, and
                ' the Catch passes the error on to the caller.
                If param(2) = "1" Then
                    outState = ContractStateEnum.Created
                ElseIf param(2) = "0" Then
                    outState = ContractStateEnum.Terminated
                End If
            End If

        Catch ex As Exception
            Throw
        End Try
    End Sub
End Class
