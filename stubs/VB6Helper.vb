' Stand-in for the host program's Mellaria.SAF.VB6Helper: the parameter bag factory and VB6's
' Format for dates.
Imports System.Globalization
Imports System.Text
Imports Mellaria.SAF.SAFParamsTypeLib

Namespace Mellaria.SAF.VB6Helper

    Public Module VB6Helper

        Private ReadOnly DateForms As String() = {"dd-MM-yyyy HH:mm:ss", "yyyy-MM-ddTHH:mm:ss", "dd-MM-yyyy", "yyyy-MM-dd"}

        Public Function CreateParams() As ISAFParams
            Return New SAFParams()
        End Function

        ''' <summary>
        ''' VB6's Format on a date, or on date text in the DD-MM-YYYY HH:NN:SS or ISO form. Codes
        ''' ignore case: yyyy, yy, mm (minutes right after an hour), dd, hh, nn and ss; anything
        ''' else is copied. Text that is no date comes back as it was.
        ''' </summary>
        Public Function Vb6Format(ByVal Value As Object, ByVal Format As String) As String
            Dim d As Date
            If TypeOf Value Is Date Then
                d = CDate(Value)
            Else
                Dim s As String = Convert.ToString(Value)
                If s.Length > 19 Then s = s.Substring(0, 19)
                If Not Date.TryParseExact(s, DateForms, CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return Convert.ToString(Value)
            End If
            Dim sb As New StringBuilder()
            Dim afterHour As Boolean = False
            Dim i As Integer = 0
            While i < Format.Length
                Dim rest As String = Format.Substring(i).ToLowerInvariant()
                If rest.StartsWith("yyyy") Then
                    sb.Append(d.Year.ToString("0000")) : i += 4 : afterHour = False
                ElseIf rest.StartsWith("yy") Then
                    sb.Append((d.Year Mod 100).ToString("00")) : i += 2 : afterHour = False
                ElseIf rest.StartsWith("mm") Then
                    sb.Append(If(afterHour, d.Minute, d.Month).ToString("00")) : i += 2 : afterHour = False
                ElseIf rest.StartsWith("dd") Then
                    sb.Append(d.Day.ToString("00")) : i += 2 : afterHour = False
                ElseIf rest.StartsWith("hh") Then
                    sb.Append(d.Hour.ToString("00")) : i += 2 : afterHour = True
                ElseIf rest.StartsWith("nn") Then
                    sb.Append(d.Minute.ToString("00")) : i += 2 : afterHour = False
                ElseIf rest.StartsWith("ss") Then
                    sb.Append(d.Second.ToString("00")) : i += 2 : afterHour = False
                Else
                    sb.Append(Format(i)) : i += 1
                End If
            End While
            Return sb.ToString()
        End Function

    End Module

    ''' <summary>A parameter bag whose names ignore case.</summary>
    Public Class SAFParams
        Implements ISAFParams

        Private ReadOnly mValues As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Public Function Exists(ByVal Name As String) As Boolean Implements ISAFParams.Exists
            Return mValues.ContainsKey(Name)
        End Function

        Public Property ParamsValue(ByVal Name As String) As Object Implements ISAFParams.ParamsValue
            Get
                Dim v As Object = Nothing
                mValues.TryGetValue(Name, v)
                Return v
            End Get
            Set(ByVal value As Object)
                mValues(Name) = value
            End Set
        End Property
    End Class

End Namespace
