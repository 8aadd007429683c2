' Holds shared state and helpers: folder paths under RootPath, a daily log writer, XML load and
' save helpers, and a lookup of a user's audit rights on an object. The path fields are computed
' from RootPath once, when the module loads, so InitPaths must run after RootPath changes.
' WriteLog does nothing until mLogFileName is set.
Option Compare Text
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFEInvoiceImpExpNET
Imports Mellaria.SAF.VB6Helper
Imports System.Xml
Imports System.IO

Module Globals
    Public mLogFileName As String

    Public RootPath As String = "Mellaria\SAF\EAK"
    Public ExportPath As String = RootPath & "\Export"
    Public ImportPath As String = RootPath & "\Import"
    Public ExpErrorsPath As String = RootPath & "\ExpErrors"
    Public ImpErrorsPath As String = RootPath & "\ImpErrors"
    Public SentPath As String = RootPath & "\Sent"
    Public ImportedPath As String = RootPath & "\Imported"


    Public Sub InitPaths()
        ExportPath = RootPath & "\Export"
        ImportPath = RootPath & "\Import"
        ExpErrorsPath = RootPath & "\ExpErrors"
        ImpErrorsPath = RootPath & "\ImpErrors"
        SentPath = RootPath & "\Sent"
        ImportedPath = RootPath & "\Imported"

    End Sub
    ''' <summary>
    ''' Appends one entry to the log file named by mLogFileName, with each "*" replaced by today's
    ''' date as yyyymmdd, so each day gets its own file. All errors, such as an unwritable path, are
    ''' ignored.
    ''' </summary>
    Sub WriteLog(LogText As String, Optional ByRef DebugOnly As Boolean = False)

        On Error Resume Next
        If mLogFileName = "" Then Exit Sub
        Dim tLogFileName As String
        tLogFileName = Replace(mLogFileName, "*", Vb6Format(Today, "yyyymmdd"), 1, -1, CompareMethod.Text)
        Err.Clear()
        Dim mFile As StreamWriter = New StreamWriter(tLogFileName, True)
        ' Only trailing line breaks are stripped, so the entry does not end in blank lines. Line
        ' breaks inside the text remain.
        Do While Right(LogText, 2) = vbCrLf
            LogText = Left(LogText, Len(LogText) - 2)
        Loop
        ' Each entry starts with at most nine characters of the assembly name, followed by a
        ' bracketed timestamp.
        mFile.WriteLine(Left(My.Application.Info.AssemblyName, 9) & "[" & Vb6Format(Now, "dd.mm HH:MM:SS") & "]" & LogText)
        mFile.Close()
    End Sub
    Public Function GetAppDataFolder() As String
        On Error Resume Next
        GetAppDataFolder = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
    End Function
    ''' <summary>
    ''' Returns "" when the file cannot be loaded or parsed. For Envoice, only the content inside
    ''' the root element is returned. Otherwise the whole root element is returned, without any
    ''' declaration before it.
    ''' </summary>
    Function LoadXML(ByRef mFileName As String, Optional pOperator As String = "") As String
        LoadXML = ""
        Dim xmlDoc As New XmlDocument()
        Try
            xmlDoc.Load(mFileName)
            If pOperator = "Envoice" Then

                LoadXML = xmlDoc.DocumentElement.InnerXml
            Else

                LoadXML = xmlDoc.DocumentElement.OuterXml
            End If

        Catch
            WriteLog("XML file load failed. File:" & mFileName)
        End Try
    End Function
    ''' <summary>
    ''' XMLSource is ByRef, so the caller's string also loses the namespace declaration removed
    ''' below.
    ''' </summary>
    Function SaveXML(ByRef mFileName As String, ByRef XMLSource As String) As Boolean
        Dim xmlDoc As New XmlDocument()
        Dim pi As XmlNode
        xmlDoc.PreserveWhitespace = True

        SaveXML = False

        XMLSource = Replace(XMLSource, " xmlns=""http://e-arvetekeskus.eu/erp""", "", 1, -1, CompareMethod.Text)
        Try
            xmlDoc.LoadXml(XMLSource)
            ' The declaration is appended and then moved ahead of the root, because inserting a
            ' node already in the document relocates it. It therefore becomes the first line of
            ' the saved file.
            pi = xmlDoc.CreateProcessingInstruction("xml", "version='1.0' encoding='UTF-8'")
            xmlDoc.AppendChild(pi)
            xmlDoc.InsertBefore(pi, xmlDoc.FirstChild)
            pi = Nothing
            xmlDoc.Save(mFileName)
            SaveXML = True
            Return True

        Catch
            WriteLog("XML source load failed.")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns the current user's audit rights for the named object. Returns 0 when the name is
    ''' empty, the connection is missing, no class fits or any error occurs.
    ''' </summary>
    Function GetOAByName(tConnect As ISAFConnect, OBName As String, Optional ID As Integer = 0, Optional ByVal OAMask As SAFObjectAudits = SAFObjectAudits.saoMaskAudits) As SAFObjectAudits
        Dim tClass As String = "", tObject As String = ""
        On Error GoTo L1
        If OBName = "" Then Exit Function
        If tConnect Is Nothing Then Exit Function
        Dim mOBInfo As ISAFParams = tConnect.Parent.TableInfos.ParamsObject(OBName)
        ' An explicit SecCategory takes precedence. Otherwise the class comes from the first set
        ' flag, checked in the order document, register, report, administrable table.
        If mOBInfo.Exists("SecCategory") Then
            If Not IsNothing(mOBInfo.ParamsValue("SecCategory")) Then
                tClass = mOBInfo.ParamsValue("SecCategory")
                If mOBInfo.Exists("SecObject") Then
                    If Not IsNothing(mOBInfo.ParamsValue("SecObject")) Then tObject = mOBInfo.ParamsValue("SecObject")
                End If
                GoTo L0
            End If
        End If
        If mOBInfo.ParamsValue("isDocument") Then
            tClass = "DOCUMENT"
        ElseIf mOBInfo.ParamsValue("isRegister") Then
            tClass = "REGISTER"
        ElseIf mOBInfo.ParamsValue("isReport") Then
            tClass = "REPORT"
        ElseIf mOBInfo.ParamsValue("CanAdminister") Then
            tClass = "XTABLES"
        Else
            GetOAByName = 0
            Exit Function
        End If
L0:
        GetOAByName = tConnect.GetAudit(tConnect.UserID, tClass, OBName, ID, OAMask)
        Exit Function
L1:

    End Function

End Module
