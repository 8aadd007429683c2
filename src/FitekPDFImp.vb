' Downloads an invoice attachment from a remote service through clsProxy and writes it to a local
' file, acting as an import plugin for the host. The host sets Callback and Properties, then calls
' ImportData. ImportData reads credentials and the URL from owner options, builds the proxy,
' fetches the attachments as XML and passes them to SavePDF for Base64 decoding. Errors collect in
' mErrText, and every path out of ImportData passes through one label that reports the outcome to
' the callback. Option Compare Text makes every string comparison here case-insensitive, including
' the Select Case branches.
Option Compare Text
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFPluginNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.VB6Helper
Imports Mellaria.SAF.SAFFitekProxy


<System.Runtime.InteropServices.ProgId("SAFEAKImpExpNET.FitekPDFImp")> Public Class FitekPDFImp
    Implements ISAFImportExportNET

    Private mCallback As ISAFCallback
    Private mProperties As ISAFParams
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Pending error text. It starts as a generic PDF error, so an early jump to the cleanup label
    ''' reports that text, and it is cleared only on success.
    ''' </summary>
    Private mErrText As String
    Private mInvoiceID As String
    ''' <summary>
    ''' Prefix for option and property names, so "Fitek" gives FitekUsername, FitekPassphrase and
    ''' FitekUrl.
    ''' </summary>
    Dim tType As String
    ''' <summary>
    ''' The AttachmentType property also accepts the numbers as the strings "0" to "2". "3" matches
    ''' no case and falls back to PDF.
    ''' </summary>
    Private Enum eAttachmentTypes
        All = 0
        XML = 1
        PDF = 2
        AllOther = 3
    End Enum


    Private WriteOnly Property ISAFImportExportNET_Callback() As ISAFCallback Implements ISAFImportExportNET.Callback
        Set(ByVal value As ISAFCallback)
            mCallback = value
        End Set
    End Property


    Private ReadOnly Property ISAFImportExportNET_ImportFileMask() As String Implements ISAFImportExportNET.ImportFileMask
        Get
            ISAFImportExportNET_ImportFileMask = SStr(safStrings.strFileMask, "", "")
        End Get
    End Property

    Private Property ISAFImportExportNET_Properties() As ISAFParams Implements ISAFImportExportNET.Properties
        Get
            ISAFImportExportNET_Properties = mProperties
        End Get
        Set(ByVal value As ISAFParams)
            mProperties = value
        End Set
    End Property

    ''' <summary>
    ''' Turns on NoFileDialog. ImportData then takes the output path from the Filename property, not
    ''' from its FileName argument.
    ''' </summary>
    Private Sub Class_Initialize_Renamed()

        mProperties = CreateParams()
        mProperties.ParamsValue("NoFileDialog") = True
    End Sub

    Sub New(Optional pType As String = "")
        MyBase.New()
        Class_Initialize_Renamed()
        tType = "Fitek"
    End Sub
    Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
        tType = "Fitek"
    End Sub
    Private Sub Class_Terminate_Renamed()

        mProperties = Nothing
    End Sub

    ''' <summary>
    ''' Returns True on success and Nothing otherwise. The outcome is also reported through the
    ''' callback.
    ''' </summary>
    Private Function ISAFImportExportNET_ImportData(ByVal SAFConnect As ISAFConnect, ByVal FileName As String) As Object Implements ISAFImportExportNET.ImportData
        Dim Result As String = ""
        Dim sOutputFile As String = ""
        Dim mPass As String
        Dim mProxy As clsProxy
        Dim mUrl As String
        Dim mOwner As String = ""
        Dim tRS As ISAFObject
        On Error GoTo L11
            mErrText = SStr(safStrings.str_ErrPDFError)
            mSAFConnect = SAFConnect
            mOwner = mSAFConnect.GetOption(0, "Owner", tType & "Username", "")
            mPass = mSAFConnect.GetOption(0, "Owner", tType & "Passphrase", "")
            mUrl = mSAFConnect.GetOption(0, "Owner", tType & "Url", "")

        Dim mAttachmentType = ""
        ' With no AttachmentType property, or an unrecognised value, the type stays PDF.
        If mProperties.Exists("AttachmentType") Then mAttachmentType = mProperties.ParamsValue("AttachmentType")

            Dim mAttachmentTypeId As eAttachmentTypes = eAttachmentTypes.PDF
            Select Case mAttachmentType
                Case "0", "1", "2"
                    mAttachmentTypeId = mAttachmentType
                Case "All"
                    mAttachmentTypeId = eAttachmentTypes.All
                Case "AllOther"
                    mAttachmentTypeId = eAttachmentTypes.AllOther
                Case "XML"
                    mAttachmentTypeId = eAttachmentTypes.XML
                Case "PDF"
                    mAttachmentTypeId = eAttachmentTypes.PDF
            End Select
            ' A Passphrase property overrides the owner option. The user name and URL come only
            ' from options.
            If mProperties.Exists(tType & "Passphrase") Then mPass = mProperties.ParamsValue(tType & "Passphrase")
            If mPass = "" Then
                mErrText = SStr(safStrings.str_ErrPassPhraseNotDefined)
                GoTo L11
            End If
            If mUrl = "" Then
                mErrText = SStr(safStrings.str_ErrURLNotDefined)
                GoTo L11
            End If
            If mOwner.Length = 0 Then
                mErrText = SStr(safStrings.str_ErrUsernameNotDefined)
                GoTo L11
            End If


            ' Looks up the registration number of the owner company. When a row exists, it
            ' replaces the configured user name, and Init receives that value as both its first
            ' and last argument.
            tRS = mSAFConnect.Parent.InitObject("select regno from grcompany where id=(select dbo.getOption(0,'owner','grcompany',''))", "", "", "", SAFRecordSetType.srsStatic)
            If Not (tRS.EOF) Then
                mOwner = tRS.Field("regno")
            End If


            mProxy = New clsProxy

            mProxy.Init(mOwner, mPass, mUrl, mOwner)

            sOutputFile = mProperties.ParamsValue("Filename")
            mInvoiceID = mProperties.ParamsValue("InvoiceId")
            ' A missing file name or invoice ID leaves mErrText at the generic PDF error set at
            ' the start, so that text is reported.
            If sOutputFile = "" OrElse mInvoiceID = "" Then

                GoTo L11
            End If
            ' Cleared so that only an error raised by GetPdf is checked below.
            mProxy.LastError = ""

            Result = mProxy.GetPdf(mInvoiceID, mAttachmentTypeId)

            If mProxy.LastError <> "" Then
                mErrText = SStr(safStrings.str_ErrDataLoad) & vbCrLf & mProxy.LastError
                GoTo L11
            End If
            If Not SavePDF(sOutputFile, Result, mAttachmentTypeId) Then
                mErrText = SStr(safStrings.str_ErrCannotCreateFile) & sOutputFile
                GoTo L11
            End If
            ' SavePDF returns True as soon as Bin2File returns without throwing, so the file's
            ' presence is confirmed separately.
            If Not System.IO.File.Exists(sOutputFile) Then
                mErrText = SStr(safStrings.str_ErrCannotCreateFile) & sOutputFile
                GoTo L11
            End If
            ISAFImportExportNET_ImportData = True
            mErrText = ""
            Err.Clear()
        L11:
        ' Any runtime error that jumped here adds its description to the message.
        If Err.Description <> "" Then mErrText = mErrText & vbCrLf & Err.Description
        On Error Resume Next
        mProxy = Nothing
            ' An empty message means success and sends an empty notify text. A failure sends a
            ' single space, then shows a message box and writes a log entry. Without a callback,
            ' nothing is shown or logged.
            If mErrText = "" Then
                If mCallback IsNot Nothing Then mCallback.Notify(124, enuSAFNotifies.SAFNotified, "")
            Else
                If mCallback IsNot Nothing Then
                    mCallback.Notify(124, enuSAFNotifies.SAFNotified, " ")
                    mCallback.MsgBox(124, mErrText & vbCrLf & Err.Description, SAFMsgBoxStyle.vbExclamation)
                    WriteLog(mErrText & vbCrLf & Err.Description)
                End If
            End If
        Err.Clear()

    End Function
    ''' <summary>
    ''' Expects XML with an Attachments root, attachment children, a type attribute and Base64 text.
    ''' For the PDF type, writes the first attachment whose type is "pdf", matched
    ''' case-insensitively. For any other type, the service returned only attachments of the type
    ''' asked for, so the first one is written. Returns False if none matches or anything throws,
    ''' for example a missing type attribute when PDF is asked for.
    ''' </summary>
    Private Function SavePDF(ByVal Filename As String, ByVal FileContent As String, Optional ByVal pType As eAttachmentTypes = eAttachmentTypes.PDF) As Boolean

        Dim mBinContent() As Byte
        Dim xmlDoc As New System.Xml.XmlDocument()
        Dim mNode As System.Xml.XmlNode
        Dim nodes As System.Xml.XmlNodeList
        Try
            xmlDoc.LoadXml(FileContent)
            ' The path is relative to the document, so the root must be named Attachments. Any
            ' other root yields no nodes, and the function falls through to return False.
            nodes = xmlDoc.SelectNodes("Attachments/attachment")
            For Each mNode In nodes
                If pType <> eAttachmentTypes.PDF OrElse mNode.Attributes("type").InnerText = "pdf" Then
                    mBinContent = System.Convert.FromBase64String(mNode.InnerText)
                    Bin2File(Filename, mBinContent)
                    Return True
                End If
            Next

        Catch
            Return False
        End Try

    End Function
    Public Function ExportData(ByVal SAFObject As ISAFObject, ByVal Selection As Object, ByVal FileName As String) As Object Implements ISAFImportExportNET.ExportData

    End Function

    Public Property IsNETPlugin As Boolean Implements ISAFImportExportNET.IsNETPlugin


    Public Property Mode As String Implements ISAFImportExportNET.Mode
    Public Function SetOptions(ByVal SAFObject As ISAFObject, ByVal Selection As Object) As Boolean Implements ISAFImportExportNET.SetOptions

    End Function

End Class
