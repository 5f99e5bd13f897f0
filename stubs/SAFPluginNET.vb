' Stand-in for the host's plug-in contract (Mellaria.SAF.SAFPluginNET), which cannot be had here:
' the interfaces that the host loads a plug-in and drives its modules through, and the type info
' class that DefaultPlugin fills.
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib

Namespace Mellaria.SAF.SAFPluginNET

    Public Interface ISAFImportExportNET
        WriteOnly Property Callback As ISAFCallback
        Property Properties As ISAFParams
        Function ExportData(ByVal SAFObject As ISAFObject, ByVal Selection As Object, ByVal FileName As String) As Object
        Function SetOptions(ByVal SAFObject As ISAFObject, ByVal Selection As Object) As Boolean
        Property IsNETPlugin As Boolean
        ReadOnly Property ImportFileMask As String
        Function ImportData(ByVal SAFConnect As ISAFConnect, ByVal FileName As String) As Object
        Property Mode As String
    End Interface

    Public Interface ISAFPluginNET
        Function CreatePlugin(Name As String, Optional Language As SAFLanguageEnum = SAFLanguageEnum.SAFEstLang) As ISAFImportExportNET
        Function PluginTypes() As HashSet(Of IPluginTypeInfoNET)
    End Interface

    Public Interface IPluginTypeInfoNET
        Property ClassName As String
        Property ClassToReplace As String
        Property PluginType As SAFPluginTypeEnum
        Property SupportedSAFTypes As HashSet(Of String)
        Property Description As Dictionary(Of SAFLanguageEnum, String)
    End Interface

    Public Class PluginTypeInfoNET
        Implements IPluginTypeInfoNET
        Public Property ClassName As String Implements IPluginTypeInfoNET.ClassName
        Public Property ClassToReplace As String Implements IPluginTypeInfoNET.ClassToReplace
        Public Property PluginType As SAFPluginTypeEnum Implements IPluginTypeInfoNET.PluginType
        Public Property SupportedSAFTypes As HashSet(Of String) Implements IPluginTypeInfoNET.SupportedSAFTypes
        Public Property Description As Dictionary(Of SAFLanguageEnum, String) Implements IPluginTypeInfoNET.Description
    End Class

End Namespace
