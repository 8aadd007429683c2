' Stand-in for the host program's type library Mellaria.SAF.SAFTypeLibNET: the interfaces and
' enums that the plug-ins use. The host program itself is not rebuilt; SAFHost.vb implements
' these interfaces over a SQLite database.
Namespace Mellaria.SAF.SAFTypeLibNET

    Public Enum SAFLanguageEnum
        elangDEFAULT = 0
        Language_English = 1
        elangENG = 1
        Language_Estonian = 2
        elangEST = 2
        Language_Russian = 3
        elangRUS = 3
    End Enum

    ''' <summary>What a plug-in asks of its host; every licence name is the one value.</summary>
    Public Enum SAFServerAttributeEnum
        SAF_NeedLicense = 55
        SAE_NEED_LICENSE = 55
        saServerNeedLicense = 55
        NeedLicense = 55
        saNeedLicense = 55
        safLicenseRequest = 55
        FileExportFormatTechTest = 56
    End Enum

    Public Enum SAFRecordSetType
        safRSTDefault = 0
        SAF_ro = 1
        safReadOnly = 1
        Presentation = 2
        saOpenStatic = 3
        srsStatic = 3
        SAF_SQLro = 4
        saForwardOnly = 5
        safForwardOnly = 5
    End Enum

    ''' <summary>Audit rights are bits; the write-log right is one bit under every name.</summary>
    <Flags>
    Public Enum SAFObjectAudits
        OA_WriteLog = 16
        SAF_AllowAudit = 16
        SAF_OA_Insert = 16
        saObjAudit = 16
        safOAadding = 16
        saoMaskAudits = &HFFFF
    End Enum

    ''' <summary>The action of a log row: an error, or a send.</summary>
    Public Enum SAFLogActions
        SAFLA_Error = 9
        saAuditSend = 10
        safETInvSOAP_Error = 9
    End Enum

    Public Enum SAFEventTypeEnum
        SAF_EVENT_ERROR = 9
    End Enum

    Public Enum SQLExecuteEnum
        SAF_ExecuteNoOutput = 0
        SQLExec_LogAudit = 0
        saExecuteImmediate = 0
        safExec = 0
    End Enum

    Public Enum enuSAFNotifies
        SAF_StatusText = 1
        SNOTIFY_CONFIRM = 1
        SAFNTF_COMPLETE = 1
        saDataRowsProcessed = 1
        safNotifyFinish = 1
        SAFNotified = 1
    End Enum

    Public Enum SAFMsgBoxStyle
        SAF_MsgOKOnly = 0
        smsgOKOnly = 0
        SAFMsgBoxOK = 0
        SMSGBOX_ICONERROR = 16
        smsgError = 16
        saCritical = 16
        SAF_MsgExclamation = 48
        saExclamation = 48
        SAFMsgBoxIconExclamation = 48
        vbExclamation = 48
        SMSGBOX_ICONINFORMATION = 64
        saInformation = 64
    End Enum

    Public Module SAFConstants
        Public Const ownerCurrent As Integer = 0
        Public Const SAFNotifyShow As enuSAFNotifies = enuSAFNotifies.SAFNotified
    End Module

    Public Interface ISAFCallback
        Sub Notify(ByVal ID As Integer, ByVal Notify As enuSAFNotifies, Optional ByVal Text As String = "", Optional ByVal Data As Object = Nothing)
        Sub MsgBox(ByVal ID As Integer, ByVal Text As String, ByVal Style As SAFMsgBoxStyle, Optional ByVal Title As String = "", Optional ByVal HelpFile As String = "", Optional ByVal Context As Integer = 0)
    End Interface

    Public Interface ISAFTableInfos
        Function ParamsObject(ByVal Name As String) As SAFParamsTypeLib.ISAFParams
    End Interface

    Public Interface ISAFParent
        Function InitObject(ByVal SAFTypeOrSQL As String, ByVal Fields As String, ByVal Filter As String, ByVal Order As String, ByVal RSType As SAFRecordSetType) As ISAFObject
        ReadOnly Property TableInfos As ISAFTableInfos
    End Interface

    Public Interface ISAFConnect
        ReadOnly Property UserID As Integer
        ReadOnly Property Parent As ISAFParent
        Function GetOption(ByVal Owner As Integer, ByVal Section As String, ByVal Name As String, ByVal DefValue As Object, Optional ByVal Refresh As Boolean = False) As Object
        Function GetUserOption(ByVal UserID As Integer, ByVal Section As String, ByVal Name As String, ByVal DefValue As Object, Optional ByVal Refresh As Boolean = False) As Object
        Sub SetUserOption(ByVal UserID As Integer, ByVal Section As String, ByVal Name As String, ByVal Value As Object, Optional ByVal Refresh As Boolean = False)
        Function ExecuteSQL(ByVal SQL As String, ByVal Mode As SQLExecuteEnum) As Object
        Function GetAudit(ByVal UserID As Integer, ByVal SecClass As String, ByVal SecObject As String, ByVal ID As Integer, ByVal Mask As SAFObjectAudits) As SAFObjectAudits
    End Interface

    Public Interface ISAFObject
        Default ReadOnly Property Field(ByVal Name As String) As Object
        ReadOnly Property EOF As Boolean
        ReadOnly Property SAFConnect As ISAFConnect
        ReadOnly Property SAFType As String
        ReadOnly Property Filter As String
        Sub FirstRec()
        Sub NextRec()
    End Interface

End Namespace
