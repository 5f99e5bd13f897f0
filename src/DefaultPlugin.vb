' Exposes this assembly's import and export plugins to a host that talks to it through
' ISAFPluginNET. PluginTypes returns one fresh set of descriptors on each call, giving each
' plugin's class name, the class it replaces, whether it imports or exports, the SAF type names it
' accepts and a caption per language. CreatePlugin maps a plugin name to an XMLExport or XMLImport
' instance, with a mode string for the REV, Numeric and Packed variants. It first writes the
' chosen language into the shared SAFServFunctions.SAFLang, so that value changes for all code
' reading it and not just for the returned object. The constructor loads UI strings before the
' host can call either method.
Option Compare Text
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFPluginNET
Imports Mellaria.SAF.ServFunctions
''' <summary>
''' Both interface members are Private, so the host can reach them only through an ISAFPluginNET
''' reference and not through a DefaultPlugin variable.
''' </summary>
Public Class DefaultPlugin
    Implements ISAFPluginNET
    ''' <summary>
    ''' The host must create an instance before it can query plugin types or create plugins, so
    ''' string loading always runs before either of them.
    ''' </summary>
    Sub New()
        ' Runs on every construction, so creating several DefaultPlugin objects repeats the load
        ' each time.
        UIStrings.LoadSAFStrings()
    End Sub

    ''' <summary>
    ''' Sets the shared language, then builds the plugin matching Name, for example "ZipExport"
    ''' gives New XMLExport("Packed"). Because of Option Compare Text, the Select Case matching
    ''' ignores case, so "zipexport" selects the same branch. An unknown, empty or Nothing name
    ''' matches no Case and returns Nothing, and the caller must check for that. The language is
    ''' changed even in that case.
    ''' </summary>
    Private Function CreatePlugin(Name As String, Optional Language As SAFLanguageEnum = SAFLanguageEnum.SAFEstLang) As ISAFImportExportNET Implements ISAFPluginNET.CreatePlugin
        ' Starts as Nothing so that a name matching no Case falls through to returning Nothing
        ' rather than an unassigned value.
        Dim obj As ISAFImportExportNET = Nothing
        ' SAFDefaultLang is never stored: it is replaced by SAFEstLang, which is also the optional
        ' parameter's default. A call without Language and a call passing SAFDefaultLang therefore
        ' leave SAFLang in the same state. Any other value is stored unchanged.
        If Language = SAFLanguageEnum.SAFDefaultLang Then
            SAFServFunctions.SAFLang = SAFLanguageEnum.SAFEstLang
        Else
            SAFServFunctions.SAFLang = Language
        End If
        ' The names here match the part after the dot in the ClassName values built by
        ' PluginTypes, such as "SAFImpExpNET.XMLImportREV" and "XMLImportREV". Adding a descriptor
        ' there without a matching Case here would make CreatePlugin return Nothing for it.
        Select Case Name
            Case "XMLExport"
                obj = New XMLExport()
            ' The REV variants reuse the same two classes and select their behaviour only through
            ' the "REV" constructor argument. There is no separate REV class in this file.
            Case "XMLExportREV"
                obj = New XMLExport("REV")
            Case "XMLImport"
                obj = New XMLImport()
            Case "XMLImportREV"
                obj = New XMLImport("REV")
            ' NumberExport and ZipExport are also XMLExport instances, told apart only by the
            ' "Numeric" and "Packed" mode strings passed to the constructor.
            Case "NumberExport"
                obj = New XMLExport("Numeric")
            Case "ZipExport"
                obj = New XMLExport("Packed")
        End Select

        ' Each call returns a new object, so two calls with the same name give two independent
        ' plugin instances.
        Return obj
    End Function

    ''' <summary>
    ''' Builds six descriptors on every call, in this order: XML export, XML import, REV import, REV
    ''' export, numeric export and packed export. Each descriptor is a new PluginTypeInfoNET whose
    ''' properties are filled inside a With block and then added to retData. Nothing is cached, so
    ''' changes a caller makes to the returned set or its descriptors do not carry into the next
    ''' call.
    ''' </summary>
    Private Function PluginTypes() As HashSet(Of IPluginTypeInfoNET) Implements ISAFPluginNET.PluginTypes
        ' HashSet gives no order guarantee, so a host enumerating the result should not rely on
        ' the order in which the descriptors are added here.
        Dim retData As New HashSet(Of IPluginTypeInfoNET)
        Dim pluginInfo As IPluginTypeInfoNET
        ' A new instance is needed for each descriptor. Reusing one object would make every entry
        ' in retData share the last values written into it.
        pluginInfo = New PluginTypeInfoNET
        With pluginInfo
            ' This class name and the one CreatePlugin handles under "XMLExport" describe the same
            ' plugin. The type list below is the widest export list, and the ZipExport descriptor
            ' repeats it name for name.
            .ClassName = "SAFImpExpNet.XMLExport"
            ' ClassToReplace names the older class this descriptor stands in for. It is stored
            ' here as a plain string, and any use of it happens in the host.
            .ClassToReplace = "SAFImpExp.XMLExport"
            .PluginType = SAFPluginTypeEnum.PluginExport
            ' A new HashSet(Of String) uses the default comparer, so membership is case-sensitive
            ' and ordinal even under Option Compare Text, which affects only operators and Select
            ' Case. Adding a name twice is silently ignored, because HashSet.Add returns False
            ' rather than throwing.
            .SupportedSAFTypes = New HashSet(Of String)
            .SupportedSAFTypes.Add("GDocument")
            .SupportedSAFTypes.Add("SDOrder")
            .SupportedSAFTypes.Add("SDConsignmD")
            .SupportedSAFTypes.Add("SDExpenseD")
            .SupportedSAFTypes.Add("SDInvoice")
            .SupportedSAFTypes.Add("PDOrder")
            .SupportedSAFTypes.Add("DDOrder")
            .SupportedSAFTypes.Add("PDReceiptD")
            .SupportedSAFTypes.Add("PDInvoice")
            .SupportedSAFTypes.Add("DDCostInvD")
            .SupportedSAFTypes.Add("DDProduction")
            .SupportedSAFTypes.Add("DDMovement")
            .SupportedSAFTypes.Add("VDBank")
            .SupportedSAFTypes.Add("VDCash")
            .SupportedSAFTypes.Add("VDBalanceDoc")
            .SupportedSAFTypes.Add("BDBookingO")
            .SupportedSAFTypes.Add("GUDocument")
            .SupportedSAFTypes.Add("WDAccount")
            .SupportedSAFTypes.Add("WDHoldback")
            .SupportedSAFTypes.Add("WRHoliday")
            .SupportedSAFTypes.Add("WRPayAccount")
            .SupportedSAFTypes.Add("WRPayHoldback")
            .SupportedSAFTypes.Add("WRPerson")
            .SupportedSAFTypes.Add("WQList")
            .SupportedSAFTypes.Add("WQStatement")
            .SupportedSAFTypes.Add("WRPersonTimeSheet")
            .SupportedSAFTypes.Add("WPPayOut")
            .SupportedSAFTypes.Add("WRFormula")
            .SupportedSAFTypes.Add("GRReport")
            .SupportedSAFTypes.Add("SAFScript")
            .SupportedSAFTypes.Add("SAFMacro")
            .SupportedSAFTypes.Add("BQStatement")
            .SupportedSAFTypes.Add("BQList")
            .SupportedSAFTypes.Add("BQBudget")
            .SupportedSAFTypes.Add("GRArticle")
            .SupportedSAFTypes.Add("GRArticleCat")
            .SupportedSAFTypes.Add("GRArtCompletion")
            .SupportedSAFTypes.Add("GRCompany")
            .SupportedSAFTypes.Add("GRCompContPerson")
            .SupportedSAFTypes.Add("GRCompanyCat")
            .SupportedSAFTypes.Add("GRProject")
            .SupportedSAFTypes.Add("GRProjectCat")
            .SupportedSAFTypes.Add("GRDepartment")
            .SupportedSAFTypes.Add("GRDepartmentCat")
            .SupportedSAFTypes.Add("DRStore")
            .SupportedSAFTypes.Add("DRStoreCat")
            .SupportedSAFTypes.Add("GRBank")
            .SupportedSAFTypes.Add("GRTax")
            .SupportedSAFTypes.Add("GRUnit")
            .SupportedSAFTypes.Add("BRAccount")
            .SupportedSAFTypes.Add("BRAccountCat")
            .SupportedSAFTypes.Add("BRAccountType")
            .SupportedSAFTypes.Add("GRCurrency")
            .SupportedSAFTypes.Add("EREmployee")
            .SupportedSAFTypes.Add("EREmployeeCat")
            .SupportedSAFTypes.Add("GRDocType")
            .SupportedSAFTypes.Add("GRDocSeries")
            .SupportedSAFTypes.Add("GRPriceList")
            .SupportedSAFTypes.Add("GARegister1")
            .SupportedSAFTypes.Add("GARegister1Cat")
            .SupportedSAFTypes.Add("GARegister2")
            .SupportedSAFTypes.Add("GARegister2Cat")
            .SupportedSAFTypes.Add("GARegister3")
            .SupportedSAFTypes.Add("GARegister3Cat")
            .SupportedSAFTypes.Add("GARegister4")
            .SupportedSAFTypes.Add("GARegister4Cat")
            .SupportedSAFTypes.Add("GARegister5")
            .SupportedSAFTypes.Add("GARegister5Cat")
            .SupportedSAFTypes.Add("GBRegister1")
            .SupportedSAFTypes.Add("GBRegister1Cat")
            .SupportedSAFTypes.Add("GBRegister2")
            .SupportedSAFTypes.Add("GBRegister2Cat")
            .SupportedSAFTypes.Add("GBRegister3")
            .SupportedSAFTypes.Add("GBRegister3Cat")
            .SupportedSAFTypes.Add("GBRegister4")
            .SupportedSAFTypes.Add("GBRegister4Cat")
            .SupportedSAFTypes.Add("GBRegister5")
            .SupportedSAFTypes.Add("GBRegister5Cat")
            .SupportedSAFTypes.Add("VRCashDesk")
            .SupportedSAFTypes.Add("GRFilter")
            .SupportedSAFTypes.Add("GRCompanyPriceCat")
            .SupportedSAFTypes.Add("GRArticlePriceCat")
            .SupportedSAFTypes.Add("GRTermPayment")
            .SupportedSAFTypes.Add("DRIntrTermDelivery")
            .SupportedSAFTypes.Add("GRTermDelivery")
            .SupportedSAFTypes.Add("DRIntrCustomsProc")
            .SupportedSAFTypes.Add("DRIntrTransport")
            .SupportedSAFTypes.Add("BQClosingRelation")
            .SupportedSAFTypes.Add("BBooking")
            .SupportedSAFTypes.Add("SAFLog")
            .SupportedSAFTypes.Add("WROECD")
            .SupportedSAFTypes.Add("WRIncome")
            .SupportedSAFTypes.Add("BRPeriod")
            .SupportedSAFTypes.Add("BRPeriodBeginning")
            .SupportedSAFTypes.Add("SAFTree")
            .SupportedSAFTypes.Add("SAFShortcut")
            .SupportedSAFTypes.Add("SAFOptionList")
            .SupportedSAFTypes.Add("DRIntrCNCode")
            .SupportedSAFTypes.Add("DRPackage")
            .SupportedSAFTypes.Add("DRPosition")
            .SupportedSAFTypes.Add("DRPositionCat")
            .SupportedSAFTypes.Add("DOPosition")
            .SupportedSAFTypes.Add("GRObjectCatRecord")
            .SupportedSAFTypes.Add("GRObjectCat")
            .SupportedSAFTypes.Add("GDContract")
            .SupportedSAFTypes.Add("GDContractRecord")
            .SupportedSAFTypes.Add("ERPosition")
            .SupportedSAFTypes.Add("ERDocument")
            .SupportedSAFTypes.Add("WREducation")
            .SupportedSAFTypes.Add("ERSanction")
            .SupportedSAFTypes.Add("ERLanguage")
            .SupportedSAFTypes.Add("ERTraining")
            .SupportedSAFTypes.Add("ERDivision")
            .SupportedSAFTypes.Add("ERActivity")
            .SupportedSAFTypes.Add("WRDisability")
            .SupportedSAFTypes.Add("EPPerson")
            .SupportedSAFTypes.Add("WRJob")
            .SupportedSAFTypes.Add("ERJob")
            .SupportedSAFTypes.Add("ERHoliday")
            .SupportedSAFTypes.Add("ERDisability")
            .SupportedSAFTypes.Add("WRPayAccountCat")
            .SupportedSAFTypes.Add("WRPayHoldbackCat")
            .SupportedSAFTypes.Add("GRCPriceList")
            .SupportedSAFTypes.Add("MRRoute")
            .SupportedSAFTypes.Add("MRBOM")
            .SupportedSAFTypes.Add("MRWorkCentre")
            .SupportedSAFTypes.Add("MRCapacity")
            .SupportedSAFTypes.Add("MOOrder")
            .SupportedSAFTypes.Add("MOOperation")
            .SupportedSAFTypes.Add("ERWork")
            .SupportedSAFTypes.Add("EREmploymentAct")
            .SupportedSAFTypes.Add("EREmplType")
            .SupportedSAFTypes.Add("EREmplPlace")
            .SupportedSAFTypes.Add("EREmplFreeze")

            ' The keys are Integer literals converted to SAFLanguageEnum. Dictionary.Add throws on
            ' a repeated key, so each of the three keys may appear only once per descriptor. Keys
            ' 1 and 3 carry the same English caption, while key 4 carries a different wording.
            .Description = New Dictionary(Of SAFLanguageEnum, String)
            .Description.Add(1, "SAF data export (XML)")
            .Description.Add(4, "SAF andmete eksport (XML)")
            .Description.Add(3, "SAF data export (XML)")
        End With
        ' The descriptor must be completely filled before it is added, because the next line
        ' points pluginInfo at a new object and the filled one stays reachable only through
        ' retData.
        retData.Add(pluginInfo)
        ' This is the XML import descriptor. Its list omits the document types at the head of the
        ' export list, such as GDocument, SDOrder and SDInvoice, and also omits WPPayOut,
        ' GRObjectCat, GDContract and GDContractRecord.
        pluginInfo = New PluginTypeInfoNET
        With pluginInfo
            ' CreatePlugin builds this plugin for the name "XMLImport", with no mode argument.
            .ClassName = "SAFImpExpNET.XMLImport"
            .ClassToReplace = "SAFImpExp.XMLImport"
            .PluginType = SAFPluginTypeEnum.PluginImport
            .SupportedSAFTypes = New HashSet(Of String)
            ' The three names starting with "@" are added as literal strings like every other
            ' entry. Lookups must include the "@" to match them.
            .SupportedSAFTypes.Add("@Admin")
            .SupportedSAFTypes.Add("@DAOEnabled")
            .SupportedSAFTypes.Add("@SQLServerEnabled")
            .SupportedSAFTypes.Add("WDAccount")
            .SupportedSAFTypes.Add("WDHoldback")
            .SupportedSAFTypes.Add("WRHoliday")
            .SupportedSAFTypes.Add("WRPayAccount")
            .SupportedSAFTypes.Add("WRPayHoldback")
            .SupportedSAFTypes.Add("WRPerson")
            .SupportedSAFTypes.Add("WQList")
            .SupportedSAFTypes.Add("WQStatement")
            .SupportedSAFTypes.Add("WRPersonTimeSheet")
            .SupportedSAFTypes.Add("WRFormula")
            .SupportedSAFTypes.Add("GRReport")
            .SupportedSAFTypes.Add("SAFScript")
            .SupportedSAFTypes.Add("SAFMacro")
            .SupportedSAFTypes.Add("BQStatement")
            .SupportedSAFTypes.Add("BQList")
            .SupportedSAFTypes.Add("BQBudget")
            .SupportedSAFTypes.Add("GRArticle")
            .SupportedSAFTypes.Add("GRArticleCat")
            .SupportedSAFTypes.Add("GRArtCompletion")
            .SupportedSAFTypes.Add("GRCompany")
            .SupportedSAFTypes.Add("GRCompContPerson")
            .SupportedSAFTypes.Add("GRCompanyCat")
            .SupportedSAFTypes.Add("GRProject")
            .SupportedSAFTypes.Add("GRProjectCat")
            .SupportedSAFTypes.Add("GRDepartment")
            .SupportedSAFTypes.Add("GRDepartmentCat")
            .SupportedSAFTypes.Add("DRStore")
            .SupportedSAFTypes.Add("DRStoreCat")
            .SupportedSAFTypes.Add("GRBank")
            .SupportedSAFTypes.Add("GRTax")
            .SupportedSAFTypes.Add("GRUnit")
            .SupportedSAFTypes.Add("BRAccount")
            .SupportedSAFTypes.Add("BRAccountCat")
            .SupportedSAFTypes.Add("BRAccountType")
            .SupportedSAFTypes.Add("GRCurrency")
            .SupportedSAFTypes.Add("EREmployee")
            .SupportedSAFTypes.Add("EREmployeeCat")
            .SupportedSAFTypes.Add("GRDocType")
            .SupportedSAFTypes.Add("GRDocSeries")
            .SupportedSAFTypes.Add("GRPriceList")
            .SupportedSAFTypes.Add("GARegister1")
            .SupportedSAFTypes.Add("GARegister1Cat")
            .SupportedSAFTypes.Add("GARegister2")
            .SupportedSAFTypes.Add("GARegister2Cat")
            .SupportedSAFTypes.Add("GARegister3")
            .SupportedSAFTypes.Add("GARegister3Cat")
            .SupportedSAFTypes.Add("GARegister4")
            .SupportedSAFTypes.Add("GARegister4Cat")
            .SupportedSAFTypes.Add("GARegister5")
            .SupportedSAFTypes.Add("GARegister5Cat")
            .SupportedSAFTypes.Add("GBRegister1")
            .SupportedSAFTypes.Add("GBRegister1Cat")
            .SupportedSAFTypes.Add("GBRegister2")
            .SupportedSAFTypes.Add("GBRegister2Cat")
            .SupportedSAFTypes.Add("GBRegister3")
            .SupportedSAFTypes.Add("GBRegister3Cat")
            .SupportedSAFTypes.Add("GBRegister4")
            .SupportedSAFTypes.Add("GBRegister4Cat")
            .SupportedSAFTypes.Add("GBRegister5")
            .SupportedSAFTypes.Add("GBRegister5Cat")
            .SupportedSAFTypes.Add("VRCashDesk")
            .SupportedSAFTypes.Add("GRFilter")
            .SupportedSAFTypes.Add("GRCompanyPriceCat")
            .SupportedSAFTypes.Add("GRArticlePriceCat")
            .SupportedSAFTypes.Add("GRTermPayment")
            .SupportedSAFTypes.Add("DRIntrTermDelivery")
            .SupportedSAFTypes.Add("GRTermDelivery")
            .SupportedSAFTypes.Add("DRIntrCustomsProc")
            .SupportedSAFTypes.Add("DRIntrTransport")
            .SupportedSAFTypes.Add("BQClosingRelation")
            .SupportedSAFTypes.Add("BBooking")
            .SupportedSAFTypes.Add("SAFLog")
            .SupportedSAFTypes.Add("WROECD")
            .SupportedSAFTypes.Add("WRIncome")
            .SupportedSAFTypes.Add("BRPeriod")
            .SupportedSAFTypes.Add("BRPeriodBeginning")
            .SupportedSAFTypes.Add("SAFTree")
            ' This is "@SAFShortcut" and not "SAFShortcut", so under the set's case-sensitive
            ' ordinal comparer a check for "SAFShortcut" against this import descriptor finds
            ' nothing. The export descriptors hold the name without "@".
            .SupportedSAFTypes.Add("@SAFShortcut")
            .SupportedSAFTypes.Add("SAFOptionList")
            .SupportedSAFTypes.Add("DRIntrCNCode")
            .SupportedSAFTypes.Add("DRPackage")
            .SupportedSAFTypes.Add("DRPosition")
            .SupportedSAFTypes.Add("DRPositionCat")
            .SupportedSAFTypes.Add("DOPosition")
            .SupportedSAFTypes.Add("GRObjectCatRecord")
            .SupportedSAFTypes.Add("ERPosition")
            .SupportedSAFTypes.Add("ERDocument")
            .SupportedSAFTypes.Add("WREducation")
            .SupportedSAFTypes.Add("ERSanction")
            .SupportedSAFTypes.Add("ERLanguage")
            .SupportedSAFTypes.Add("ERTraining")
            .SupportedSAFTypes.Add("ERDivision")
            .SupportedSAFTypes.Add("ERActivity")
            .SupportedSAFTypes.Add("WRDisability")
            .SupportedSAFTypes.Add("EPPerson")
            .SupportedSAFTypes.Add("WRJob")
            .SupportedSAFTypes.Add("ERJob")
            .SupportedSAFTypes.Add("ERHoliday")
            .SupportedSAFTypes.Add("ERDisability")
            .SupportedSAFTypes.Add("WRPayAccountCat")
            .SupportedSAFTypes.Add("WRPayHoldbackCat")
            .SupportedSAFTypes.Add("GRCPriceList")
            .SupportedSAFTypes.Add("MRRoute")
            .SupportedSAFTypes.Add("MRBOM")
            .SupportedSAFTypes.Add("MRWorkCentre")
            .SupportedSAFTypes.Add("MRCapacity")
            .SupportedSAFTypes.Add("MOOrder")
            .SupportedSAFTypes.Add("MOOperation")
            .SupportedSAFTypes.Add("ERWork")
            .SupportedSAFTypes.Add("EREmploymentAct")
            .SupportedSAFTypes.Add("EREmplType")
            .SupportedSAFTypes.Add("EREmplPlace")
            .SupportedSAFTypes.Add("EREmplFreeze")

            ' This caption mentions ZIP as well as XML, while the plain export caption mentions
            ' only XML. Packed output has its own ZipExport descriptor further down.
            .Description = New Dictionary(Of SAFLanguageEnum, String)
            .Description.Add(1, "SAF data import (XML, ZIP)")
            .Description.Add(4, "SAF andmete import (XML, ZIP)")
            .Description.Add(3, "SAF data import (XML, ZIP)")
        End With
        retData.Add(pluginInfo)
        ' The REV import and REV export descriptors accept the same five document types, so a type
        ' handled in one direction by REV is also handled in the other.
        pluginInfo = New PluginTypeInfoNET
        With pluginInfo
            ' The suffix "XMLImportREV" is the name for which CreatePlugin returns New
            ' XMLImport("REV").
            .ClassName = "SAFImpExpNET.XMLImportREV"
            .ClassToReplace = "SAFImpExpRev.XMLImport"
            .PluginType = SAFPluginTypeEnum.PluginImport
            ' The same five names appear in the plain XML export list but not in the plain XML
            ' import list. For import, these types are therefore advertised only through this REV
            ' descriptor.
            .SupportedSAFTypes = New HashSet(Of String)
            .SupportedSAFTypes.Add("SDInvoice")
            .SupportedSAFTypes.Add("PDInvoice")
            .SupportedSAFTypes.Add("SDConsignmD")
            .SupportedSAFTypes.Add("PDReceiptD")
            .SupportedSAFTypes.Add("SDExpenseD")
            ' This uses the same three language keys as the other descriptors, so a host looking
            ' up a caption by one of these keys finds text for every plugin.
            .Description = New Dictionary(Of SAFLanguageEnum, String)
            .Description.Add(1, "SAF data import (REV.XML)")
            .Description.Add(4, "SAF andmete import (REV.XML)")
            .Description.Add(3, "SAF data import (REV.XML)")
        End With
        retData.Add(pluginInfo)
        ' CreatePlugin builds this plugin for the name "XMLExportREV" as New XMLExport("REV"). Its
        ' replaced class differs from the plain export's replaced class, so each older class maps
        ' to exactly one descriptor here.
        pluginInfo = New PluginTypeInfoNET
        With pluginInfo
            .ClassName = "SAFImpExpNET.XMLExportREV"
            .ClassToReplace = "SAFImpExpRev.XMLExport"
            .PluginType = SAFPluginTypeEnum.PluginExport
            .SupportedSAFTypes = New HashSet(Of String)
            .SupportedSAFTypes.Add("SDInvoice")
            .SupportedSAFTypes.Add("PDInvoice")
            .SupportedSAFTypes.Add("SDConsignmD")
            .SupportedSAFTypes.Add("PDReceiptD")
            .SupportedSAFTypes.Add("SDExpenseD")
            .Description = New Dictionary(Of SAFLanguageEnum, String)
            .Description.Add(1, "SAF data export (REV.XML)")
            .Description.Add(4, "SAF andmete eksport (REV.XML)")
            .Description.Add(3, "SAF data export (REV.XML)")
        End With
        retData.Add(pluginInfo)
        ' CreatePlugin builds this plugin for the name "NumberExport" as New XMLExport("Numeric").
        pluginInfo = New PluginTypeInfoNET
        With pluginInfo
            .ClassName = "SAFImpExpNET.NumberExport"
            .ClassToReplace = "SAFImpExp.NumberExport"
            .PluginType = SAFPluginTypeEnum.PluginExport
            .SupportedSAFTypes = New HashSet(Of String)
            ' GRReport is the only accepted type, so this export is advertised for reports alone,
            ' even though the underlying class also serves the wider plain XML export.
            .SupportedSAFTypes.Add("GRReport")
            .Description = New Dictionary(Of SAFLanguageEnum, String)
            .Description.Add(1, "SAF data export(alternative) (XML)")
            .Description.Add(4, "SAF andmete eksport(alternatiivne) (XML)")
            .Description.Add(3, "SAF data export(alternative) (XML)")
        End With
        retData.Add(pluginInfo)
        ' CreatePlugin builds this plugin for the name "ZipExport" as New XMLExport("Packed"). It
        ' differs from the plain XML export only in mode, ClassName, ClassToReplace and captions.
        pluginInfo = New PluginTypeInfoNET
        With pluginInfo
            .ClassName = "SAFImpExpNET.ZipExport"
            .ClassToReplace = "SAFImpExp.ZipExport"
            .PluginType = SAFPluginTypeEnum.PluginExport
            .SupportedSAFTypes = New HashSet(Of String)
            ' This list repeats the plain XML export list entry for entry, so a type added to one
            ' list and not the other would be offered for XML export but not for packed export, or
            ' the other way round.
            .SupportedSAFTypes.Add("GDocument")
            .SupportedSAFTypes.Add("SDOrder")
            .SupportedSAFTypes.Add("SDConsignmD")
            .SupportedSAFTypes.Add("SDExpenseD")
            .SupportedSAFTypes.Add("SDInvoice")
            .SupportedSAFTypes.Add("PDOrder")
            .SupportedSAFTypes.Add("DDOrder")
            .SupportedSAFTypes.Add("PDReceiptD")
            .SupportedSAFTypes.Add("PDInvoice")
            .SupportedSAFTypes.Add("DDCostInvD")
            .SupportedSAFTypes.Add("DDProduction")
            .SupportedSAFTypes.Add("DDMovement")
            .SupportedSAFTypes.Add("VDBank")
            .SupportedSAFTypes.Add("VDCash")
            .SupportedSAFTypes.Add("VDBalanceDoc")
            .SupportedSAFTypes.Add("BDBookingO")
            .SupportedSAFTypes.Add("GUDocument")
            .SupportedSAFTypes.Add("WDAccount")
            .SupportedSAFTypes.Add("WDHoldback")
            .SupportedSAFTypes.Add("WRHoliday")
            .SupportedSAFTypes.Add("WRPayAccount")
            .SupportedSAFTypes.Add("WRPayHoldback")
            .SupportedSAFTypes.Add("WRPerson")
            .SupportedSAFTypes.Add("WQList")
            .SupportedSAFTypes.Add("WQStatement")
            .SupportedSAFTypes.Add("WRPersonTimeSheet")
            .SupportedSAFTypes.Add("WPPayOut")
            .SupportedSAFTypes.Add("WRFormula")
            .SupportedSAFTypes.Add("GRReport")
            .SupportedSAFTypes.Add("SAFScript")
            .SupportedSAFTypes.Add("SAFMacro")
            .SupportedSAFTypes.Add("BQStatement")
            .SupportedSAFTypes.Add("BQList")
            .SupportedSAFTypes.Add("BQBudget")
            .SupportedSAFTypes.Add("GRArticle")
            .SupportedSAFTypes.Add("GRArticleCat")
            .SupportedSAFTypes.Add("GRArtCompletion")
            .SupportedSAFTypes.Add("GRCompany")
            .SupportedSAFTypes.Add("GRCompContPerson")
            .SupportedSAFTypes.Add("GRCompanyCat")
            .SupportedSAFTypes.Add("GRProject")
            .SupportedSAFTypes.Add("GRProjectCat")
            .SupportedSAFTypes.Add("GRDepartment")
            .SupportedSAFTypes.Add("GRDepartmentCat")
            .SupportedSAFTypes.Add("DRStore")
            .SupportedSAFTypes.Add("DRStoreCat")
            .SupportedSAFTypes.Add("GRBank")
            .SupportedSAFTypes.Add("GRTax")
            .SupportedSAFTypes.Add("GRUnit")
            .SupportedSAFTypes.Add("BRAccount")
            .SupportedSAFTypes.Add("BRAccountCat")
            .SupportedSAFTypes.Add("BRAccountType")
            .SupportedSAFTypes.Add("GRCurrency")
            .SupportedSAFTypes.Add("EREmployee")
            .SupportedSAFTypes.Add("EREmployeeCat")
            .SupportedSAFTypes.Add("GRDocType")
            .SupportedSAFTypes.Add("GRDocSeries")
            .SupportedSAFTypes.Add("GRPriceList")
            .SupportedSAFTypes.Add("GARegister1")
            .SupportedSAFTypes.Add("GARegister1Cat")
            .SupportedSAFTypes.Add("GARegister2")
            .SupportedSAFTypes.Add("GARegister2Cat")
            .SupportedSAFTypes.Add("GARegister3")
            .SupportedSAFTypes.Add("GARegister3Cat")
            .SupportedSAFTypes.Add("GARegister4")
            .SupportedSAFTypes.Add("GARegister4Cat")
            .SupportedSAFTypes.Add("GARegister5")
            .SupportedSAFTypes.Add("GARegister5Cat")
            .SupportedSAFTypes.Add("GBRegister1")
            .SupportedSAFTypes.Add("GBRegister1Cat")
            .SupportedSAFTypes.Add("GBRegister2")
            .SupportedSAFTypes.Add("GBRegister2Cat")
            .SupportedSAFTypes.Add("GBRegister3")
            .SupportedSAFTypes.Add("GBRegister3Cat")
            .SupportedSAFTypes.Add("GBRegister4")
            .SupportedSAFTypes.Add("GBRegister4Cat")
            .SupportedSAFTypes.Add("GBRegister5")
            .SupportedSAFTypes.Add("GBRegister5Cat")
            .SupportedSAFTypes.Add("VRCashDesk")
            .SupportedSAFTypes.Add("GRFilter")
            .SupportedSAFTypes.Add("GRCompanyPriceCat")
            .SupportedSAFTypes.Add("GRArticlePriceCat")
            .SupportedSAFTypes.Add("GRTermPayment")
            .SupportedSAFTypes.Add("DRIntrTermDelivery")
            .SupportedSAFTypes.Add("GRTermDelivery")
            .SupportedSAFTypes.Add("DRIntrCustomsProc")
            .SupportedSAFTypes.Add("DRIntrTransport")
            .SupportedSAFTypes.Add("BQClosingRelation")
            .SupportedSAFTypes.Add("BBooking")
            .SupportedSAFTypes.Add("SAFLog")
            .SupportedSAFTypes.Add("WROECD")
            .SupportedSAFTypes.Add("WRIncome")
            .SupportedSAFTypes.Add("BRPeriod")
            .SupportedSAFTypes.Add("BRPeriodBeginning")
            .SupportedSAFTypes.Add("SAFTree")
            .SupportedSAFTypes.Add("SAFShortcut")
            .SupportedSAFTypes.Add("SAFOptionList")
            .SupportedSAFTypes.Add("DRIntrCNCode")
            .SupportedSAFTypes.Add("DRPackage")
            .SupportedSAFTypes.Add("DRPosition")
            .SupportedSAFTypes.Add("DRPositionCat")
            .SupportedSAFTypes.Add("DOPosition")
            .SupportedSAFTypes.Add("GRObjectCatRecord")
            .SupportedSAFTypes.Add("GRObjectCat")
            .SupportedSAFTypes.Add("GDContract")
            .SupportedSAFTypes.Add("GDContractRecord")
            .SupportedSAFTypes.Add("ERPosition")
            .SupportedSAFTypes.Add("ERDocument")
            .SupportedSAFTypes.Add("WREducation")
            .SupportedSAFTypes.Add("ERSanction")
            .SupportedSAFTypes.Add("ERLanguage")
            .SupportedSAFTypes.Add("ERTraining")
            .SupportedSAFTypes.Add("ERDivision")
            .SupportedSAFTypes.Add("ERActivity")
            .SupportedSAFTypes.Add("WRDisability")
            .SupportedSAFTypes.Add("EPPerson")
            .SupportedSAFTypes.Add("WRJob")
            .SupportedSAFTypes.Add("ERJob")
            .SupportedSAFTypes.Add("ERHoliday")
            .SupportedSAFTypes.Add("ERDisability")
            .SupportedSAFTypes.Add("WRPayAccountCat")
            .SupportedSAFTypes.Add("WRPayHoldbackCat")
            .SupportedSAFTypes.Add("GRCPriceList")
            .SupportedSAFTypes.Add("MRRoute")
            .SupportedSAFTypes.Add("MRBOM")
            .SupportedSAFTypes.Add("MRWorkCentre")
            .SupportedSAFTypes.Add("MRCapacity")
            .SupportedSAFTypes.Add("MOOrder")
            .SupportedSAFTypes.Add("MOOperation")
            .SupportedSAFTypes.Add("ERWork")
            .SupportedSAFTypes.Add("EREmploymentAct")
            .SupportedSAFTypes.Add("EREmplType")
            .SupportedSAFTypes.Add("EREmplPlace")
            .SupportedSAFTypes.Add("EREmplFreeze")

            ' The captions follow the same three-key pattern, with keys 1 and 3 holding identical
            ' English text.
            .Description = New Dictionary(Of SAFLanguageEnum, String)
            .Description.Add(1, "SAF data export(packed) (ZIP)")
            .Description.Add(4, "SAF andmete eksport(pakitud) (ZIP)")
            .Description.Add(3, "SAF data export(packed) (ZIP)")
        End With
        retData.Add(pluginInfo)
        ' Returns the set holding all six descriptors. The caller receives the only reference to
        ' this set and to the descriptor objects inside it.
        Return retData
    End Function
End Class
