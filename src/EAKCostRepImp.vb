' Fetches cost reports from a remote service in batches and imports each batch through the
' CostReportImp plugin. ImportData reads the passphrase and URL, builds the working folder tree,
' then loops: it requests reports newer than a stored time stamp, saves the reply as an XML file,
' hands that file to the plugin, advances the stamp and moves the file to the imported or the
' import-errors folder. Failures collect in mErrText and jump to one exit block, which reports
' them through the callback and the log. The constructor fills mProperties, and ImportData relies
' on that before any caller sets its own properties.
Option Compare Text
Option Explicit On

Imports Mellaria.SAF.SAFPluginNET
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions.SAFServFunctions
Imports Mellaria.SAF.VB6Helper.VB6Helper
Imports Mellaria.SAF.SAFEAKImpExpNET.UIStrings
Imports Mellaria.SAF.SAFEAKImpExpNET.UIStrings.safStrings
Imports Mellaria.SAF.SAFEAKImpExpNET.Globals
Imports System.Xml

<ProgId("EAKInvImp_NET.EAKCostRepImp")> Public Class EAKCostRepImp
    Implements ISAFImportExportNET

    Private mCallback As SAFTypeLibNET.ISAFCallback
    Private mProperties As ISAFParams
    Private mSAFConnect As ISAFConnect

    Private domOB As Xml.XmlDocument
    Private domE_Invoice As Xml.XmlNode
    Private domInvoice As Xml.XmlNode

    Private mDocTypeID As Integer
    Private mDocSeriesID As Integer
    Private mOwnerID As Integer
    Private mArticleID As Integer
    Private mCompanyID As Integer
    ''' <summary>
    ''' Holds the message for the current ImportData run. An empty value at the exit block means
    ''' success.
    ''' </summary>
    Private mErrText As String

    Private WriteOnly Property ISAFImportExportNET_Callback As ISAFCallback Implements ISAFImportExportNET.Callback
        Set(value As ISAFCallback)
            mCallback = value
        End Set
    End Property

    '#######################################################################################
    Private ReadOnly Property ISAFImportExportNET_ImportFileMask As String Implements ISAFImportExportNET.ImportFileMask
        Get
            ' The mask comes from the localized string table.
            ISAFImportExportNET_ImportFileMask = SStr(strFileMask, "", "")

        End Get
    End Property
    '#######################################################################################
    Private Property ISAFImportExportNET_Properties() As ISAFParams Implements ISAFImportExportNET.Properties
        Get
            ISAFImportExportNET_Properties = mProperties
        End Get
        Set(value As ISAFParams)
            mProperties = value
        End Set
    End Property

    '#######################################################################################
    Private Sub Class_Initialize_Renamed()
        ' Created here so that ImportData can always call Exists on it. A caller that replaces
        ' Properties with Nothing would make ImportData fail at its first property check.
        mProperties = CreateParams()
        ParamsValue(mProperties, "NeedLicense") = CType(55, SAFServerAttributeEnum)
        ' ImportData never reads its FileName argument, because the data comes from the service.
        ParamsValue(mProperties, "NoFileDialog") = True
    End Sub
    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub
    '#######################################################################################
    Private Sub Class_Terminate_Renamed()
        mProperties = Nothing
    End Sub
    '#######################################################################################
    Private Function ISAFImportExportNET_ImportData(ByVal SAFConnect As SAFTypeLibNET.ISAFConnect, ByVal FileName As String) As Object Implements ISAFImportExportNET.ImportData
        Dim AbsolutePath As String
        Dim LastDocument As Boolean
        Dim InvoiceXML As String = ""
        Dim ImpFileName As String
        Dim ImpFullName As String
        Dim Identifier As String = ""
        Dim LastTSOptionName As String
        Dim SinceTS As String = ""
        Dim strNewTS As String
        Dim EInvoicePlugin As ISAFImportExportNET
        Dim Plugin As ISAFPluginNET

        On Error GoTo ErrEndOfFunction

        ' Preset to a generic data error, so any unexpected jump to the exit block still carries a
        ' message. Only the normal end of the loop clears it.
        mErrText = SStr(str_ErrDataError)
        mSAFConnect = SAFConnect
        ' Both values come from owner-level options. A passphrase in the plugin properties
        ' overrides this one, but the URL has no such override.
        Dim Passphrase As String = Convert.ToString(mSAFConnect.GetOption(0, "Owner", "EAKPassphrase", "", False))
        Dim URL As String = Convert.ToString(mSAFConnect.GetOption(0, "Owner", "EAKUrl", "", False))
        LastTSOptionName = "EAKLastImportDateC"
        If mProperties.Exists("EAKPassphrase") Then
            Passphrase = Convert.ToString(ParamsValue(mProperties, "EAKPassphrase"))
        End If
        If mProperties.Exists("EAKIdentifier") Then
            Identifier = Convert.ToString(ParamsValue(mProperties, "EAKIdentifier"))
        End If
        If mProperties.Exists("EAKLastImportDateOptionName") Then
            LastTSOptionName = Convert.ToString(ParamsValue(mProperties, "EAKLastImportDateOptionName"))
        End If

        ' A missing passphrase or URL stops the run before any folder is created or any request is
        ' sent.
        If Passphrase = "" Then
            mErrText = SStr(str_ErrPassPhraseNotDefined)
            GoTo ErrEndOfFunction
        End If

        If URL = "" Then
            mErrText = SStr(str_ErrURLNotDefined)
            GoTo ErrEndOfFunction
        End If
        AbsolutePath = GetAppDataFolder()
        If Not System.IO.Directory.Exists(AbsolutePath) Then
            mErrText = SStr(str_AppDataNotExist)
            GoTo ErrEndOfFunction
        End If
        ' The folder paths below are built by plain concatenation, so a trailing backslash is
        ' needed.
        If Right(AbsolutePath, 1) <> "\" Then AbsolutePath += "\"
        ' Each level is created separately, parent first, before the sub-folders named in the
        ' shared path constants.
        If Not System.IO.Directory.Exists(AbsolutePath & "Mellaria") Then System.IO.Directory.CreateDirectory(AbsolutePath & "Mellaria")
        If Not System.IO.Directory.Exists(AbsolutePath & "Mellaria\SAF") Then System.IO.Directory.CreateDirectory(AbsolutePath & "Mellaria\SAF")
        If Not System.IO.Directory.Exists(AbsolutePath & "Mellaria\SAF\EAK") Then System.IO.Directory.CreateDirectory(AbsolutePath & "Mellaria\SAF\EAK")
        If Not System.IO.Directory.Exists(AbsolutePath & ExpErrorsPath) Then System.IO.Directory.CreateDirectory(AbsolutePath & ExpErrorsPath)
        If Not System.IO.Directory.Exists(AbsolutePath & ImpErrorsPath) Then System.IO.Directory.CreateDirectory(AbsolutePath & ImpErrorsPath)
        If Not System.IO.Directory.Exists(AbsolutePath & ExportPath) Then System.IO.Directory.CreateDirectory(AbsolutePath & ExportPath)
        If Not System.IO.Directory.Exists(AbsolutePath & ImportPath) Then System.IO.Directory.CreateDirectory(AbsolutePath & ImportPath)
        If Not System.IO.Directory.Exists(AbsolutePath & ImportedPath) Then System.IO.Directory.CreateDirectory(AbsolutePath & ImportedPath)
        If Not System.IO.Directory.Exists(AbsolutePath & SentPath) Then System.IO.Directory.CreateDirectory(AbsolutePath & SentPath)

        ' Each Identifier gets its own log file name, so runs with different identifiers log
        ' separately.
        mLogFileName = AbsolutePath & "Mellaria\SAF\EAK\EAKReceive" & Identifier & ".log"

        Dim oEakCosts As New clsSOAP_EAK

        oEakCosts.AuthPhrase = Passphrase
        oEakCosts.URL = URL
        LastDocument = True
        ' A user-level option that is missing yields the fixed default stamp, so the first run
        ' fetches everything after it.
        SinceTS = Convert.ToString(mSAFConnect.GetUserOption(0, "E-Invoice", LastTSOptionName, "01-01-2016 00:00:00", False))
        Do
            ' The file name comes from the current time to the second, in the order day, month,
            ' year, hour, minute, second, plus a random 0-99 suffix, so that batches fetched within
            ' the same second usually get distinct names.
            Randomize()
            ImpFileName = Vb6Format(Now(), "DDMMYYYYHHNNSS") & "_" & Int(Rnd() * 100) & ".xml"
            ImpFullName = AbsolutePath & ImportPath & "\" & ImpFileName
            oEakCosts.Since = SinceTS
            ' On failure, the service's Result text is added to the message. The exit block checks
            ' that text for the no-invoices case.
            If Not oEakCosts.ReceiveCostReports(InvoiceXML) Then
                mErrText = SStr(str_ErrDataLoad) & vbNewLine & oEakCosts.Result
                GoTo ErrEndOfFunction
            Else
                strNewTS = oEakCosts.LastTS
                LastDocument = oEakCosts.LastDocument
                oEakCosts.Since = SinceTS
            End If

            ' The existence check after a successful save catches a write that reported success
            ' but left no file.
            If Not SaveXML(ImpFullName, InvoiceXML) Then
                mErrText = SStr(str_ErrCannotCreateFile) & ImpFullName
                GoTo ErrEndOfFunction
            End If

            If Not System.IO.File.Exists(ImpFullName) Then
                mErrText = SStr(str_ErrCannotCreateFile) & ImpFullName
                GoTo ErrEndOfFunction
            End If

            ' A fresh plugin is created for each batch. It gets the caller's SAFType, the EAK flag
            ' and this callback before ImportData runs on the saved file.
            Plugin = New Mellaria.SAF.SAFEInvoiceImpExpNET.DefaultPlugin()
            EInvoicePlugin = Plugin.CreatePlugin("CostReportImp", gSAFLanguage)
            ParamsValue(EInvoicePlugin.Properties, "SAFType") = ParamsValue(mProperties, "SAFType")
            ParamsValue(EInvoicePlugin.Properties, "EAK") = True
            EInvoicePlugin.Callback = mCallback
            Call EInvoicePlugin.ImportData(mSAFConnect, ImpFullName)
            ' The option is only written when the stamp contains dashes, and only once the batch is
            ' imported, so a batch that could not be saved or imported is fetched again on the
            ' next run. Otherwise the stored value stays, and the next run starts from it again.
            If strNewTS Like "*-*-*" Then
                ' The stamp is rebuilt by position from the form YYYY-MM-DD?hh:mm:ss into
                ' DD-MM-YYYY hh:mm:ss. Character 11 is dropped, and that matches the format of the
                ' stored option and of the default.
                strNewTS = Mid(strNewTS, 9, 2) & "-" & Mid(strNewTS, 6, 2) & "-" & Left(strNewTS, 4) & " " & Mid(strNewTS, 12, 8)
                mSAFConnect.SetUserOption(0, "E-Invoice", LastTSOptionName, strNewTS, False)
                SinceTS = strNewTS
            End If

            ' The plugin reports problems through its EAKError property rather than by raising an
            ' error. So a failed batch is logged and moved to the errors folder, and the loop goes
            ' on.
            If Convert.ToString(ParamsValue(EInvoicePlugin.Properties, "EAKError")) <> "" Then
                Call WriteLog(Convert.ToString(ParamsValue(EInvoicePlugin.Properties, "EAKError")), False)
                Call System.IO.File.Move(ImpFullName, AbsolutePath & ImpErrorsPath & "\" & ImpFileName)
            Else
                Call System.IO.File.Move(ImpFullName, AbsolutePath & ImportedPath & "\" & ImpFileName)
            End If

            EInvoicePlugin = Nothing
            Plugin = Nothing
            ' The loop continues only while the service says more documents remain. LastDocument
            ' is reset so that the next reply decides again.
            If Not LastDocument Then
                LastDocument = True
            Else
                Exit Do
            End If

        Loop

        ' Reached only when the loop ends normally. Clearing both values marks the run as a
        ' success for the exit block.
        mErrText = ""
        Err.Clear()

ErrEndOfFunction:
        ' A runtime error that jumped here adds its own text after the preset or specific message.
        If Err.Description <> "" Then
            mErrText = mErrText & vbNewLine & Err.Description
        End If

        ' The cleanup and reporting below must not raise again, because that would hide the
        ' original error.
        On Error Resume Next
        oEakCosts = Nothing

        If mErrText <> "" Then
            EInvoicePlugin = Nothing
            Plugin = Nothing
        End If

        ' An empty status text marks success, and a single space is written on failure. The
        ' function never assigns its return value, so it returns Nothing, and callers learn the
        ' outcome only through the callback and the log.
        If mErrText = "" Then
            If mCallback IsNot Nothing Then
                Call mCallback.Notify(124, enuSAFNotifies.SAF_StatusText, "", Nothing)
            End If
        Else
            If mCallback IsNot Nothing Then
                Call mCallback.Notify(124, enuSAFNotifies.SAF_StatusText, " ", Nothing)

                ' When the service's reply contains this phrase, the user sees a friendlier
                ' message that includes the stamp used for the request.
                If InStr(1, mErrText, "No invoices to return") > 0 Then
                    mCallback.MsgBox(124, SStr(str_NoInvoicesToReturn, SinceTS) & vbNewLine & Err.Description, SAFMsgBoxStyle.SAF_MsgExclamation, "", "", 0)
                Else
                    mCallback.MsgBox(124, mErrText & vbNewLine & Err.Description, SAFMsgBoxStyle.SAF_MsgExclamation, "", "", 0)
                End If

                ' Only failures are logged here, and only when a callback exists. Per-batch plugin
                ' errors were logged inside the loop.
                Call WriteLog(mErrText & vbNewLine & Err.Description, False)
            End If
        End If

        Err.Clear()
    End Function
    '#######################################################################################
    Public Function ExportData(ByVal SAFObject As SAFTypeLibNET.ISAFObject, Selection As Object, ByVal FileName As String) As Object Implements ISAFImportExportNET.ExportData
        '> Not Implemented
        Return Nothing
    End Function


    Public Property IsNETPlugin As Boolean Implements ISAFImportExportNET.IsNETPlugin
    Public Property Mode As String Implements ISAFImportExportNET.Mode

    Public Function SetOptions(SAFObject As ISAFObject, Selection As Object) As Boolean Implements ISAFImportExportNET.SetOptions
    End Function
End Class
