Imports Mellaria.SAF.SAFPluginNET
Imports Mellaria.SAF.SAFTypeLibNET

Public Class PluginTests

    <Fact>
    Public Sub ListsSixModulesAndCreatesEachByName()
        Dim plugin As ISAFPluginNET = New DefaultPlugin()
        ' ToDictionary throws on a repeated ClassName, so each listed name must be unique.
        Dim types = plugin.PluginTypes().ToDictionary(Function(t) t.ClassName, Function(t) t.PluginType)
        Assert.Equal(6, types.Count)
        Assert.Equal(SAFPluginTypeEnum.PluginExport, types("SAFImpExpNet.XMLExport"))
        Assert.Equal(SAFPluginTypeEnum.PluginImport, types("SAFImpExpNET.XMLImport"))
        ' Mixed casing here expects CreatePlugin to ignore case, whereas the dictionary lookups
        ' above match ClassName exactly.
        For Each name In {"xmlexport", "XMLExportREV", "XMLIMPORT", "XMLImportREV", "NumberExport", "zipexport"}
            Assert.NotNull(plugin.CreatePlugin(name))
        Next
        ' The REV name yields the XMLImport class itself.
        Assert.IsType(Of XMLImport)(plugin.CreatePlugin("XMLImportREV"))
        Assert.Null(plugin.CreatePlugin("CsvExport"))
    End Sub

End Class
