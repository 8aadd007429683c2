Option Compare Text
Option Explicit On
Imports System.Xml
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFEInvoiceImpExpNET
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.VB6Helper
Imports Mellaria.SAF.SAFPluginNET
<System.Runtime.InteropServices.ProgId("EAKInvImp_NET.EAKPDFImp")>
Public Class EAKPDFImp
    Implements Mellaria.SAF.SAFPluginNET.ISAFImportExportNET

    ''' <summary>
    ''' Assigned only through the Callback property and may stay Nothing; ImportData then skips both
    ''' the confirmation and the error message box and log.
    ''' </summary>
    Private mCallback As SAFTypeLibNET.ISAFCallback
    Private mProperties As ISAFParams
    Private mSAFConnect As ISAFConnect

    ''' <summary>
    ''' ImportData keeps its current error text here; at the CHYBA label an empty value means
    ''' success and any other value means failure.
    ''' </summary>
    Private mErrText As String

    Private mInvoiceID As String
    Private bEnvoice As Boolean
    ''' <summary>
    ''' Prefix for the owner option and property names: "EAK" reads EAKPassphrase and EAKUrl, while
    ''' "Envoice" reads EnvoicePassphrase and EnvoiceUrl.
    ''' </summary>
    Private tType As String

    Private WriteOnly Property IISAFImportExportNET_Callback As SAFTypeLibNET.ISAFCallback Implements Mellaria.SAF.SAFPluginNET.ISAFImportExportNET.Callback
        Set(ByVal value As SAFTypeLibNET.ISAFCallback)
            mCallback = value
        End Set
    End Property

    Private ReadOnly Property IISAFImportExportNET_ImportFileMask As String Implements Mellaria.SAF.SAFPluginNET.ISAFImportExportNET.ImportFileMask
        Get
            IISAFImportExportNET_ImportFileMask = SStr(UIStrings.safStrings.strFileMask, "", "")
        End Get
    End Property

    Private Property IISAFImportExportNET_Properties As SAFParamsTypeLib.ISAFParams Implements Mellaria.SAF.SAFPluginNET.ISAFImportExportNET.Properties
        Get
            IISAFImportExportNET_Properties = mProperties
        End Get
        Set(ByVal value As SAFParamsTypeLib.ISAFParams)
            mProperties = value
        End Set
    End Property


    Private Sub Class_Initialize_Renamed()
        mProperties = Mellaria.SAF.VB6Helper.VB6Helper.CreateParams()
        ' ImportData takes the target path from the "Filename" property rather than from its
        ' FileName argument.
        mProperties.set_ParamsValue("NoFileDialog", True)

    End Sub

    Public Sub New(Optional pType As String = "")
        Class_Initialize_Renamed()
        ' Under Option Compare Text this match ignores case. Any other value, including the empty
        ' default, selects EAK mode.
        If pType = "Envoice" Then
            bEnvoice = True
            tType = pType
        Else
            bEnvoice = False
            tType = "EAK"
        End If
    End Sub

    Public Sub New()
        Class_Initialize_Renamed()
        bEnvoice = False
        tType = "EAK"

    End Sub

    Private Sub Class_Terminate_Renamed()
        mProperties = Nothing
    End Sub

    ''' <summary>
    ''' Returns True only when the PDF file was written and exists. On any failure vReturn stays
    ''' Nothing, and the error is shown and logged.
    ''' </summary>
    Private Function IISAFImportExportNET_ImportData(SAFConnect As Mellaria.SAF.SAFTypeLibNET.ISAFConnect, FileName As String) As Object Implements Mellaria.SAF.SAFPluginNET.ISAFImportExportNET.ImportData
        Dim vFilename As String
        Dim vPDFContent As String
        Dim mSOAP As SOAPInterface
        Dim vReturn As Object

        Dim tPassPhrase As String
        Dim tURL As String

        vPDFContent = ""
        On Error GoTo CHYBA

        ' This default message is set before any check, so a failure with no specific text of its
        ' own, such as a missing Filename or InvoiceId, still reports a generic PDF error.
        mErrText = SStr(UIStrings.safStrings.str_ErrPDFError)

        mSAFConnect = SAFConnect


        ' The empty default means a missing owner option yields "", which the checks below turn
        ' into a specific error.
        tPassPhrase = Convert.ToString(mSAFConnect.GetOption(0, "Owner", tType & "Passphrase", ""))
        tURL = Convert.ToString(mSAFConnect.GetOption(0, "Owner", tType & "Url", ""))

        ' Only the passphrase can be overridden by property; the URL always comes from the owner
        ' option.
        If mProperties.Exists(tType & "Passphrase") Then
            tPassPhrase = Convert.ToString(mProperties.get_ParamsValue(tType & "Passphrase"))
        End If

        If tPassPhrase = "" Then
            mErrText = SStr(UIStrings.safStrings.str_ErrPassPhraseNotDefined)
            GoTo CHYBA
        End If

        If tURL = "" Then
            mErrText = SStr(UIStrings.safStrings.str_ErrURLNotDefined)
            GoTo CHYBA
        End If
        ' The mode set in the constructor picks which SOAP client fetches the PDF. Both clients
        ' get the same passphrase and URL.
        If bEnvoice Then
            mSOAP = New clsSOAP_Envoice

        Else
            mSOAP = New clsSOAP_EAK
        End If


        mSOAP.AuthPhrase = tPassPhrase
        mSOAP.URL = tURL

        vFilename = mProperties.get_ParamsValue("Filename")
        mInvoiceID = mProperties.get_ParamsValue("InvoiceId")

        ' A missing Filename or InvoiceId is reported with the default PDF error set above.
        If vFilename = "" OrElse mInvoiceID = "" Then
            GoTo CHYBA
        End If

        ' GetPDF fills vPDFContent through its first argument. On failure the client's Result text
        ' is appended to the load error.
        If mSOAP.GetPDF(vPDFContent, mInvoiceID) = False Then
            mErrText = SStr(UIStrings.safStrings.str_ErrDataLoad) & vbNewLine & mSOAP.Result
            GoTo CHYBA
        End If

        If SavePDF(vFilename, vPDFContent) = False Then
            mErrText = SStr(UIStrings.safStrings.str_ErrCannotCreateFile) & vFilename
            GoTo CHYBA
        End If

        ' Even when SavePDF reports success, the file is checked again before success is reported.
        If System.IO.File.Exists(vFilename) = False Then
            mErrText = SStr(UIStrings.safStrings.str_ErrCannotCreateFile) & vFilename

            GoTo CHYBA
        End If


        vReturn = True


        ' mErrText and Err are both cleared before falling into CHYBA, so the shared handler takes
        ' the success branch.
        mErrText = ""
        Err.Clear()

' This runs on success too; an empty mErrText selects the confirmation.
CHYBA:


        ' This text is only present when a runtime error jumped here through On Error GoTo. An
        ' explicit GoTo CHYBA leaves Err empty, so nothing is appended.
        If Err.Description <> "" Then
            mErrText = mErrText & vbNewLine & Err.Description
        End If
        ' From here on, a failing callback, message box or log write cannot raise out of the
        ' function or loop back to CHYBA.
        On Error Resume Next

        mSOAP = Nothing

        If mErrText = "" Then
            If Not mCallback Is Nothing Then
                mCallback.Notify(124, SAFTypeLibNET.enuSAFNotifies.SNOTIFY_CONFIRM)
            End If
        Else
            If Not mCallback Is Nothing Then
                ' On failure the host gets a confirm notification with a single-space argument,
                ' then an error message box. The same text is written through WriteLog.
                mCallback.Notify(124, SAFTypeLibNET.enuSAFNotifies.SNOTIFY_CONFIRM, " ")
                mCallback.MsgBox(124, mErrText & vbNewLine & Err.Description, SAFTypeLibNET.SAFMsgBoxStyle.SMSGBOX_ICONERROR)
                WriteLog(mErrText & vbNewLine & Err.Description, False)

            End If
        End If
        ' Clearing Err stops a leftover error from the cleanup code reaching the caller.
        Err.Clear()

        Return vReturn

    End Function

    ''' <summary>
    ''' Expects XML whose first InvoiceAttachment element, at any depth, holds the PDF as base64. A
    ''' missing element, bad XML or bad base64 all yield False instead of raising.
    ''' </summary>
    Private Function SavePDF(Filename As String, FileContent As String) As Boolean
        Dim bytes As Byte()


        Dim rootNode As XmlNode
        Dim mXMLDOC As New XmlDocument

        Try
            mXMLDOC.LoadXml(FileContent)
            rootNode = mXMLDOC.SelectSingleNode("//InvoiceAttachment")
            ' If no InvoiceAttachment exists, rootNode is Nothing and reading InnerText throws.
            ' The Catch below turns that into False.
            bytes = Convert.FromBase64String(rootNode.InnerText)
            ' The decoded bytes are written unchanged with RD_MODE_CREATE.
            Bin2File(Filename, bytes, ReadMode.RD_MODE_CREATE)
            SavePDF = True

        Catch
            SavePDF = False
        End Try
    End Function

    ''' <summary>
    ''' Export does nothing here; it always returns Nothing whatever it is given.
    ''' </summary>
    Function ExportData(SAFObject As SAFTypeLibNET.ISAFObject, Selection As Object, FileName As String) As Object Implements Mellaria.SAF.SAFPluginNET.ISAFImportExportNET.ExportData
        Return Nothing

    End Function

    Public Property IsNETPlugin As Boolean Implements SAFPluginNET.ISAFImportExportNET.IsNETPlugin
    Public Property Mode As String Implements SAFPluginNET.ISAFImportExportNET.Mode

    ''' <summary>
    ''' The body is empty, so this always returns the default False.
    ''' </summary>
    Public Function SetOptions(SAFObject As SAFTypeLibNET.ISAFObject, Selection As Object) As Boolean Implements SAFPluginNET.ISAFImportExportNET.SetOptions

    End Function


End Class
