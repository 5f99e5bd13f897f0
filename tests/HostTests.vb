Imports Mellaria.SAF.SAFHost
Imports Mellaria.SAF.SAFPluginNET
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions

''' <summary>The plug-in driven as the host drives it, on two databases of the host stand-in.</summary>
Public Class HostTests

    <Fact>
    Public Sub ExportedArticlesAreImportedWithTheirLinksOnce()
        ' A fresh folder for each run, removed in Finally even when an assertion fails.
        Dim dir = Path.Combine(Path.GetTempPath(), "HostTests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Try
            Using one As New SAFServer(Path.Combine(dir, "one.db")), two As New SAFServer(Path.Combine(dir, "two.db"))
                ' The plug-in is driven through ISAFPluginNET alone, with none of the tests' own
                ' host helpers.
                Dim plugin As ISAFPluginNET = New DefaultPlugin()
                ' The host hands the plug-in Windows paths.
                Dim file = Path.Combine(dir, "articles.xml").Replace("/"c, "\"c)

                ' Hammer (unit PCS, category TOOLS) and nails (unit KG, categories BUILD and TOOLS).
                Dim export = plugin.CreatePlugin("XMLExport")
                Dim articles = one.InitObject("GRArticle", "", "", "", SAFRecordSetType.srOpen)
                ' SetOptions must return True before ExportData, and both get the same ID array,
                ' as from the host.
                Assert.True(export.SetOptions(articles, New Integer() {1, 2}))
                export.ExportData(articles, New Integer() {1, 2}, file)
                For Each table In {"GRArticle", "GRUnit", "GRArticleCat", "GRArticleCatRel"}
                    ' The table name is the assertion message, so a failure shows which file is
                    ' missing.
                    Assert.True(IO.File.Exists(Path.Combine(dir, "articles.xml.files", table & ".xml")), table)
                Next

                ' The second database lacks the two articles, their category rows, unit KG and category BUILD.
                two.SAFConnect.ExecuteSQL("DELETE FROM GRArticleCatRel WHERE IDGRArticle IN (1,2); DELETE FROM GRArticle WHERE ID IN (1,2);" &
                                          " DELETE FROM GRUnit WHERE ID=2; DELETE FROM GRArticleCat WHERE ID=2", SQLExecuteEnum.saoSQLDirect)
                ' ImportData returns an Object; CObj(True) makes the comparison one of boxed
                ' Booleans.
                Assert.Equal(CObj(True), Import(plugin, two, file, ""))

                Dim nails = two.InitObject("GRArticle", "", "DXCode='ART-NAILS'", "", SAFRecordSetType.srOpen)
                Assert.Equal(1, nails.Count)
                ' The nails get a new ID rather than their old 2, and their unit KG a new one too;
                ' links are resolved by DXCode, not by the exported IDs.
                Assert.NotEqual(2, CInt(nails.Field("ID")))
                Assert.NotEqual(2, CInt(nails.Field("IDGRUnit")))
                Assert.Equal("UNIT-KG", nails.Field("GRUnit.DXCode"))
                ' Both relation rows are rebuilt, pointing at the category BUILD that was made
                ' again and the TOOLS that remained.
                Assert.Equal({"CAT-BUILD", "CAT-TOOLS"}, Codes(CType(nails.Field("GRArticleCatRel"), ISAFObject), "GRArticleCat.DXCode"))
                Assert.Equal("UNIT-PCS", two.InitObject("GRArticle", "", "DXCode='ART-HAMMER'", "", SAFRecordSetType.srOpen).Field("GRUnit.DXCode"))
                Dim before = Counts(two)
                ' Articles, units, categories and relation rows, in the order Counts reads them.
                Assert.Equal({4, 3, 3, 4}, before)

                ' Again, with the default selection (missing or newer) and with every record: found, not duplicated.
                Import(plugin, two, file, "")
                ' Same counts: existing records are found by code and not added again.
                Assert.Equal(before, Counts(two))
                Import(plugin, two, file, "All")
                Assert.Equal(before, Counts(two))
                Assert.Equal({"CAT-BUILD", "CAT-TOOLS"}, Codes(CType(two.InitObject("GRArticle", "", "DXCode='ART-NAILS'", "", SAFRecordSetType.srOpen).Field("GRArticleCatRel"), ISAFObject), "GRArticleCat.DXCode"))
            End Using
        Finally
            Directory.Delete(dir, True)
        End Try
    End Sub

    ''' <summary>
    ''' NoUI=1 keeps the import from asking; a non-empty articles value sets the GRArticle type's
    ''' Import property, and an empty one leaves its default.
    ''' </summary>
    Private Shared Function Import(plugin As ISAFPluginNET, server As ISAFServer, file As String, articles As String) As Object
        Dim xmlImport = plugin.CreatePlugin("XMLImport")
        ParamsValue(xmlImport.Properties, "NoUI") = 1
        If articles <> "" Then ParamsValue(xmlImport.Properties, "GRArticle", "Import") = articles
        Return xmlImport.ImportData(server.SAFConnect, file)
    End Function

    Private Shared Function Counts(server As ISAFServer) As Integer()
        ' The order matches the array compared against in the test.
        Return {"GRArticle", "GRUnit", "GRArticleCat", "GRArticleCatRel"}.Select(Function(t) server.InitObject(t, "", "", "", SAFRecordSetType.srOpen).Count).ToArray()
    End Function

    Private Shared Function Codes(records As ISAFObject, field As String) As String()
        Dim result As New List(Of String)
        ' FirstRec first, since the cursor of the record set it is handed need not be at the
        ' start.
        records.FirstRec()
        While Not records.EOF
            result.Add(CStr(records.Field(field)))
            records.NextRec()
        End While
        result.Sort(StringComparer.Ordinal)
        Return result.ToArray()
    End Function

End Class
