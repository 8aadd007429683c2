' Keeps a table of user-facing messages in English and Estonian and formats them for the current
' language. LoadSAFStrings sizes the table by message ID and language and fills each row through
' Map_Str. SStr then reads the row for gSAFLanguage, falls back to English, and splices any
' arguments into the %s placeholders. LoadSAFStrings has to run before SStr, since until then
' strArray is Nothing. Option Compare Text makes string comparisons in this module
' case-insensitive.
Option Compare Text
Option Explicit On
Imports Mellaria.SAF.SAFTypeLibNET

Module UIStrings
    ''' <summary>
    ''' str_First and str_Last are bounds only: SStr rejects both, and str_Last also sizes the
    ''' table's first dimension, so new IDs belong before it.
    ''' </summary>
    Public Enum safStrings
        str_First = 0
        str_ImportOK = 1
        str_ExportOK = 2
        strFileMask = 3
        str_ImportBank = 4
        str_Date = 5
        str_ImportStructure = 6
        str_Import = 7
        str_ErrDataError = 8
        str_ExpDataError = 9
        str_ErrPDFError = 10
        str_ErrExportCodesNotFound = 11
        str_ErrLoadingXML = 12
        str_ErrXML = 13
        str_AppDataNotExist = 14
        str_ErrSOAPSendFailed = 15
        str_ErrSOAPRSendFailed = 16
        str_SOAPSendSuccess = 17
        str_SOAPRSendSuccess = 18
        str_ErrPassPhraseNotDefined = 19
        str_ErrURLNotDefined = 20
        str_ErrUsernameNotDefined = 21
        str_ErrCannotCreateFile = 22
        str_ErrDataLoad = 23
        str_NoInvoicesToReturn = 24
        str_NoInvoicesToReturnFitek = 25
        str_eaNoContract = 26
        str_eaOwnerRegNoMismatch = 27
        str_eaWrongProviderCode = 28
        str_eaRegNoMissing = 29
        str_eaInvoiceMissing = 30
        str_Last = 31
    End Enum

    ''' <summary>
    ''' Indexed by message ID first, then by SAFLanguageEnum value as the column.
    ''' </summary>
    Dim strArray(,) As String
    ''' <summary>
    ''' Picks the column SStr reads; a value outside the English to Russian range reads English
    ''' instead.
    ''' </summary>
    Public gSAFLanguage As SAFLanguageEnum
    Public Sub LoadSAFStrings()
        ' Columns 0 to 5 must cover every language value used as an index; calling this again
        ' discards earlier texts.
        ReDim strArray(safStrings.str_Last, 5)
        Map_Str(safStrings.str_ImportOK, "Data import finished", "Andmete import lõpetatud")
        Map_Str(safStrings.str_ExportOK, "Data successfully sent", "Andmete saatmine õnnestus")
        ' This mask holds two %s markers, so it needs two arguments to fill both.
        Map_Str(safStrings.strFileMask, "E-Invoice file (*%s.xml)|*%s.xml", "E-arvete fail (*%s.xml)|*%s.xml")
        Map_Str(safStrings.str_ImportBank, "Import Invoices...", "Arvete import...")
        Map_Str(safStrings.str_Date, "Date", "Kuupäev")
        Map_Str(safStrings.str_ImportStructure, "Loading file structure...", "Faili struktuuri lugemine...")
        Map_Str(safStrings.str_Import, "Import data...", "Andmete import...")
        Map_Str(safStrings.str_ErrDataError, "Data import error: ", "Viga andmete impordil: ")
        Map_Str(safStrings.str_ExpDataError, "Data export error: ", "Viga andmete ekspordil: ")
        Map_Str(safStrings.str_ErrPDFError, "PDF creating error", "Viga PDF tekitamisel")
        Map_Str(safStrings.str_ErrExportCodesNotFound, "Export codes for %s not found", "Puuduvad %s koodid")
        Map_Str(safStrings.str_ErrLoadingXML, "Invalid XML file. Cannot load.", "Viga XML faili avamisel.")
        Map_Str(safStrings.str_ErrXML, "Invalid XML structure", "Vigane XMLi struktuur")
        ' vbCrLf puts the placeholder line and the explanation on separate lines.
        Map_Str(safStrings.str_NoInvoicesToReturn, "Documents since %s" & vbCrLf & "Documents marked for sending are not yet avaliable in web service.", "Dokumendid päritud alates %s" & vbCrLf & "SAFi saatmiseks märgitud dokumendid ei ole veel veebiteenuses kättesaadavad.")
        Map_Str(safStrings.str_NoInvoicesToReturnFitek, "Documents marked for export are not yet avaliable in Fitek web service.", "SAFi saatmiseks märgitud dokumendid ei ole veel Fiteki veebiteenuses kättesaadavad.")
        Map_Str(safStrings.str_ErrSOAPSendFailed, "Sending invoices failed", "Arvete saatmine ebaõnnestus")
        Map_Str(safStrings.str_ErrSOAPRSendFailed, "Sending registers failed", "Registrite saatmine ebaõnnestus")
        Map_Str(safStrings.str_SOAPSendSuccess, "Invoices successfully sent", "Arved edukalt saadetud")
        Map_Str(safStrings.str_SOAPRSendSuccess, "Registers successfully sent", "Registrid edukalt saadetud")
        Map_Str(safStrings.str_ErrPassPhraseNotDefined, "Passphrase is not defined in SAFAdmin", "SAFAdminis peab olema määratud ligipääsu parool")
        Map_Str(safStrings.str_ErrURLNotDefined, "URL is not defined in SAFAdmin", "SAFAdminis peab olema määratud ligipääsu URL")
        Map_Str(safStrings.str_ErrUsernameNotDefined, "Username is not defined is SAFAdmin", "SAFAdminis peab olema määratud kasutajanimi")
        Map_Str(safStrings.str_AppDataNotExist, "No access to APPDATA folder", "Ei ole ligipääsu APPDATA kaustale")
        Map_Str(safStrings.str_ErrCannotCreateFile, "Cannot create file:", "Probleem faili tekitamisega. Fail:")
        Map_Str(safStrings.str_ErrDataLoad, "Receiving data error", "Viga andmete lugemisel")
        Map_Str(safStrings.str_eaNoContract, "No contract with E-arveldaja created", "Puudub leping E-arveldajaga. Palun sõlmige leping SAF Administraatoris valikute lehel omafirma valikute all või võtke ühendust AS Sysdeciga.")
        Map_Str(safStrings.str_eaOwnerRegNoMismatch, "Contract regno didnt match with owner company regno", "Omafirma regnr ei vasta E-arveldaja lepingus olevale.")
        Map_Str(safStrings.str_eaWrongProviderCode, "wrong ChannelID - '%s'", "vale e-arvete kanal - '%s'")
        Map_Str(safStrings.str_eaRegNoMissing, "regno is missing", "puudub regnr")
        Map_Str(safStrings.str_eaInvoiceMissing, "invoice is missing", "puudub müügiarve")
    End Sub
    ''' <summary>
    ''' Returns the text for sID, or an empty string for a sentinel or out-of-range ID.
    ''' </summary>
    Public Function SStr(ByVal sID As safStrings, ByVal ParamArray Params() As Object) As String
        Dim Tex() As String
        Dim mLength, i As Integer
        ' chk for sID to be within limits 
        SStr = ""
        If sID > safStrings.str_First And sID < safStrings.str_Last Then ' OK !  
            If gSAFLanguage >= SAFLanguageEnum.Language_English And gSAFLanguage <= SAFLanguageEnum.Language_Russian Then
                SStr = strArray(sID, gSAFLanguage)
            End If
            ' Covers both an unsupported language and an empty entry in the chosen column.
            If Len(SStr) = 0 Then SStr = strArray(sID, SAFLanguageEnum.Language_English)
            ' With no arguments UBound(Params) is -1, so the text comes back unchanged, %s markers
            ' included.
            If UBound(Params) >= 0 Then ' more params 
                ' Text comparison also splits on "%S". For example "Export codes for %s not found"
                ' with "VAT" gives two pieces, so the loop below runs i = 0 and 1 and builds
                ' "Export codes for VAT not found".
                Tex = Split(SStr, "%s", -1, CompareMethod.Text)
                SStr = ""
                mLength = UBound(Params)
                ' Looping to the larger bound keeps every piece; a placeholder without an argument
                ' becomes empty, and surplus arguments are appended after the last piece.
                If UBound(Tex) > mLength Then
                    mLength = UBound(Tex)
                End If
                For i = 0 To mLength
                    If i <= UBound(Tex) Then ' get first part of text from str
                        SStr = SStr & Tex(i)
                    End If
                    If i <= UBound(Params) Then ' get parameter 
                        ' Convert.ToString turns a Nothing argument into an empty string.
                        SStr = SStr & Convert.ToString(Params(i))
                    End If
                Next i
            End If
        Else ' out of limits 
            SStr = ""
        End If
    End Function
    ''' <summary>
    ''' Estonian and Russian texts fall back to English when empty; every call here omits s_Rus, so
    ''' the Russian column always holds the English text.
    ''' </summary>
    Private Sub Map_Str(ByRef sID As safStrings, ByRef s_Eng As String, ByRef s_Est As String, Optional ByRef s_Rus As String = "")
        'sets given ID value for all 3 languages 
        strArray(sID, SAFLanguageEnum.Language_English) = s_Eng
        strArray(sID, SAFLanguageEnum.Language_Estonian) = If(Len(s_Est) > 0, s_Est, s_Eng)
        strArray(sID, SAFLanguageEnum.Language_Russian) = If(Len(s_Rus) > 0, s_Rus, s_Eng)
    End Sub

End Module
