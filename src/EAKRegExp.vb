' Exports the records of a SAF object as XML registers sent over SOAP, splitting them into batches
' of up to BatchSize IDs. For each batch, ExportData has a "RegisterExp" plugin write an XML file,
' loads that file, sends it with an EAK or Envoice SOAP client, and moves the file to the sent or
' export-errors folder. The constructor's type string sets tType, which prefixes the option keys,
' the folder under AppData and the log file name. Errors from every batch build up in mErrText and
' are reported once, through mCallback, when the run ends.
Option Compare Text
Option Explicit On

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFPluginNET
Imports Mellaria.SAF.VB6Helper
Imports Mellaria.SAF.SAFEInvoiceImpExpNET
Imports System.IO
Imports Mellaria.SAF.ServFunctions
Imports System.Xml

''' <summary>
''' Registers the class for COM under this ProgId, so hosts can create it by name.
''' </summary>
<ProgId("EAKRegExp_NET.EAKRegExp")> _
Public Class EAKRegExp
    Implements ISAFImportExportNET

    ''' <summary>
    ''' Receives progress notifications and message boxes, and is also handed to each RegisterExp
    ''' plugin that ExportData creates.
    ''' </summary>
    Private mCallback As ISAFCallback
    ''' <summary>
    ''' Holds the defaults set in Class_Initialize_Renamed, plus any tType-prefixed Passphrase or
    ''' Identifier keys that ExportData reads.
    ''' </summary>
    Private mProperties As ISAFParams
    Private mSAFConnect As ISAFConnect
    Private domOB As XmlDocument
    Private domE_Invoice As XmlElement
    ''' <summary>
    ''' A separately initialized, filtered recordset that ExportData walks batch by batch and
    ''' releases at the end.
    ''' </summary>
    Private mSAFObj As ISAFObject
    Private mInvoicesNumber As Integer
    Private mInvoicesTotal As Decimal
    Private mRowCount As Integer

    ''' <summary>
    ''' With 2500 selected records, this gives batches of 1000, 1000 and 500, each with its own file
    ''' and SOAP call.
    ''' </summary>
    Private Const BatchSize As Integer = 1000

    ''' <summary>
    ''' Chooses clsSOAP_Envoice instead of clsSOAP_EAK when sending.
    ''' </summary>
    Private bEnvoice As Boolean
    ''' <summary>
    ''' Either "EAK" or "Envoice", used to build option names such as "EAKUrl", the AppData
    ''' subfolder and the log name.
    ''' </summary>
    Private tType As String

    ''' <summary>
    ''' Each failing batch appends a line here, and any text makes the run end with an error message
    ''' instead of success.
    ''' </summary>
    Private mErrText As String
    ' Interface implementation
    Private WriteOnly Property Callback() As ISAFCallback Implements ISAFImportExportNET.Callback
        Set(ByVal Value As ISAFCallback)
            mCallback = Value
        End Set
    End Property

    Private Property Properties() As ISAFParams Implements ISAFImportExportNET.Properties
        Get
            Properties = mProperties
        End Get
        Set(ByVal Value As ISAFParams)
            mProperties = Value
        End Set
    End Property

    Private Sub Class_Initialize_Renamed()
        mProperties = CreateParams()
        ParamsValue(mProperties, "NeedLicense") = SAFServerAttributeEnum.NeedLicense
        ParamsValue(mProperties, "FileMask") = SStr(safStrings.strFileMask, "", "")
        ParamsValue(mProperties, "NoFileDialog") = True
    End Sub

    Public Sub New(Optional ByVal pType As String = "")
        Class_Initialize_Renamed()
        ' Option Compare Text makes this comparison case-insensitive, so "envoice" also selects
        ' Envoice, and any other value falls back to EAK.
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
    ''' Accepts any options without changes.
    ''' </summary>
    Private Function ISAFImportExportNET_SetOptions(ByVal SAFObject As ISAFObject, ByVal Selection As Object) As Boolean Implements ISAFImportExportNET.SetOptions
        ISAFImportExportNET_SetOptions = True
    End Function

    Private Function ISAFImportExportNET_ExportData(ByVal SAFObject As ISAFObject, ByVal Selection As Object, ByVal FileName As String) As Object Implements ISAFImportExportNET.ExportData
        Dim ExternalOperation As Boolean
        Dim AuditsOn As Boolean
        Dim bCont As Boolean
        Dim I As Integer
        Dim mAppDataFolder As String
        Dim FirstRun As Integer
        Dim RegisterXML As String
        Dim IdentString As String
        Dim objErrInfo As String
        Dim SAFExpConv As ISAFImportExportNET
        Dim EAKFileName As String
        Dim RegisterFileName As String
        Dim mPassPhrase As String
        Dim pluginFactory As ISAFPluginNET
        Dim curType As String
        Dim ExpString As String
        Dim soapSend As SOAPInterface
        Dim mURL As String
        Dim FilterStr As String
        Dim SQL As String

        FilterStr = ""
        IdentString = ""

        On Error GoTo Err_

        curType = SAFObject.SAFType
        FirstRun = 1

        ' Builds the record filter from Selection: an array gives an ID list, a number gives one
        ' ID, any other value is used as filter text, and Nothing uses the object's own filter.
        If Not IsNothing(Selection) Then
            If IsArray(Selection) Then
                For I = LBound(Selection) To UBound(Selection)
                    FilterStr = FilterStr & "," & CStr(CType(Selection, Array).GetValue(I))
                Next I
                If I = 1 Then
                    ParamsValue(mProperties, "Refresh") = "RefreshCurrent"
                End If
                FilterStr = "ID IN (" & Mid(FilterStr, 2) & ")"

            ElseIf IsNumeric(Selection) Then
                ' For example, Selection 42 gives "ID=42".
                FilterStr = "ID=" & CStr(Selection)
                ParamsValue(mProperties, "Refresh") = "RefreshCurrent"
            Else
                FilterStr = Convert.ToString(Selection)
            End If
        Else
            FilterStr = SAFObject.Filter
        End If
        mSAFObj = SAFObject.SAFConnect.Parent.InitObject(SAFObject.SAFType, "", FilterStr, "", SAFRecordSetType.Presentation)
        mSAFConnect = SAFObject.SAFConnect

        ' Audit rows are written only when the object type has the OA_WriteLog flag bit set.
        AuditsOn = ((GetOAByName(mSAFConnect, curType, 0, SAFObjectAudits.OA_WriteLog) And SAFObjectAudits.OA_WriteLog) <> 0)

        mPassPhrase = Convert.ToString(mSAFConnect.GetOption(0, "Owner", tType & "Passphrase", "", False))
        mURL = Convert.ToString(mSAFConnect.GetOption(0, "Owner", tType & "Url", "", False))

        ' A passphrase in Properties overrides the owner option, while the URL comes only from the
        ' options.
        If mProperties.Exists(tType & "Passphrase") Then
            mPassPhrase = Convert.ToString(ParamsValue(mProperties, tType & "Passphrase"))
        End If

        If mProperties.Exists(tType & "Identifier") Then
            IdentString = Convert.ToString(ParamsValue(mProperties, tType & "Identifier"))
        End If

        ' Jumping to Err_ with mErrText set and no runtime error takes the error-report branch.
        If mPassPhrase = "" Then
            mErrText = SStr(safStrings.str_ErrPassPhraseNotDefined)
            GoTo Err_
        End If
        If mURL = "" Then
            mErrText = SStr(safStrings.str_ErrURLNotDefined)
            GoTo Err_
        End If

        mAppDataFolder = GetAppDataFolder()
        If Not Directory.Exists(mAppDataFolder) Then
            mErrText = SStr(safStrings.str_AppDataNotExist)
            GoTo Err_
        End If
        ' Ensures a trailing backslash, so the folder names joined below form valid paths.
        If Right(mAppDataFolder, 1) <> "\" Then mAppDataFolder &= "\"
        If Not Directory.Exists(mAppDataFolder & "Mellaria") Then
            Directory.CreateDirectory(mAppDataFolder & "Mellaria")
        End If
        If Not Directory.Exists(mAppDataFolder & "Mellaria\SAF") Then
            Directory.CreateDirectory(mAppDataFolder & "Mellaria\SAF")
        End If
        ' RootPath is set before InitPaths runs, and ExpErrorsPath and the other path values are
        ' used only after that call.
        RootPath = "Mellaria\SAF\" & tType
        If Not Directory.Exists(mAppDataFolder & RootPath) Then
            Directory.CreateDirectory(mAppDataFolder & RootPath)
        End If
        InitPaths()
        If Not Directory.Exists(mAppDataFolder & ExpErrorsPath) Then
            Directory.CreateDirectory(mAppDataFolder & ExpErrorsPath)
        End If
        If Not Directory.Exists(mAppDataFolder & ImpErrorsPath) Then
            Directory.CreateDirectory(mAppDataFolder & ImpErrorsPath)
        End If
        If Not Directory.Exists(mAppDataFolder & ExportPath) Then
            Directory.CreateDirectory(mAppDataFolder & ExportPath)
        End If
        If Not Directory.Exists(mAppDataFolder & ImportPath) Then
            Directory.CreateDirectory(mAppDataFolder & ImportPath)
        End If
        If Not Directory.Exists(mAppDataFolder & ImportedPath) Then
            Directory.CreateDirectory(mAppDataFolder & ImportedPath)
        End If
        If Not Directory.Exists(mAppDataFolder & SentPath) Then
            Directory.CreateDirectory(mAppDataFolder & SentPath)
        End If

        ' With tType "EAK" and no identifier this gives "...\Mellaria\SAF\EAK\EAKSend.log".
        mLogFileName = mAppDataFolder & "Mellaria\SAF\" & tType & "\" & tType & "Send" & IdentString & ".log"

        ' Each pass of the outer loop takes up to BatchSize IDs; for example, IDs 4, 9 and 11 give
        ' "id in (4,9,11)", reach EOF and end the loop.
        mSAFObj.FirstRec()
        While Not mSAFObj.EOF
            bCont = False

            ExpString = ""

            For I = 1 To BatchSize
                ExpString = ExpString & "," & CStr(mSAFObj("id"))
                mSAFObj.NextRec()
                If mSAFObj.EOF Then Exit For
            Next I
            ExpString = "id in (" & Mid(ExpString, 2) & ")"

            ' The timestamp has one-second resolution, so a random 0-99 suffix follows it, and
            ' batches made within the same second usually get distinct names.
            Randomize()
            ' The name is the type, a 14-digit day-first timestamp and a 0-99 suffix.
            EAKFileName = curType & "_" & Vb6Format(Now(), "DDMMYYYYHHNNSS") & "_" & Int(Rnd() * 100) & ".xml"
            RegisterFileName = mAppDataFolder & ExportPath & "\" & EAKFileName

            ' A new RegisterExp plugin per batch writes only the batch's IDs (ExpString) to
            ' RegisterFileName, flagged as EAK with tType as operator.
            pluginFactory = New SAFEInvoiceImpExpNET.DefaultPlugin
            SAFExpConv = pluginFactory.CreatePlugin("RegisterExp", gSAFLanguage)
            ParamsValue(SAFExpConv.Properties, "EAK") = True
            ParamsValue(SAFExpConv.Properties, "Operator") = tType
            SAFExpConv.Callback = mCallback
            SAFExpConv.ExportData(SAFObject, ExpString, RegisterFileName)

            ' The plugin reports problems through its EAKError property; the partial file, if any,
            ' goes to the export-errors folder.
            If Convert.ToString(ParamsValue(SAFExpConv.Properties, "EAKError")) <> "" Then
                mErrText = mErrText & vbCrLf & Convert.ToString(ParamsValue(SAFExpConv.Properties, "EAKError"))
                If File.Exists(RegisterFileName) Then
                    File.Move(RegisterFileName, mAppDataFolder & ExpErrorsPath & "\" & EAKFileName)
                End If
                bCont = False
                GoTo Cont
            End If

            If Not File.Exists(RegisterFileName) Then
                mErrText = mErrText & vbCrLf & SStr(safStrings.str_ErrCannotCreateFile) & RegisterFileName
                bCont = False
                GoTo Cont
            End If

            ' An empty RegisterXML means the file could not be loaded, and it stays in the export folder.
            RegisterXML = LoadXML(RegisterFileName, tType)
            If RegisterXML = "" Then
                mErrText = mErrText & vbCrLf & SStr(safStrings.str_ErrLoadingXML) & RegisterFileName
                bCont = False
                GoTo Cont
            End If

            If bEnvoice Then
                soapSend = New clsSOAP_Envoice
            Else
                soapSend = New clsSOAP_EAK
            End If
            soapSend.AuthPhrase = mPassPhrase
            soapSend.URL = mURL
            ' FirstRun rises after every batch, failed ones included, so only the first batch is
            ' sent with the first-run flag set to True.
            If Not soapSend.SendRegisters(RegisterXML, curType, FirstRun = 1) Then
                mErrText = mErrText & vbCrLf & SStr(safStrings.str_ErrSOAPRSendFailed) & vbCrLf & soapSend.Result
                File.Move(RegisterFileName, mAppDataFolder & ExpErrorsPath & "\" & EAKFileName)
            Else
                bCont = True
                File.Move(RegisterFileName, mAppDataFolder & SentPath & "\" & EAKFileName)
            End If

' Writes one saflog row per record in the batch, selected again by ExpString, with single quotes
' in the message doubled for SQL.
Cont:
            FirstRun = FirstRun + 1
            If Not bCont Then
                If AuditsOn Then
                    SQL = "insert into saflog (ts,action,description,saftype,recid,idsafuser,name) select " & SQLDate(Now, True, True) & "," & SAFEventTypeEnum.SAF_EVENT_ERROR & ",'" & Replace(SStr(safStrings.str_ErrSOAPRSendFailed), "'", "''") & "','" & curType & "',g.id," & CStr(mSAFConnect.UserID) & ",g.code from " & curType & " g where " & ExpString
                    mSAFConnect.ExecuteSQL(SQL, SQLExecuteEnum.SQLExec_LogAudit)
                End If
            Else
                If AuditsOn Then
                    SQL = "insert into saflog (ts,action,description,saftype,recid,idsafuser,name) select " & SQLDate(Now, True, True) & "," & SAFLogActions.saAuditSend & ",'" & Replace(SStr(safStrings.str_SOAPRSendSuccess), "'", "''") & "','" & curType & "',g.id," & CStr(mSAFConnect.UserID) & ",g.code from " & curType & " g where " & ExpString
                    mSAFConnect.ExecuteSQL(SQL, SQLExecuteEnum.SQLExec_LogAudit)
                End If
            End If

        End While

' Reached when the loop ends normally, on any GoTo Err_ and on any runtime error, so cleanup and
' reporting happen once.
Err_:
        ' Read before the next statement, because On Error resets the Err object.
        objErrInfo = Err.Description
        On Error Resume Next
        mSAFObj = Nothing
        soapSend = Nothing

        ' Success is reported only when no batch added text and no runtime error happened.
        If mErrText = "" And objErrInfo = "" Then
            If Not mCallback Is Nothing Then
                mCallback.Notify(124, enuSAFNotifies.SAFNTF_COMPLETE, "", Nothing)
                If ExternalOperation Then
                Else
                    mCallback.MsgBox(124, SStr(safStrings.str_ExportOK), SAFMsgBoxStyle.smsgOKOnly, "", "", 0)
                End If
            End If
        Else
            ' Normalizes line breaks: CRLF is parked as Chr(255), bare LF becomes CRLF, then the
            ' parked marks are restored; "a CRLF b LF c" ends as "a CRLF b CRLF c" rather than
            ' producing doubled carriage returns.
            mErrText = Replace(mErrText, vbCrLf, Chr(255))
            mErrText = Replace(mErrText, vbLf, vbCrLf)
            mErrText = Replace(mErrText, Chr(255), vbCrLf)
            If Not mCallback Is Nothing Then
                mCallback.Notify(124, enuSAFNotifies.SAFNTF_COMPLETE, " ", Nothing)
                mCallback.MsgBox(124, mErrText & vbCrLf & objErrInfo, SAFMsgBoxStyle.smsgError, "", "", 0)
                ' The log entry is written only when a callback is present, and it adds the
                ' runtime error text only when there is some.
                WriteLog(mErrText & If(objErrInfo <> "", vbCrLf & objErrInfo, ""), False)
            End If
        End If
        ' Clears the error, so the caller never sees an exception; the function result is never
        ' assigned, so it returns Nothing.
        Err.Clear()

    End Function

    Public Function ImportData(ByVal SAFConnect As ISAFConnect, ByVal FileName As String) As Object Implements ISAFImportExportNET.ImportData
        Return Nothing
    End Function

    Public ReadOnly Property ImportFileMask() As String Implements ISAFImportExportNET.ImportFileMask
        Get
            Return ""
        End Get
    End Property

    Public Property IsNETPlugin As Boolean Implements ISAFImportExportNET.IsNETPlugin

    Public Property Mode As String Implements ISAFImportExportNET.Mode
End Class
