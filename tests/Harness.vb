Imports System.Net
Imports System.Net.Sockets
Imports Mellaria.SAF.StandIn

''' <summary>
''' One test's world: a fresh stand-in host database from the seed, its own application data
''' folder, the stand-in server on a free local port, and the owner options pointing at it. Jobs
''' run through the example, as the host runs them.
''' </summary>
Public Class Harness
    Implements IDisposable

    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "eak-tests-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Callback As New ConsoleCallback()
    Public ReadOnly Server As StandInServer
    Public ReadOnly Db As String = Path.Combine(Folder, "host.db")
    Public ReadOnly ServerData As String = Path.Combine(Folder, "server")

    Public Sub New(Optional ByVal PassPhrase As String = "secret")
        Directory.CreateDirectory(Path.Combine(Folder, "appdata"))
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(Folder, "appdata"))
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Server = New StandInServer(port, ServerData, PassPhrase, "10000001", 2)
        Server.Start()
        Dim url As String = "http://127.0.0.1:" & port
        Environment.SetEnvironmentVariable("EARVELDAJA_URL", url & "/earveldaja")
        For Each op In {"EAK", "Envoice", "Fitek"}
            SetOption(op & "Url", url & "/" & op.ToLowerInvariant())
            SetOption(op & "Passphrase", "secret")
        Next
        SetOption("FitekUsername", "10000001")
        SetOption("EArveldajaContract", "10000001#2026-01-01#1")
    End Sub

    Public Function Sql(ByVal Text As String, ByVal ParamArray Values As Object()) As List(Of Dictionary(Of String, Object))
        Using host As New SAFHostConnect(Db)
            Return host.Query(Text, Values)
        End Using
    End Function

    Public Sub SetOption(ByVal Name As String, ByVal Value As String)
        Sql("update safoption set value=@p1 where name=@p0", Name, Value)
    End Sub

    ''' <summary>Runs the example with these arguments and gives back the callback's lines.</summary>
    Public Function Run(ByVal ParamArray Args As String()) As String
        Callback.Lines.Clear()
        Example.Program.Run({"db=" & Db, "lang=ENG"}.Concat(Args).ToArray(), Callback)
        Return String.Join(vbLf, Callback.Lines)
    End Function

    ''' <summary>The files in one of a plug-in's folders (Export, Sent, ExpErrors, Imported, ...).</summary>
    Public Function Files(ByVal OperatorName As String, ByVal Name As String) As String()
        Dim dir As String = Path.Combine(Folder, "appdata", "Mellaria", "SAF", OperatorName, Name)
        Return If(Directory.Exists(dir), Directory.GetFiles(dir), New String() {})
    End Function

    ''' <summary>Puts a file into a folder of the server's data.</summary>
    Public Sub Put(ByVal Service As String, ByVal Name As String, ByVal FileName As String, ByVal Content As String)
        Directory.CreateDirectory(Path.Combine(ServerData, Service, Name))
        File.WriteAllText(Path.Combine(ServerData, Service, Name, FileName), Content)
    End Sub

    ''' <summary>The server's files in one of its folders.</summary>
    Public Function Held(ByVal Service As String, ByVal Name As String) As String()
        Dim dir As String = Path.Combine(ServerData, Service, Name)
        Return If(Directory.Exists(dir), Directory.GetFiles(dir).Select(Function(f) Path.GetFileName(f)).ToArray(), New String() {})
    End Function

    ''' <summary>An E_Invoice of one purchase invoice from the seed's supplier.</summary>
    Public Shared Function Purchase(ByVal ID As String, ByVal Number As String, Optional ByVal Root As String = "E_Invoice", Optional ByVal Document As String = "Invoice") As String
        Return "<" & Root & "><Header><Date>2026-12-10</Date></Header><" & Document & " invoiceId=""" & ID & """ reportId=""" & ID & """><InvoiceParties><SellerParty><Name>Supplier AS</Name><RegNumber>10000005</RegNumber></SellerParty></InvoiceParties>" &
            "<InvoiceInformation><InvoiceNumber>" & Number & "</InvoiceNumber><InvoiceDate>2026-12-10</InvoiceDate></InvoiceInformation><TotalSum>10.50</TotalSum></" & Document & "></" & Root & ">"
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Dispose()
        Try
            Directory.Delete(Folder, True)
        Catch
        End Try
    End Sub
End Class
