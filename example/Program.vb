' The host's part and no more: opens (or creates from the seed) the stand-in host database, lists
' the catalogue, or creates the named plug-in through DefaultPlugin and runs it.
'
'   Example.exe [db=host.db] [lang=EST|ENG|RUS] [Plugin [SAFType [id,id,...]]] [Property=value ...]
Imports Mellaria.SAF.SAFEAKImpExpNET
Imports Mellaria.SAF.ScriptProxy

Public Module Program

    Public Function Main(ByVal args As String()) As Integer
        Return Run(args, New ConsoleCallback())
    End Function

    Public Function Run(ByVal args As String(), ByVal callback As ISAFCallback) As Integer
        ' Any argument without "=" is a positional word (plug-in name, SAFType, id list, in that
        ' order); their relative order is kept.
        Dim words = args.Where(Function(a) Not a.Contains("=")).ToList()
        ' Each key is the text before the first "=" and the value is everything after it, so
        ' "a=b=c" gives key "a" and value "b=c". Keys ignore case, and ToDictionary throws
        ' ArgumentException on a repeated key such as "db=x DB=y".
        Dim props = args.Where(Function(a) a.Contains("=")).ToDictionary(Function(a) a.Substring(0, a.IndexOf("="c)), Function(a) a.Substring(a.IndexOf("="c) + 1), StringComparer.OrdinalIgnoreCase)
        Dim db As String = "host.db", language As SAFLanguageEnum = SAFLanguageEnum.elangDEFAULT
        ' db and lang are settings for the host, not for the plug-in, so they are removed here and
        ' are not copied into its properties later.
        If props.ContainsKey("db") Then db = props("db") : props.Remove("db")
        ' The value gets the "elang" prefix and is parsed ignoring case, so "lang=eng" looks for a
        ' member named elangENG. A value with no matching member makes Enum.Parse throw.
        If props.ContainsKey("lang") Then language = [Enum].Parse(GetType(SAFLanguageEnum), "elang" & props("lang"), True) : props.Remove("lang")

        Dim factory As ISAFPluginNET = New DefaultPlugin()
        ' The connection stays open for the whole listing or plug-in run and is disposed once the
        ' inner Run returns.
        Using connect As New SAFHostConnect(db)
            Return Run(factory, connect, words, props, language, callback)
        End Using
    End Function

    Private Function Run(ByVal factory As ISAFPluginNET, ByVal connect As SAFHostConnect, ByVal words As List(Of String), ByVal props As Dictionary(Of String, String), ByVal language As SAFLanguageEnum, ByVal callback As ISAFCallback) As Integer
        ' With no positional word, only the catalogue is printed and the exit code is 0. No
        ' plug-in is created.
        If words.Count = 0 Then
            For Each info In factory.PluginTypes()
                Console.WriteLine(info.ClassName & vbTab & info.PluginType.ToString() & vbTab & String.Join(",", info.SupportedSAFTypes))
            Next
            Return 0
        End If
        Dim name As String = words(0)
        ' The catalogue entry is matched on the last dotted segment of its class name, ignoring
        ' case: "einvoiceexp" matches "Some.Namespace.EInvoiceExp".
        Dim pluginInfo = factory.PluginTypes().FirstOrDefault(Function(t) t.ClassName.EndsWith("." & name, StringComparison.OrdinalIgnoreCase))
        ' The factory gets the name exactly as it was typed. When it returns Nothing, the exit
        ' code is 2.
        Dim plugin = factory.CreatePlugin(name, language)
        If plugin Is Nothing Then
            Console.Error.WriteLine("No plug-in named " & name)
            Return 2
        End If

        Dim safType As String = If(words.Count > 1, words(1), "")
        plugin.Callback = callback
        plugin.Properties.ParamsValue("SAFType") = safType
        plugin.Properties.ParamsValue("SBEProxy") = New SAFSBEproxy()
        plugin.Properties.ParamsValue("DefaultReportID") = 1
        ' The remaining command-line properties are assigned after the fixed ones. For a shared
        ' name, such as DefaultReportID, the command-line string is the last value set.
        For Each kv In props
            plugin.Properties.ParamsValue(kv.Key) = kv.Value
        Next
        If pluginInfo.PluginType = SAFPluginTypeEnum.eptoExportPlugin Then
            ' The id list is split on commas, so "3,7" becomes {"3","7"}. Without a third word the
            ' selection is Nothing.
            Dim selection As Object = If(words.Count > 2, words(2).Split(","c), Nothing)
            ' The export gets a read-only object for safType with empty fields, filter and order,
            ' and an empty file name.
            plugin.ExportData(connect.Parent.InitObject(safType, "", "", "", SAFRecordSetType.SAF_ro), selection, "")
        Else
            plugin.ImportData(connect, "")
        End If
        Return 0
    End Function

End Module
