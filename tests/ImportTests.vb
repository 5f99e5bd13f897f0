Imports System.Windows.Forms
Imports Mellaria.SAF.SAFHost
Imports Mellaria.SAF.SAFPluginNET
Imports Mellaria.SAF.SAFTypeLibNET

''' <summary>
''' The import jobs through the plug-in as the host reaches it: input made by exporting from the
''' sample database "one" with the plug-in, imported into "two" after records were deleted there.
''' Messages come in Estonian, the language CreatePlugin sets by default.
''' </summary>
Public Class ImportTests
    Implements IDisposable

    Private ReadOnly H As New TestHost()
    Private ReadOnly One As SAFServer = H.Server("one")
    Private ReadOnly Two As SAFServer = H.Server("two")

    Public Sub Dispose() Implements IDisposable.Dispose
        H.Dispose()
    End Sub

    Private Shared Sub Sql(server As ISAFServer, text As String)
        server.SAFConnect.ExecuteSQL(text, SQLExecuteEnum.saoSQLDirect)
    End Sub

    ''' <summary>The rows of a query, each as its values joined with "|".</summary>
    Private Shared Function Rows(server As ISAFServer, query As String) As String()
        Dim r = server.InitObject(query, "", "", "", SAFRecordSetType.srOpen)
        Dim result As New List(Of String)
        While Not r.EOF
            Dim values As New List(Of String)
            For Each f As ISAFField In r.Fields
                values.Add(Convert.ToString(r.Field(f.Name)))
            Next
            result.Add(String.Join("|", values))
            r.NextRec()
        End While
        Return result.ToArray()
    End Function

    Private Function LastMessage() As String
        Return H.Callback.Messages.Last()
    End Function

    <Fact>
    Public Sub ZipExportIsImportedFromTheArchive()
        H.Export(One, "ZipExport", "GRCompany", {1, 2, 3}, H.WinPath("companies"))
        Sql(Two, "DELETE FROM GRCompany WHERE ID IN (1,3)")
        Assert.Equal(CObj(True), H.Import(Two, "XMLImport", H.WinPath("companies.zip"), "NoUI=1"))
        Assert.Equal({"COMP-ACME|Acme Ltd", "COMP-BETA|Beta Traders", "COMP-OWN|Our Company"}, Rows(Two, "SELECT DXCode, Name FROM GRCompany ORDER BY DXCode"))
        Assert.Equal("Andmete import lõppes edukalt", LastMessage())
        ' The archive was extracted beside it into a temporary folder, which is gone again.
        Assert.Empty(Directory.GetDirectories(H.Folder))
    End Sub

    <Fact>
    Public Sub ArchiveWithAnEntryOutsideItsFolderIsRefused()
        H.Export(One, "ZipExport", "GRCompany", {1, 2, 3}, H.WinPath("companies"))
        Using zip = Ionic.Zip.ZipFile.Read(Path.Combine(H.Folder, "companies.zip"))
            zip.AddEntry("../evil.txt", "outside")
            zip.Save(Path.Combine(H.Folder, "evil.zip"))
        End Using
        Sql(Two, "DELETE FROM GRCompany WHERE ID IN (1,3)")
        Assert.Null(H.Import(Two, "XMLImport", H.WinPath("evil.zip"), "NoUI=1"))
        Assert.Equal("Vale zip fail.", LastMessage())
        Assert.Equal({"COMP-OWN"}, Rows(Two, "SELECT DXCode FROM GRCompany"))
        Assert.False(File.Exists(Path.Combine(H.Folder, "evil.txt")))
        Assert.Empty(Directory.GetDirectories(H.Folder))
    End Sub

    ''' <summary>
    ''' The options dialog (frmImpOptions) opens for statements even in NoUI mode: frmImpList's OK
    ''' shows it modally. The test answers it, renaming the first statement in its grid. A name
    ''' that the table cannot hold, or a table without one of the dialog's fields, cancels the
    ''' import; with nothing selected the dialog is empty and the import goes on.
    ''' </summary>
    <Fact>
    Public Sub StatementsAreImportedWithTheirAccountCategoriesThroughTheOptionsDialog()
        ' EQUITY is in no statement: only the categories imported first bring it.
        Sql(One, "INSERT INTO BRAccountCat (ID, Code, Name, DXCode) VALUES (4, 'EQUITY', 'Equity', 'ACC-EQUITY')")
        H.Export(One, "XMLExport", "BQStatement", {1, 2}, H.WinPath("statements.xml"))
        Sql(One, "INSERT INTO SAFUserOption (IDSAFUser, Category, Name, OptValue) VALUES (0, 'XMLExportExclusion', 'BQStatement.Code', '1')")
        H.Export(One, "XMLExport", "BQStatement", {1, 2}, H.WinPath("nocode.xml"))
        Sql(Two, "DELETE FROM BQStatementRow; DELETE FROM BQStatement; DELETE FROM BRAccountCat WHERE ID=1")
        Dim dialogs As New List(Of String)
        Dim newName As String = Nothing
        Using timer As New Timer With {.Interval = 50}
            AddHandler timer.Tick,
                Sub()
                    Dim options = Application.OpenForms.OfType(Of frmImpOptions)().FirstOrDefault()
                    If options Is Nothing OrElse Not options.Visible Then Return
                    dialogs.Add(options.Text)
                    If newName IsNot Nothing Then options.dgrImpRecords.Array.Value(0, 3) = newName
                    options.cmdOK.PerformClick()
                End Sub
            timer.Start()
            newName = New String("x"c, 61)
            Assert.Null(H.Import(Two, "XMLImport", H.WinPath("statements.xml"), "NoUI=1"))
            newName = Nothing
            Assert.Null(H.Import(Two, "XMLImport", H.WinPath("nocode.xml"), "NoUI=1"))
            Assert.Empty(Rows(Two, "SELECT ID FROM BQStatement"))
            newName = "Balance (edited)"
            Assert.Equal(CObj(True), H.Import(Two, "XMLImport", H.WinPath("statements.xml"), "NoUI=1"))
            newName = Nothing
            Assert.Equal(CObj(True), H.Import(Two, "XMLImport", H.WinPath("statements.xml"), "NoUI=1"))
        End Using
        ' The dialog without the Code field closed itself.
        Assert.Equal({"Import - Statements", "Import - Statements", "Import - Statements"}, dialogs)
        Assert.Equal({"STM-BAL|Balance (edited)", "STM-PL|Profit and loss"}, Rows(Two, "SELECT DXCode, Name FROM BQStatement ORDER BY DXCode"))
        ' ASSETS came back under a new ID, and the statement's row points at it.
        Assert.Equal({"ACC-ASSETS|4", "ACC-EQUITY|5", "ACC-INCOME|3", "ACC-LIAB|2"}, Rows(Two, "SELECT DXCode, ID FROM BRAccountCat ORDER BY DXCode"))
        Assert.Equal({"Total assets|ACC-ASSETS|4", "Total liabilities|ACC-LIAB|2", "Revenue|ACC-INCOME|3"},
                     Rows(Two, "SELECT R.Name, C.DXCode, C.ID FROM BQStatementRow R JOIN BRAccountCat C ON C.ID=R.IDBRAccountCat ORDER BY R.ID"))
    End Sub

    <Fact>
    Public Sub RecordErrorsAreCollectedIntoTheLogFile()
        H.Export(One, "XMLExport", "GRCompany", {1, 2, 3}, H.WinPath("companies.xml"))
        ' In two, company OWN takes ACME's code, which is made unique there.
        Sql(Two, "DELETE FROM GRCompany WHERE ID IN (1,3); UPDATE GRCompany SET Code='ACME' WHERE ID=2; CREATE UNIQUE INDEX UCode ON GRCompany(Code)")
        Dim log = Path.Combine(H.Folder, "import.log")
        File.WriteAllText(log, "earlier")
        Dim logFile = "General.LogFile=" & H.WinPath("import.log")
        Assert.Null(H.Import(Two, "XMLImport", H.WinPath("companies.xml"), "NoUI=1", logFile))
        ' ACME fails, BETA after it is still imported; the log is appended to; no message but the export's.
        Assert.Equal({"COMP-BETA", "COMP-OWN"}, Rows(Two, "SELECT DXCode FROM GRCompany ORDER BY DXCode"))
        Dim text = File.ReadAllText(log)
        Assert.StartsWith("earlier" & vbCrLf & "****** Errors ", text)
        Assert.Contains(vbCrLf & "Companies - The value must be unique: ", text)
        Assert.Contains(vbTab & "(Master: GRCompany  : COMP-ACME) [GRCompany" & vbTab & " DXCode: COMP-ACME]" & vbCrLf, text)
        Assert.Single(H.Callback.Messages)

        ' When registers are updated from XML and the clashing record's code differs from its
        ' export code, the import of the type stops there: BETA is not reached.
        Sql(Two, "DELETE FROM GRCompany WHERE ID=3; UPDATE SAFUserOption SET OptValue='1' WHERE Name='UpdateRegisterXML'")
        Assert.Null(H.Import(Two, "XMLImport", H.WinPath("companies.xml"), "NoUI=1", logFile))
        Assert.Equal({"COMP-OWN"}, Rows(Two, "SELECT DXCode FROM GRCompany"))
        Assert.Contains("Code and export code differ; the import was stopped." & vbCrLf & "Companies - The value must be unique: ", File.ReadAllText(log).Substring(text.Length))
    End Sub

    <Fact>
    Public Sub DocumentsAndReverseDocumentsAreRefusedByTheLicence()
        H.Export(One, "XMLExport", "SDInvoice", {1, 2}, H.WinPath("invoices.xml"))
        H.Export(One, "XMLExportREV", "SDInvoice", {1, 2}, H.WinPath("invoices"))
        Assert.True(File.Exists(Path.Combine(H.Folder, "invoices.rev.xml")))
        Sql(Two, "DELETE FROM SDInvoiceRow; DELETE FROM SDInvoice; DELETE FROM GDocument; DELETE FROM GRCompany WHERE ID=3; DELETE FROM GRArticle WHERE ID=4")
        Dim tables = {"GDocument", "SDInvoice", "SDInvoiceRow", "GRCompany", "GRArticle", "GRUnit", "EREmployee"}
        Dim before = tables.Select(Function(t) Rows(Two, "SELECT COUNT(*) FROM " & t)(0)).ToArray()
        For Each job In {("XMLImport", "invoices.xml"), ("XMLImportREV", "invoices.rev.xml")}
            Assert.Null(H.Import(Two, job.Item1, H.WinPath(job.Item2), "NoUI=1"))
            Assert.Equal("Your licence does not allow importing documents.", LastMessage())
            Assert.Equal(before, tables.Select(Function(t) Rows(Two, "SELECT COUNT(*) FROM " & t)(0)).ToArray())
        Next
    End Sub

    <Fact>
    Public Sub TreeIsImportedAsACopy()
        H.Export(One, "XMLExport", "SAFTree", {1}, H.WinPath("tree.xml"))
        Assert.Equal(CObj(True), H.Import(Two, "XMLImport", H.WinPath("tree.xml"), "NoUI=1"))
        ' The originals stay; the copy has new indexes and its own folders and shortcuts.
        Assert.Equal({"1||Main|{A0000000-0000-0000-0000-000000000001}", "2|1|Registers|{A0000000-0000-0000-0000-000000000002}", "3|1|Documents|{A0000000-0000-0000-0000-000000000003}"},
                     Rows(Two, "SELECT ID, IDSAFTree, Name, SAFIndex FROM SAFTree WHERE ID<=3"))
        Assert.Equal({"4|0|Main", "5|4|Registers", "6|4|Documents"}, Rows(Two, "SELECT ID, IDSAFTree, Name FROM SAFTree WHERE ID>3"))
        Assert.Equal(6, Rows(Two, "SELECT DISTINCT SAFIndex FROM SAFTree").Length)
        Assert.Equal({"3|5|Articles|GRArticle", "4|6|Invoices|SDInvoice"}, Rows(Two, "SELECT ID, IDSAFTree, Name, SAFType FROM SAFShortcut WHERE ID>2"))
        Assert.Equal(4, Rows(Two, "SELECT DISTINCT SAFIndex FROM SAFShortcut").Length)
        ' The user gets rights on the new folders.
        Assert.Equal({"4", "5", "6"}, Rows(Two, "SELECT IDSAFTree FROM SAFUTrees WHERE IDSAFTree>3 AND IDSAFUser=1 ORDER BY IDSAFTree"))
    End Sub

    <Fact>
    Public Sub ShortcutModeRestoresShortcutsAndRefusesAnyOtherMaster()
        ' Units has no saved user settings; the filter line of its comment is its last line.
        Sql(One, "INSERT INTO SAFShortcut (ID,IDSAFTree,Name,SAFIndex,SAFType,Comments) VALUES (3,2,'Units','{B0000000-0000-0000-0000-000000000003}','GRUnit','Unit list' || char(13,10) || 'Kg only (filter)')")
        H.Export(One, "XMLExport", "SAFShortcut", {1, 2, 3}, H.WinPath("shortcuts.xml"))
        H.Export(One, "XMLExport", "SAFTree", {2}, H.WinPath("tree.xml"))
        Sql(Two, "DELETE FROM SAFUDefault; DELETE FROM SAFShortcut")
        Dim import = H.Create("XMLImport", "NoUI=1")
        import.Mode = "SAFShortcut"
        Assert.Equal(CObj(True), import.ImportData(Two.SAFConnect, H.WinPath("shortcuts.xml")))
        ' The same indexes, in their folders, with the user's layout.
        Assert.Equal({"2|Articles|{B0000000-0000-0000-0000-000000000001}", "3|Invoices|{B0000000-0000-0000-0000-000000000002}", "2|Units|{B0000000-0000-0000-0000-000000000003}"},
                     Rows(Two, "SELECT IDSAFTree, Name, SAFIndex FROM SAFShortcut ORDER BY Name"))
        ' The comments lose their filter lines.
        Assert.Equal({"All articles", "Sales invoices" & vbCr, "Unit list" & vbCr}, Rows(Two, "SELECT Comments FROM SAFShortcut ORDER BY Name"))
        Assert.Equal({"Articles|1|10|10|640|480|My articles|Grid", "Invoices|1|20|20|800|600||List", "Units|1|0|0|0|0||"},
                     Rows(Two, "SELECT S.Name, IDSAFUser, XLeft, XTop, Width, Height, D.Comments, Layout FROM SAFUDefault D JOIN SAFShortcut S ON S.ID=D.IDSAFShortcut ORDER BY S.Name"))

        import = H.Create("XMLImport", "NoUI=1")
        import.Mode = "SAFShortcut"
        Assert.Null(import.ImportData(Two.SAFConnect, H.WinPath("tree.xml")))
        Assert.Equal("Vigane xml failistruktuur. Andmed peavad olema eksporditud viidete loendist või üksikust viitest", LastMessage())
        Assert.Equal(3, Rows(Two, "SELECT ID FROM SAFTree").Length)
    End Sub

    <Fact>
    Public Sub PayrollPersonsBringTheirTablesFirstAndHoldbacksAfter()
        H.Export(One, "XMLExport", "WRPerson", {1, 2}, H.WinPath("persons.xml"))
        Sql(Two, "DELETE FROM WRPerson; DELETE FROM WQList; DELETE FROM WRFormula; DELETE FROM WRHoliday; DELETE FROM WRPayAccount; DELETE FROM WRPayHoldback; DELETE FROM WRPayHoldbackRel")
        Assert.Equal(CObj(True), H.Import(Two, "XMLImport", H.WinPath("persons.xml"), "NoUI=1"))
        Assert.Equal({"PERSON-1|WQL-FULL", "PERSON-2|WQL-PART"}, Rows(Two, "SELECT P.DXCode, L.DXCode AS List FROM WRPerson P JOIN WQList L ON L.ID=P.IDWQList ORDER BY P.DXCode"))
        Assert.Equal({"HOL-IND|2024-02-24", "HOL-NY|2024-01-01"}, Rows(Two, "SELECT DXCode, date(HolidayDate) FROM WRHoliday ORDER BY DXCode"))
        Assert.Equal({"FRM-BASE", "FRM-BONUS"}, Rows(Two, "SELECT DXCode FROM WRFormula ORDER BY DXCode"))
        Assert.Equal({"HB-PEN|PAY-SAL|FRM-BASE", "HB-TAX|PAY-BON|FRM-BONUS", "HB-TAX|PAY-SAL|FRM-BASE"},
                     Rows(Two, "SELECT H.DXCode, A.DXCode AS Acc, F.DXCode AS Frm FROM WRPayHoldbackRel R JOIN WRPayHoldback H ON H.ID=R.IDWRPayHoldback" &
                               " JOIN WRPayAccount A ON A.ID=R.IDWRPayAccount JOIN WRFormula F ON F.ID=A.IDWRFormula ORDER BY 1, 2"))
    End Sub

    ''' <summary>A table file as the export writes it: the given columns (name, type) and rows.</summary>
    Private Shared Sub SaveTable(file As String, columns As (String, ADODB.DataTypeEnum)(), ParamArray rows As Object()())
        Dim rs As New ADODB.Recordset
        For Each c In columns
            rs.Fields.Append(c.Item1, c.Item2, If(c.Item2 = ADODB.DataTypeEnum.adVarWChar, 255, 0))
        Next
        rs.Open()
        For Each r In rows
            rs.AddNew()
            For i = 0 To r.Length - 1
                rs.Fields(columns(i).Item1).Value = r(i)
            Next
            rs.Update()
        Next
        rs.Save(file, ADODB.PersistFormatEnum.adPersistXML)
    End Sub

    <Fact>
    Public Sub MasterFileIsReadRelativeToItsFolderAndOnlyInsideIt()
        ' Exported into one folder, imported after the folder was moved.
        Directory.CreateDirectory(Path.Combine(H.Folder, "export"))
        H.Export(One, "XMLExport", "GRCompany", {1, 3}, H.WinPath("export", "companies.xml"))
        Directory.Move(Path.Combine(H.Folder, "export"), Path.Combine(H.Folder, "moved"))
        Sql(Two, "DELETE FROM GRCompany WHERE ID IN (1,3)")
        Assert.Equal(CObj(True), H.Import(Two, "XMLImport", H.WinPath("moved", "companies.xml"), "NoUI=1"))
        Assert.Equal({"COMP-ACME", "COMP-BETA", "COMP-OWN"}, Rows(Two, "SELECT DXCode FROM GRCompany ORDER BY DXCode"))

        ' A table in a sibling folder whose name starts with the master's folder name is outside.
        Sql(Two, "DELETE FROM GRCompany WHERE ID<>2")
        Directory.CreateDirectory(Path.Combine(H.Folder, "moved2"))
        File.Copy(Path.Combine(H.Folder, "moved", "companies.xml.files", "GRCompany.xml"), Path.Combine(H.Folder, "moved2", "GRCompany.xml"))
        Dim index As New ADOMaster With {.MasterPath = H.WinPath("moved") & "\"}
        Assert.True(index.RegisterTable("GRCompany", 2, "..\moved2\GRCompany.xml", True, False))
        index.XMLSave(H.WinPath("moved", "sibling.xml"))
        Assert.Null(H.Import(Two, "XMLImport", H.WinPath("moved", "sibling.xml"), "NoUI=1"))
        Assert.Equal("Viga impordil - katkestatud", LastMessage())

        ' An index without its PATH column is not a master file.
        SaveTable(Path.Combine(H.Folder, "moved", "nopath.xml"), {("SAFTYPE", ADODB.DataTypeEnum.adVarWChar), ("MASTER", ADODB.DataTypeEnum.adBoolean), ("DOCMASTER", ADODB.DataTypeEnum.adBoolean)}, {"GRCompany", True, False})
        Assert.Null(H.Import(Two, "XMLImport", H.WinPath("moved", "nopath.xml"), "NoUI=1"))
        Assert.StartsWith("Vigane xml failistruktuur." & vbCrLf, LastMessage())
        Assert.Equal({"COMP-OWN"}, Rows(Two, "SELECT DXCode FROM GRCompany"))
    End Sub

    ''' <summary>
    ''' Each mode selects the records of a state: ACME is missing in two, OWN is newer in the file,
    ''' BETA the same, DELTA older. The selected ones get back their names.
    ''' </summary>
    <Theory>
    <InlineData("All", "COMP-ACME,COMP-BETA,COMP-DELTA,COMP-OWN")>
    <InlineData("Existing", "COMP-BETA,COMP-DELTA,COMP-OWN")>
    <InlineData("Missing", "COMP-ACME")>
    <InlineData("Newer", "COMP-OWN")>
    <InlineData("Same", "COMP-BETA")>
    <InlineData("Older", "COMP-DELTA")>
    <InlineData("", "COMP-ACME,COMP-OWN")>
    Public Sub ImportModeSelectsTheRecordsOfItsState(mode As String, imported As String)
        Dim delta = "INSERT INTO GRCompany (ID, Code, Name, DXCode, TS) VALUES (4, 'DELTA', 'Delta', 'COMP-DELTA', '2024-01-12 08:00:00')"
        Sql(One, delta)
        H.Export(One, "XMLExport", "GRCompany", {1, 2, 3, 4}, H.WinPath("companies.xml"))
        Sql(Two, delta & "; DELETE FROM GRCompany WHERE ID=1; UPDATE GRCompany SET Name='stale';" &
                 " UPDATE GRCompany SET TS='2020-01-01 00:00:00' WHERE ID=2; UPDATE GRCompany SET TS='2030-01-01 00:00:00' WHERE ID=4")
        H.Import(Two, "XMLImport", H.WinPath("companies.xml"), "NoUI=1", "GRCompany.Import=" & mode)
        Assert.Equal(imported, String.Join(",", Rows(Two, "SELECT DXCode FROM GRCompany WHERE Name<>'stale' ORDER BY DXCode")))
    End Sub

    <Fact>
    Public Sub ScanExistingFindsTheRecordsOfEveryCodeAcrossBatches()
        ' 1000 codes of 40 characters: more than one batch of 30000 characters. Every other one is
        ' in the database, with one that holds a quote.
        Dim codes = Enumerable.Range(1, 1000).Select(Function(i) If(i = 500, "O'HARA", "SCAN-" & i.ToString("0000")).PadRight(40, "x"c)).ToArray()
        For i = 2 To 1000 Step 2
            Sql(Two, "INSERT INTO GRCompany (ID, Code, DXCode) VALUES (" & (1000 + i) & ", 'S', '" & codes(i - 1).Replace("'", "''") & "')")
        Next
        Dim file = Path.Combine(H.Folder, "GRCompany.xml")
        SaveTable(file, {("_ID", ADODB.DataTypeEnum.adInteger), ("DXCode", ADODB.DataTypeEnum.adVarWChar)}, codes.Select(Function(c) New Object() {7, c}).ToArray())
        mdlGlobal.g_SAFServer = Two
        mdlGlobal.g_ADOProxies = New Dictionary(Of String, ADOProxy)(StringComparer.OrdinalIgnoreCase)
        Dim proxy = mdlGlobal.GetADOProxy("GRCompany")
        proxy.XMLLoad(file)
        Assert.True(proxy.ScanExisting("GRCompany", True))
        Dim rs = proxy.GetADOSet()
        rs.MoveFirst()
        For i = 1 To 1000
            Assert.Equal(codes(i - 1), rs.Fields("DXCode").Value)
            Assert.Equal(If(i Mod 2 = 0, 1000 + i, 0), rs.Fields("_ID").Value)
            rs.MoveNext()
        Next

        ' A type outside the lists is matched by its SAFIndex column.
        file = Path.Combine(H.Folder, "SAFMOption.xml")
        SaveTable(file, {("_ID", ADODB.DataTypeEnum.adInteger), ("SAFIndex", ADODB.DataTypeEnum.adVarWChar)}, {7, "{6B29FC40-CA47-1067-B31D-00DD010662DA}"}, {7, "{00000000-0000-0000-0000-000000000000}"})
        proxy = mdlGlobal.GetADOProxy("SAFMOption")
        proxy.XMLLoad(file)
        Assert.True(proxy.ScanExisting("SAFMOption", True))
        rs = proxy.GetADOSet()
        rs.MoveFirst()
        Assert.Equal(1, rs.Fields("_ID").Value)
        rs.MoveNext()
        Assert.Equal(0, rs.Fields("_ID").Value)
        mdlGlobal.g_SAFServer = Nothing
    End Sub

    ''' <summary>
    ''' The selection window (without NoUI) shows a report's database save date only for a report
    ''' that the database has. Cancel ends the import.
    ''' </summary>
    <Fact>
    Public Sub TheReportListShowsTheDatabaseSaveDateOfEachReportsOwnRecord()
        H.Export(One, "XMLExport", "GRReport", {1, 2}, H.WinPath("rep.xml"))
        Sql(Two, "DELETE FROM GRReport WHERE ID=2")
        Dim listed As New List(Of String)
        Using timer As New Timer With {.Interval = 50}
            AddHandler timer.Tick,
                Sub()
                    Dim list = Application.OpenForms.OfType(Of frmImpList)().FirstOrDefault()
                    If list Is Nothing OrElse Not list.Visible OrElse listed.Count > 0 Then Return
                    Dim saveDate = list.lvwImpList.Columns("SaveDate").Index
                    For Each item As ListViewItem In list.lvwImpList.Items
                        listed.Add(item.Text & "|" & item.SubItems(saveDate).Text)
                    Next
                    list.cmdCancel.PerformClick()
                End Sub
            timer.Start()
            Assert.Null(H.Import(Two, "XMLImport", H.WinPath("rep.xml")))
        End Using
        Assert.Equal({"Invoice form|2024-02-01 10:00:00", "Article list|"}, listed)
    End Sub

    ''' <summary>
    ''' A consignment row that links to an order of the same file finds the order by its GUID,
    ''' wherever the cursors of the header and order tables stand, and an order already imported
    ''' is not imported again: the link gets the ID it was imported under.
    ''' </summary>
    <Fact>
    Public Sub ALinkedOrderIsFoundByItsGUIDAndImportedOnce()
        Dim order = "{3F2504E0-4F89-11D3-9A0C-0305E82C3307}"
        SaveTable(Path.Combine(H.Folder, "GDocument.xml"), {("ID", ADODB.DataTypeEnum.adInteger), ("_ImpMaster", ADODB.DataTypeEnum.adBoolean), ("DocGUID", ADODB.DataTypeEnum.adGUID)},
                  {5, True, "{3F2504E0-4F89-11D3-9A0C-0305E82C3305}"}, {7, True, order})
        SaveTable(Path.Combine(H.Folder, "SDOrder.xml"), {("ID", ADODB.DataTypeEnum.adInteger), ("_ID", ADODB.DataTypeEnum.adInteger), ("DocGUID", ADODB.DataTypeEnum.adGUID)},
                  {5, 40, "{3F2504E0-4F89-11D3-9A0C-0305E82C3305}"}, {7, 42, order})
        mdlGlobal.g_SAFServer = Two
        mdlGlobal.g_ADOProxies = New Dictionary(Of String, ADOProxy)(StringComparer.OrdinalIgnoreCase)
        mdlGlobal.g_ImpMessages = ""
        mdlGlobal.g_ImportedDocIDs = ",7,"
        Dim headers = mdlGlobal.GetADOProxy("GDocument"), orders = mdlGlobal.GetADOProxy("SDOrder")
        headers.XMLLoad(Path.Combine(H.Folder, "GDocument.xml"))
        orders.XMLLoad(Path.Combine(H.Folder, "SDOrder.xml"))
        ' The headers' cursor past the last row, the orders' on the other order.
        headers.GetADOSet().Find("ID=0")
        Assert.True(headers.Is_ImpMaster("DocGUID='" & order & "'"))
        Assert.Equal(42, orders.ImportLink(Two.SAFConnect, "IDSOURCEDOC", order, "SDConsignmD", "", 0, ""))
        Assert.Equal("", mdlGlobal.g_ImpMessages)
        mdlGlobal.g_SAFServer = Nothing
    End Sub


    ''' <summary>
    ''' A list field of a WDocument ("[Type]IDs") holds codes joined with commas, a comma inside a
    ''' code doubled (ADOProxy.ExportIDList): "X,,Y,COMP-ACME" is the codes "X,Y" and "COMP-ACME".
    ''' </summary>
    <Fact>
    Public Sub ImportIDListReadsADoubledCommaAsPartOfTheCode()
        Sql(Two, "CREATE TABLE WDocument (ID INTEGER PRIMARY KEY, Code VARCHAR(20), Name VARCHAR(60), DXCode VARCHAR(40) UNIQUE, DocGUID GUID, GRCompanyIDs TEXT);" &
                 " INSERT INTO GRCompany (ID, Code, Name, DXCode) VALUES (4, 'XY', 'X and Y', 'X,Y')")
        Directory.CreateDirectory(Path.Combine(H.Folder, "w.xml.files"))
        SaveTable(Path.Combine(H.Folder, "w.xml.files", "WDocument.xml"),
                  {("ID", ADODB.DataTypeEnum.adInteger), ("_ID", ADODB.DataTypeEnum.adInteger), ("_ImpMaster", ADODB.DataTypeEnum.adBoolean), ("Code", ADODB.DataTypeEnum.adVarWChar),
                   ("Name", ADODB.DataTypeEnum.adVarWChar), ("DXCode", ADODB.DataTypeEnum.adVarWChar), ("DocGUID", ADODB.DataTypeEnum.adGUID), ("GRCompanyIDs", ADODB.DataTypeEnum.adVarWChar)},
                  {1, DBNull.Value, True, "W1", "First", "WDOC-1", "{3F2504E0-4F89-11D3-9A0C-0305E82C3399}", "X,,Y,COMP-ACME"})
        Dim index As New ADOMaster With {.MasterPath = H.WinPath() & "\"}
        index.RegisterTable("WDocument", 1, H.WinPath("w.xml.files", "WDocument.xml"), True, False)
        index.XMLSave(H.WinPath("w.xml"))
        Assert.Equal(CObj(True), H.Import(Two, "XMLImport", H.WinPath("w.xml"), "NoUI=1"))
        Assert.Equal({"WDOC-1|4,1"}, Rows(Two, "SELECT DXCode, GRCompanyIDs FROM WDocument"))
        Assert.Equal(4, Rows(Two, "SELECT ID FROM GRCompany").Length)
    End Sub


End Class
