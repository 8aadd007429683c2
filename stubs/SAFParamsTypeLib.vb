' Stand-in for the host program's Mellaria.SAF.SAFParamsTypeLib: the parameter bag that carries
' plug-in properties. Visual Basic will not let an interface declare both a property and its
' get_/set_ methods, so the extension methods below serve the get_ParamsValue and
' set_ParamsValue calls.
Imports System.Runtime.CompilerServices

Namespace Mellaria.SAF.SAFParamsTypeLib

    Public Interface ISAFParams
        Function Exists(ByVal Name As String) As Boolean
        Property ParamsValue(ByVal Name As String) As Object
    End Interface

    Public Module ISAFParamsExtensions
        <Extension>
        Public Function get_ParamsValue(ByVal Params As ISAFParams, ByVal Name As String) As Object
            Return Params.ParamsValue(Name)
        End Function

        <Extension>
        Public Sub set_ParamsValue(ByVal Params As ISAFParams, ByVal Name As String, ByVal Value As Object)
            Params.ParamsValue(Name) = Value
        End Sub
    End Module

End Namespace
