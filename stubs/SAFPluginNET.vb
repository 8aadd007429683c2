' Stand-in for the host program's plug-in contract, Mellaria.SAF.SAFPluginNET.
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib

Namespace Mellaria.SAF.SAFPluginNET

    Public Enum SAFPluginTypeEnum
        eptoImportPlugin = 1
        eptoExportPlugin = 2
    End Enum

    Public Interface IPluginTypeInfoNET
        Property ClassName As String
        Property ClassToReplace As String
        Property PluginType As SAFPluginTypeEnum
        Property SupportedSAFTypes As HashSet(Of String)
        Property Description As Dictionary(Of SAFLanguageEnum, String)
    End Interface

    Public Class PluginTypeInfoNET
        Implements IPluginTypeInfoNET
        Public Property ClassName As String Implements IPluginTypeInfoNET.ClassName
        Public Property ClassToReplace As String Implements IPluginTypeInfoNET.ClassToReplace
        Public Property PluginType As SAFPluginTypeEnum Implements IPluginTypeInfoNET.PluginType
        Public Property SupportedSAFTypes As HashSet(Of String) Implements IPluginTypeInfoNET.SupportedSAFTypes
        Public Property Description As Dictionary(Of SAFLanguageEnum, String) Implements IPluginTypeInfoNET.Description
    End Class

    Public Interface ISAFImportExportNET
        WriteOnly Property Callback As ISAFCallback
        Property Properties As ISAFParams
        ReadOnly Property ImportFileMask As String
        Property IsNETPlugin As Boolean
        Property Mode As String
        Function SetOptions(ByVal SAFObject As ISAFObject, ByVal Selection As Object) As Boolean
        Function ExportData(ByVal SAFObject As ISAFObject, ByVal Selection As Object, ByVal FileName As String) As Object
        Function ImportData(ByVal SAFConnect As ISAFConnect, ByVal FileName As String) As Object
    End Interface

    Public Interface ISAFPluginNET
        Function CreatePlugin(ByVal Name As String, Optional ByVal Language As SAFLanguageEnum = SAFLanguageEnum.elangEST) As ISAFImportExportNET
        Function PluginTypes() As HashSet(Of IPluginTypeInfoNET)
    End Interface

End Namespace
