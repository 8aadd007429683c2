' Stand-in for the host program's connection (ISAFConnect and what hangs off it) over a SQLite
' database, and for its callback, which prints every Notify and MsgBox on one line. The host
' program itself is not rebuilt: this runs the SQL that the plug-ins send, turning the few T-SQL
' forms they use into SQLite's, and keeps options, audit rights and table infos in tables.
Imports System.IO
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.VB6Helper

Namespace Mellaria.SAF.SAFHost

    Public Class SAFHostConnect
        Implements ISAFConnect, ISAFParent, ISAFTableInfos, IDisposable

        Private ReadOnly mDb As SqliteConnection
        Private ReadOnly mUserID As Integer

        ''' <summary>Opens the database, creating it from the seed script when the file is missing.</summary>
        Public Sub New(ByVal DbPath As String, Optional ByVal UserID As Integer = 1)
            Dim isNew As Boolean = Not File.Exists(DbPath)
            mUserID = UserID
            mDb = New SqliteConnection("Data Source=" & DbPath)
            mDb.Open()
            If isNew Then
                Using seed As New StreamReader(GetType(SAFHostConnect).Assembly.GetManifestResourceStream("seed.sql"))
                    Execute(seed.ReadToEnd())
                End Using
            End If
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            mDb.Dispose()
        End Sub

        ''' <summary>Turns the T-SQL forms the plug-ins send into SQLite's.</summary>
        Public Shared Function Translate(ByVal SQL As String) As String
            Const O As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline
            SQL = Regex.Replace(SQL, "with\s*\(\s*nolock\s*\)", "", O)
            SQL = Regex.Replace(SQL, "getdate\(\)", "strftime('%Y-%m-%dT%H:%M:%S','now','localtime')", O)
            SQL = Regex.Replace(SQL, "\bisnull\(", "ifnull(", O)
            SQL = Regex.Replace(SQL, "dbo\.getOption\(\s*[^,]*,\s*'([^']*)'\s*,\s*'([^']*)'\s*,\s*([^)]*)\)", "ifnull((select value from safoption where section='$1' and name='$2'),$3)", O)
            Dim m As Match = Regex.Match(SQL, "^\s*update\s+(\w+)\s+set\s+(.*)\s+from\s+(\w+)\s+(\w+)\s+inner\s+join\s+(\w+)\s+\1\s+on\s+(\S+)\s+where\s+(.*)$", O)
            If m.Success Then
                SQL = "update " & m.Groups(5).Value & " as " & m.Groups(1).Value & " set " & m.Groups(2).Value & " from " & m.Groups(3).Value & " " & m.Groups(4).Value & " where " & m.Groups(6).Value & " and " & m.Groups(7).Value
            End If
            Return SQL
        End Function

        Private Function Command(ByVal SQL As String, ByVal Values As Object()) As SqliteCommand
            Dim cmd As New SqliteCommand(SQL, mDb)
            For i As Integer = 0 To Values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, If(Values(i), DBNull.Value))
            Next
            Return cmd
        End Function

        ''' <summary>Runs SQL whose values are given as @p0, @p1, ...</summary>
        Public Function Execute(ByVal SQL As String, ByVal ParamArray Values As Object()) As Integer
            Using cmd = Command(SQL, Values)
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        Public Function Scalar(ByVal SQL As String, ByVal ParamArray Values As Object()) As Object
            Using cmd = Command(SQL, Values)
                Dim v As Object = cmd.ExecuteScalar()
                Return If(TypeOf v Is DBNull, Nothing, v)
            End Using
        End Function

        ''' <summary>The rows of a query, their field names ignoring case and NULL read as Nothing.</summary>
        Public Function Query(ByVal SQL As String, ByVal ParamArray Values As Object()) As List(Of Dictionary(Of String, Object))
            Dim rows As New List(Of Dictionary(Of String, Object))
            Using cmd = Command(SQL, Values), reader = cmd.ExecuteReader()
                While reader.Read()
                    Dim row As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                    For i As Integer = 0 To reader.FieldCount - 1
                        row(reader.GetName(i)) = If(reader.IsDBNull(i), Nothing, reader.GetValue(i))
                    Next
                    rows.Add(row)
                End While
            End Using
            Return rows
        End Function

        Public ReadOnly Property UserID As Integer Implements ISAFConnect.UserID
            Get
                Return mUserID
            End Get
        End Property

        Public ReadOnly Property Parent As ISAFParent Implements ISAFConnect.Parent
            Get
                Return Me
            End Get
        End Property

        Public ReadOnly Property TableInfos As ISAFTableInfos Implements ISAFParent.TableInfos
            Get
                Return Me
            End Get
        End Property

        Public Function GetOption(ByVal Owner As Integer, ByVal Section As String, ByVal Name As String, ByVal DefValue As Object, Optional ByVal Refresh As Boolean = False) As Object Implements ISAFConnect.GetOption
            Return If(Scalar("select value from safoption where section=@p0 and name=@p1", Section, Name), DefValue)
        End Function

        Public Function GetUserOption(ByVal UserID As Integer, ByVal Section As String, ByVal Name As String, ByVal DefValue As Object, Optional ByVal Refresh As Boolean = False) As Object Implements ISAFConnect.GetUserOption
            Return If(Scalar("select value from safuseroption where iduser=@p0 and section=@p1 and name=@p2", UserID, Section, Name), DefValue)
        End Function

        Public Sub SetUserOption(ByVal UserID As Integer, ByVal Section As String, ByVal Name As String, ByVal Value As Object, Optional ByVal Refresh As Boolean = False) Implements ISAFConnect.SetUserOption
            Execute("insert or replace into safuseroption (iduser, section, name, value) values (@p0, @p1, @p2, @p3)", UserID, Section, Name, Value)
        End Sub

        Public Function ExecuteSQL(ByVal SQL As String, ByVal Mode As SQLExecuteEnum) As Object Implements ISAFConnect.ExecuteSQL
            Return Execute(Translate(SQL))
        End Function

        Public Function GetAudit(ByVal UserID As Integer, ByVal SecClass As String, ByVal SecObject As String, ByVal ID As Integer, ByVal Mask As SAFObjectAudits) As SAFObjectAudits Implements ISAFConnect.GetAudit
            Return CType(CInt(If(Scalar("select rights from safaudit where iduser=@p0 and class=@p1 and object=@p2", UserID, SecClass, SecObject), 0)), SAFObjectAudits) And Mask
        End Function

        ''' <summary>
        ''' SQL text is run as it is (translated). A SAF type gives its table's rows that the filter
        ''' selects: a where clause, an id or an id list; an empty filter gives all rows.
        ''' </summary>
        Public Function InitObject(ByVal SAFTypeOrSQL As String, ByVal Fields As String, ByVal Filter As String, ByVal Order As String, ByVal RSType As SAFRecordSetType) As ISAFObject Implements ISAFParent.InitObject
            If Regex.IsMatch(SAFTypeOrSQL, "^\s*select\b", RegexOptions.IgnoreCase) Then
                Return New SAFRecordset(Me, "", "", Query(Translate(SAFTypeOrSQL)))
            End If
            Filter = If(Filter, "")
            Dim where As String = If(Regex.IsMatch(Filter, "^[\d\s,]+$"), "id in (" & Filter & ")", Filter)
            Dim sql As String = "select * from " & SAFTypeOrSQL & If(where.Trim() = "", "", " where " & where)
            Return New SAFRecordset(Me, SAFTypeOrSQL, Filter, Query(Translate(sql)))
        End Function

        Public Function ParamsObject(ByVal Name As String) As ISAFParams Implements ISAFTableInfos.ParamsObject
            Dim info As ISAFParams = CreateParams()
            For Each row In Query("select * from saftableinfo where name=@p0", Name)
                For Each kv In row
                    info.ParamsValue(kv.Key) = kv.Value
                Next
            Next
            Return info
        End Function
    End Class

    ''' <summary>A read-only set of rows; Field gives Nothing past the last row.</summary>
    Public Class SAFRecordset
        Implements ISAFObject

        Private ReadOnly mConnect As ISAFConnect
        Private ReadOnly mType As String
        Private ReadOnly mFilter As String
        Private ReadOnly mRows As List(Of Dictionary(Of String, Object))
        Private mIndex As Integer

        Public Sub New(ByVal Connect As ISAFConnect, ByVal SAFType As String, ByVal Filter As String, ByVal Rows As List(Of Dictionary(Of String, Object)))
            mConnect = Connect : mType = SAFType : mFilter = Filter : mRows = Rows
        End Sub

        Default Public ReadOnly Property Field(ByVal Name As String) As Object Implements ISAFObject.Field
            Get
                If EOF Then Return Nothing
                Dim v As Object = Nothing
                mRows(mIndex).TryGetValue(Name, v)
                Return v
            End Get
        End Property

        Public ReadOnly Property EOF As Boolean Implements ISAFObject.EOF
            Get
                Return mIndex >= mRows.Count
            End Get
        End Property

        Public ReadOnly Property SAFConnect As ISAFConnect Implements ISAFObject.SAFConnect
            Get
                Return mConnect
            End Get
        End Property

        Public ReadOnly Property SAFType As String Implements ISAFObject.SAFType
            Get
                Return mType
            End Get
        End Property

        Public ReadOnly Property Filter As String Implements ISAFObject.Filter
            Get
                Return mFilter
            End Get
        End Property

        Public Sub FirstRec() Implements ISAFObject.FirstRec
            mIndex = 0
        End Sub

        Public Sub NextRec() Implements ISAFObject.NextRec
            mIndex += 1
        End Sub
    End Class

    ''' <summary>The host's callback: prints each Notify and MsgBox on one line and keeps the lines.</summary>
    Public Class ConsoleCallback
        Implements ISAFCallback

        Public ReadOnly Lines As New List(Of String)

        Private Sub Print(ByVal Line As String)
            Line = Line.Replace(vbCrLf, " | ").Replace(vbLf, " | ")
            Lines.Add(Line)
            Console.WriteLine(Line)
        End Sub

        Public Sub Notify(ByVal ID As Integer, ByVal Notify As enuSAFNotifies, Optional ByVal Text As String = "", Optional ByVal Data As Object = Nothing) Implements ISAFCallback.Notify
            Print("Notify " & ID & " " & Notify.ToString() & ": " & Text)
        End Sub

        Public Sub MsgBox(ByVal ID As Integer, ByVal Text As String, ByVal Style As SAFMsgBoxStyle, Optional ByVal Title As String = "", Optional ByVal HelpFile As String = "", Optional ByVal Context As Integer = 0) Implements ISAFCallback.MsgBox
            Print("MsgBox " & ID & " " & Style.ToString() & ": " & Text)
        End Sub
    End Class

End Namespace
