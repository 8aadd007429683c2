' Stand-in for the host program's helper library Mellaria.SAF.ServFunctions.
Imports System.IO
Imports Mellaria.SAF.SAFParamsTypeLib

Namespace Mellaria.SAF.ServFunctions

    Public Module SAFServFunctions

        Public Enum ReadMode
            Binary = 0
            RD_MODE_CREATE = 1
        End Enum

        Public Property ParamsValue(ByVal Params As ISAFParams, ByVal Name As String) As Object
            Get
                Return Params.ParamsValue(Name)
            End Get
            Set(ByVal value As Object)
                Params.ParamsValue(Name) = value
            End Set
        End Property

        Public Function File2Bin(ByVal FileName As String, Optional ByVal Mode As ReadMode = ReadMode.Binary) As Byte()
            Return File.ReadAllBytes(FileName)
        End Function

        Public Sub Bin2File(ByVal FileName As String, ByVal Data As Byte(), Optional ByVal Mode As ReadMode = ReadMode.RD_MODE_CREATE)
            File.WriteAllBytes(FileName, Data)
        End Sub

        ''' <summary>A quoted SQL date-time literal.</summary>
        Public Function SQLDate(ByVal Value As Date, Optional ByVal WithTime As Boolean = True, Optional ByVal Quoted As Boolean = True) As String
            Dim s As String = Value.ToString(If(WithTime, "yyyy-MM-ddTHH:mm:ss", "yyyy-MM-dd"), Globalization.CultureInfo.InvariantCulture)
            Return If(Quoted, "'" & s & "'", s)
        End Function

    End Module

End Namespace
