' Offers a family of invoice, register and PDF import/export plugins to a host through
' ISAFPluginNET. PluginTypes lists every plugin the host may ask for, with its class name, whether
' it imports or exports, the SAF types it accepts and captions per language. CreatePlugin then
' builds one of those plugins from the short class name. Construction calls
' UIStrings.LoadSAFStrings before the host can reach either method. CreatePlugin also writes the
' requested language to the shared gSAFLanguage before it picks a class, so every call changes
' that value even when no plugin matches.
Option Compare Text
Option Explicit
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFPluginNET

''' <summary>
''' The ProgId attribute gives COM clients the "DefaultPlugin_NET.DefaultPlugin" string, so they can
''' create this class without a reference to the .NET type.
''' </summary>
<System.Runtime.InteropServices.ProgId("DefaultPlugin_NET.DefaultPlugin")> _
Public Class DefaultPlugin
    Implements ISAFPluginNET

    ''' <summary>
    ''' This runs once for each new instance, from the constructor. LoadSAFStrings is therefore
    ''' called again every time a DefaultPlugin is created.
    ''' </summary>
    Private Sub Class_Initialize_Renamed()
        UIStrings.LoadSAFStrings()
    End Sub

    ''' <summary>
    ''' The base constructor runs first, and then the UI strings are loaded, before any interface
    ''' method can be called on the instance.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub

    ''' <summary>
    ''' The Name argument is the short class name, the part after "SAFEAKImpExpNET." in the
    ''' ClassName values that PluginTypes reports. A name that no case matches returns Nothing, and
    ''' the caller must check for that. Because of Option Compare Text, the match ignores case, so
    ''' "eakinvexp" selects EAKInvExp.
    ''' </summary>
    Private Function CreatePlugin(ByVal Name As String, Optional ByVal Language As SAFLanguageEnum = SAFLanguageEnum.elangEST) As ISAFImportExportNET Implements ISAFPluginNET.CreatePlugin
        Dim oPlugin As ISAFImportExportNET = Nothing
        ' elangDEFAULT is turned into Estonian here, the same value the optional parameter uses
        ' when it is left out. Every other language is stored unchanged. The assignment happens
        ' before the name is checked, so an unknown name still changes gSAFLanguage.
        If Language = SAFLanguageEnum.elangDEFAULT Then
            gSAFLanguage = SAFLanguageEnum.elangEST
        Else
            gSAFLanguage = Language
        End If
        ' Each Envoice variant has no class of its own. It reuses the matching EAK class and
        ' passes "Envoice" to its constructor. For example, "EnvoiceInvImp" builds
        ' EAKInvImp("Envoice"), while "EAKInvImp" uses the constructor with no arguments. The
        ' Fitek and E-arveldaja names map to separate classes.
        Select Case Name
            Case "EAKInvExp"
                oPlugin = New EAKInvExp
            Case "EnvoiceInvExp"
                oPlugin = New EAKInvExp("Envoice")
            Case "FitekInvExp"
                oPlugin = New FitekInvExp
            Case "EAKInvImp"
                oPlugin = New EAKInvImp
            Case "EnvoiceInvImp"
                oPlugin = New EAKInvImp("Envoice")
            Case "EAKSaleInvImp"
                oPlugin = New EAKSaleInvImp
            Case "EnvoiceSaleInvImp"
                oPlugin = New EAKSaleInvImp("Envoice")
            Case "FitekInvImp"
                oPlugin = New FitekInvImp
            Case "EAKCostRepImp"
                oPlugin = New EAKCostRepImp
            Case "EAKRegExp"
                oPlugin = New EAKRegExp
            Case "EnvoiceRegExp"
                oPlugin = New EAKRegExp("Envoice")
            ' The PDF and E-arveldaja cases return at once instead of assigning oPlugin. The
            ' caller gets the same result as from the cases above, which fall through to the final
            ' Return.
            Case "EAKPDFImp"
                Return New EAKPDFImp
            Case "EnvoicePDFImp"
                Return New EAKPDFImp("Envoice")
            Case "FitekPDFImp"
                Return New FitekPDFImp
            Case "EArveldajaInvExp"
                Return New EArveldajaInvExp
        End Select
        ' This is Nothing when Name matched none of the cases that assign oPlugin.
        Return oPlugin

    End Function

    ''' <summary>
    ''' This builds a new set on every call, with fifteen entries. That is one entry for each name
    ''' CreatePlugin accepts, in a different order.
    ''' </summary>
    Private Function PluginTypes() As HashSet(Of IPluginTypeInfoNET) Implements ISAFPluginNET.PluginTypes

        Dim ret As New HashSet(Of IPluginTypeInfoNET)

        ' A new PluginTypeInfoNET is created before each entry is filled in. If one instance were
        ' reused and changed, every Add would put the same object into the set, and it would only
        ' show the last values written.
        Dim tmp As IPluginTypeInfoNET = New PluginTypeInfoNET

        With tmp
            .ClassName = "SAFEAKImpExpNET.EAKInvImp"
            ' ClassToReplace is set on four entries only: EAKInvImp, EAKInvExp, EAKRegExp and
            ' EAKPDFImp. In each case it repeats the class name under the "SAFEAKImpExp." prefix,
            ' which lacks the NET suffix. The Envoice and Fitek entries leave it unset.
            .ClassToReplace = "SAFEAKImpExp.EAKInvImp"
            .PluginType = SAFPluginTypeEnum.eptoImportPlugin
            .SupportedSAFTypes = New HashSet(Of String)
            ' Purchase-side invoice imports, such as this one and the Envoice and Fitek versions
            ' below, accept both PDInvoice and GDDPurchase.
            .SupportedSAFTypes.Add("PDInvoice")
            .SupportedSAFTypes.Add("GDDPurchase")
            .Description = New Dictionary(Of SAFLanguageEnum, String)
            .Description.Add(SAFLanguageEnum.elangEST, "Import E-Invoices from EAK")
            .Description.Add(SAFLanguageEnum.elangRUS, "E-arvete import EAKst")
            .Description.Add(SAFLanguageEnum.elangENG, "Import E-Invoices from EAK")
        End With
        ret.Add(tmp)

        ' This entry has the same SAF types and import kind as EAKInvImp. It differs only in class
        ' name and captions, which matches CreatePlugin building the same EAKInvImp class with the
        ' "Envoice" argument.
        tmp = New PluginTypeInfoNET

        With tmp
            .ClassName = "SAFEAKImpExpNET.EnvoiceInvImp"
            .PluginType = SAFPluginTypeEnum.eptoImportPlugin
            .SupportedSAFTypes = New HashSet(Of String)
            .SupportedSAFTypes.Add("PDInvoice")
            .SupportedSAFTypes.Add("GDDPurchase")
            .Description = New Dictionary(Of SAFLanguageEnum, String)
            .Description.Add(SAFLanguageEnum.elangEST, "Import E-Invoices from Envoice")
            .Description.Add(SAFLanguageEnum.elangRUS, "E-arvete import Envoice'st")
            .Description.Add(SAFLanguageEnum.elangENG, "Import E-Invoices from Envoice")
        End With
        ret.Add(tmp)

        ' The sale invoice imports accept only SDInvoice. This keeps them apart from the purchase
        ' imports, which have the same captions.
        tmp = New PluginTypeInfoNET
        With tmp
            .ClassName = "SAFEAKImpExpNET.EnvoiceSaleInvImp"
            .PluginType = SAFPluginTypeEnum.eptoImportPlugin
            .SupportedSAFTypes = New HashSet(Of String)
            .SupportedSAFTypes.Add("SDInvoice")
            .Description = New Dictionary(Of SAFLanguageEnum, String)
            .Description.Add(SAFLanguageEnum.elangEST, "Import E-Invoices from Envoice")
            .Description.Add(SAFLanguageEnum.elangRUS, "E-arvete import Envoice'st")
            .Description.Add(SAFLanguageEnum.elangENG, "Import E-Invoices from Envoice")
        End With
        ret.Add(tmp)

        tmp = New PluginTypeInfoNET

        With tmp
            .ClassName = "SAFEAKImpExpNET.EAKSaleInvImp"
            .PluginType = SAFPluginTypeEnum.eptoImportPlugin
            .SupportedSAFTypes = New HashSet(Of String)
            .SupportedSAFTypes.Add("SDInvoice")
            .Description = New Dictionary(Of SAFLanguageEnum, String)
            .Description.Add(SAFLanguageEnum.elangEST, "Import E-Invoices from EAK")
            .Description.Add(SAFLanguageEnum.elangRUS, "E-arvete import EAK'st")
            .Description.Add(SAFLanguageEnum.elangENG, "Import E-Invoices from EAK")
        End With
        ret.Add(tmp)

        tmp = New PluginTypeInfoNET

        With tmp
            .ClassName = "SAFEAKImpExpNET.FitekInvImp"
            .PluginType = SAFPluginTypeEnum.eptoImportPlugin
            .SupportedSAFTypes = New HashSet(Of String)
            .SupportedSAFTypes.Add("PDInvoice")
            .SupportedSAFTypes.Add("GDDPurchase")
            .Description = New Dictionary(Of SAFLanguageEnum, String)
            .Description.Add(SAFLanguageEnum.elangEST, "Import E-Invoices from Fitek")
            .Description.Add(SAFLanguageEnum.elangRUS, "E-arvete import Fitekist")
            .Description.Add(SAFLanguageEnum.elangENG, "Import E-Invoices from Fitek")
        End With
        ret.Add(tmp)

        tmp = Nothing
        tmp = New PluginTypeInfoNET

        With tmp
            ' The cost report import accepts only PDInvoice. Unlike the invoice imports, it does
            ' not accept GDDPurchase.
            .ClassName = "SAFEAKImpExpNET.EAKCostRepImp"
            .PluginType = SAFPluginTypeEnum.eptoImportPlugin
            .SupportedSAFTypes = New HashSet(Of String)
            .SupportedSAFTypes.Add("PDInvoice")
            .Description = New Dictionary(Of SAFLanguageEnum, String)
            .Description.Add(SAFLanguageEnum.elangEST, "Import cost reports from EAK")
            .Description.Add(SAFLanguageEnum.elangRUS, "Kuluaruannete import EAKst")
            .Description.Add(SAFLanguageEnum.elangENG, "Import cost reports from EAK")
        End With
        ret.Add(tmp)

        tmp = Nothing
        tmp = New PluginTypeInfoNET

        With tmp
            ' All four invoice exports accept SDInvoice and SDConsignmD: the EAK, Envoice and
            ' Fitek entries and the E-arveldaja entry at the end.
            .ClassName = "SAFEAKImpExpNET.EAKInvExp"
            .ClassToReplace = "SAFEAKImpExp.EAKInvExp"
            .PluginType = SAFPluginTypeEnum.eptoExportPlugin
            .SupportedSAFTypes = New HashSet(Of String)
            .SupportedSAFTypes.Add("SDInvoice")
            .SupportedSAFTypes.Add("SDConsignmD")
            .Description = New Dictionary(Of SAFLanguageEnum, String)
            .Description.Add(SAFLanguageEnum.elangEST, "Send E-Invoice to EAK")
            .Description.Add(SAFLanguageEnum.elangRUS, "E-arvete saatmine EAKsse")
            .Description.Add(SAFLanguageEnum.elangENG, "Send E-Invoice to EAK")
        End With
        ret.Add(tmp)

        tmp = Nothing
        tmp = New PluginTypeInfoNET

        With tmp
            .ClassName = "SAFEAKImpExpNET.EnvoiceInvExp"
            .PluginType = SAFPluginTypeEnum.eptoExportPlugin
            .SupportedSAFTypes = New HashSet(Of String)
            .SupportedSAFTypes.Add("SDInvoice")
            .SupportedSAFTypes.Add("SDConsignmD")
            .Description = New Dictionary(Of SAFLanguageEnum, String)
            .Description.Add(SAFLanguageEnum.elangEST, "Send E-Invoice to Envoice")
            .Description.Add(SAFLanguageEnum.elangRUS, "E-arvete saatmine Envoice'sse")
            .Description.Add(SAFLanguageEnum.elangENG, "Send E-Invoice to Envoice")
        End With
        ret.Add(tmp)

        tmp = Nothing
        tmp = New PluginTypeInfoNET

        With tmp
            .ClassName = "SAFEAKImpExpNET.FitekInvExp"
            .PluginType = SAFPluginTypeEnum.eptoExportPlugin
            .SupportedSAFTypes = New HashSet(Of String)
            .SupportedSAFTypes.Add("SDInvoice")
            .SupportedSAFTypes.Add("SDConsignmD")
            .Description = New Dictionary(Of SAFLanguageEnum, String)
            .Description.Add(SAFLanguageEnum.elangEST, "Send E-Invoice to Fitek")
            .Description.Add(SAFLanguageEnum.elangRUS, "E-arvete saatmine Fitekisse")
            .Description.Add(SAFLanguageEnum.elangENG, "Send E-Invoice to Fitek")
        End With
        ret.Add(tmp)

        tmp = Nothing
        tmp = New PluginTypeInfoNET

        With tmp
            ' The register export lists the account, article, department, company, project, store
            ' and employee types, plus register types 1 to 5 in both the GA and GB series.
            .ClassName = "SAFEAKImpExpNET.EAKRegExp"
            .ClassToReplace = "SAFEAKImpExp.EAKRegExp"
            .PluginType = SAFPluginTypeEnum.eptoExportPlugin
            .SupportedSAFTypes = New HashSet(Of String)
            .SupportedSAFTypes.Add("BRAccount")
            .SupportedSAFTypes.Add("GRArticle")
            .SupportedSAFTypes.Add("GRDepartment")
            .SupportedSAFTypes.Add("GRCompany")
            .SupportedSAFTypes.Add("GRProject")
            .SupportedSAFTypes.Add("DRStore")
            .SupportedSAFTypes.Add("EREmployee")
            .SupportedSAFTypes.Add("GARegister1")
            .SupportedSAFTypes.Add("GARegister2")
            .SupportedSAFTypes.Add("GARegister3")
            .SupportedSAFTypes.Add("GARegister4")
            .SupportedSAFTypes.Add("GARegister5")
            .SupportedSAFTypes.Add("GBRegister1")
            .SupportedSAFTypes.Add("GBRegister2")
            .SupportedSAFTypes.Add("GBRegister3")
            .SupportedSAFTypes.Add("GBRegister4")
            .SupportedSAFTypes.Add("GBRegister5")
            .Description = New Dictionary(Of SAFLanguageEnum, String)
            .Description.Add(SAFLanguageEnum.elangEST, "Send registers to EAK")
            .Description.Add(SAFLanguageEnum.elangRUS, "Registrite saatmine EAKsse")
            .Description.Add(SAFLanguageEnum.elangENG, "Send registers to EAK")
        End With
        ret.Add(tmp)

        tmp = Nothing
        tmp = New PluginTypeInfoNET

        With tmp
            .ClassName = "SAFEAKImpExpNET.EnvoiceRegExp"
            .PluginType = SAFPluginTypeEnum.eptoExportPlugin
            .SupportedSAFTypes = New HashSet(Of String)
            .SupportedSAFTypes.Add("BRAccount")
            .SupportedSAFTypes.Add("GRArticle")
            .SupportedSAFTypes.Add("GRDepartment")
            .SupportedSAFTypes.Add("GRCompany")
            .SupportedSAFTypes.Add("GRProject")
            ' GRUnit appears only in the Envoice register export. Even though CreatePlugin builds
            ' both register exports from EAKRegExp, the host will offer unit records to Envoice
            ' but not to EAK.
            .SupportedSAFTypes.Add("GRUnit")
            .SupportedSAFTypes.Add("DRStore")
            .SupportedSAFTypes.Add("EREmployee")
            .SupportedSAFTypes.Add("GARegister1")
            .SupportedSAFTypes.Add("GARegister2")
            .SupportedSAFTypes.Add("GARegister3")
            .SupportedSAFTypes.Add("GARegister4")
            .SupportedSAFTypes.Add("GARegister5")
            .SupportedSAFTypes.Add("GBRegister1")
            .SupportedSAFTypes.Add("GBRegister2")
            .SupportedSAFTypes.Add("GBRegister3")
            .SupportedSAFTypes.Add("GBRegister4")
            .SupportedSAFTypes.Add("GBRegister5")
            .Description = New Dictionary(Of SAFLanguageEnum, String)
            .Description.Add(SAFLanguageEnum.elangEST, "Send registers to Envoice")
            .Description.Add(SAFLanguageEnum.elangRUS, "Registrite saatmine Envoice'sse")
            .Description.Add(SAFLanguageEnum.elangENG, "Send registers to Envoice")
        End With
        ret.Add(tmp)

        tmp = Nothing
        tmp = New PluginTypeInfoNET

        With tmp
            ' The three PDF imports register empty SupportedSAFTypes and Description collections.
            ' A lookup of any SAF type or language in these entries finds nothing, although the
            ' collections themselves are not Nothing.
            .ClassName = "SAFEAKImpExpNET.EAKPDFImp"
            .ClassToReplace = "SAFEAKImpExp.EAKPDFImp"
            .PluginType = SAFPluginTypeEnum.eptoImportPlugin
            .SupportedSAFTypes = New HashSet(Of String)
            .Description = New Dictionary(Of SAFLanguageEnum, String)
        End With
        ret.Add(tmp)
        tmp = Nothing
        tmp = New PluginTypeInfoNET
        With tmp
            .ClassName = "SAFEAKImpExpNET.EnvoicePDFImp"
            .PluginType = SAFPluginTypeEnum.eptoImportPlugin
            .SupportedSAFTypes = New HashSet(Of String)
            .Description = New Dictionary(Of SAFLanguageEnum, String)
        End With
        ret.Add(tmp)
        tmp = Nothing
        tmp = New PluginTypeInfoNET
        With tmp
            .ClassName = "SAFEAKImpExpNET.FitekPDFImp"
            .PluginType = SAFPluginTypeEnum.eptoImportPlugin
            .SupportedSAFTypes = New HashSet(Of String)
            .Description = New Dictionary(Of SAFLanguageEnum, String)
        End With
        ret.Add(tmp)
        tmp = Nothing
        tmp = New PluginTypeInfoNET
        With tmp
            ' This is the only export entry that CreatePlugin maps to a class with no supplier
            ' argument: EArveldajaInvExp, built with its constructor that takes no arguments.
            .ClassName = "SAFEAKImpExpNET.EArveldajaInvExp"
            .PluginType = SAFPluginTypeEnum.eptoExportPlugin
            .SupportedSAFTypes = New HashSet(Of String)
            .SupportedSAFTypes.Add("SDInvoice")
            .SupportedSAFTypes.Add("SDConsignmD")
            .Description = New Dictionary(Of SAFLanguageEnum, String)
            .Description.Add(SAFLanguageEnum.elangEST, "Send E-Invoice to E-arveldaja")
            .Description.Add(SAFLanguageEnum.elangRUS, "E-arvete saatmine E-arveldajasse")
            .Description.Add(SAFLanguageEnum.elangENG, "Send E-Invoice to E-arveldaja")
        End With
        ret.Add(tmp)

        ' Each PluginTypeInfoNET instance is added to the set exactly once. The set holds only the
        ' objects built during this call, and the caller owns them from here on.
        Return ret

    End Function

End Class
