' Replacement for the e-invoice converter plug-in Mellaria.SAF.SAFEInvoiceImpExpNET.DefaultPlugin.
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFPluginNET

Namespace Mellaria.SAF.SAFEInvoiceImpExpNET

    Public Class DefaultPlugin
        Implements ISAFPluginNET

        Public Function CreatePlugin(ByVal Name As String, Optional ByVal Language As SAFLanguageEnum = SAFLanguageEnum.elangEST) As ISAFImportExportNET Implements ISAFPluginNET.CreatePlugin
            Return Nothing
        End Function

        Public Function PluginTypes() As HashSet(Of IPluginTypeInfoNET) Implements ISAFPluginNET.PluginTypes
            Return New HashSet(Of IPluginTypeInfoNET)
        End Function
    End Class

End Namespace
