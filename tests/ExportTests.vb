Imports System.Xml.Linq
Imports Ionic.Zip
Imports Mellaria.SAF.SAFHost
Imports Mellaria.SAF.SAFPluginNET
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' The export modules driven as the host drives them, on a database made from the sample: what
''' each job writes (master file, table files in ADO's XML format, .rpt/.script files, zip) and
''' what the callback is told. Messages are Estonian, the language CreatePlugin sets by default.
''' </summary>
Public Class ExportTests
    Implements IDisposable

    ''' <summary>
    ''' The callback's success message after an export that writes its file; tests compare the whole
    ''' message list, so any extra message (an error or the overwrite question) fails them.
    ''' </summary>
    Private Const Success = "Andmete eksport lõppes edukalt"
    ''' <summary>
    ''' xUnit makes a new instance for each test, so these field initialisers give every test its
    ''' own TestHost and a database built from the sample by H.Server.
    ''' </summary>
    Private ReadOnly H As New TestHost()
    Private ReadOnly Db As SAFServer = H.Server("db")

    ''' <summary>
    ''' xUnit calls Dispose after each test; cleanup of the folder and databases is left to
    ''' TestHost.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        H.Dispose()
    End Sub

    ''' <summary>The z:row elements of an ADO XML file in the test folder, as attribute maps.</summary>
    Private Function Rows(ParamArray parts As String()) As List(Of Dictionary(Of String, String))
        ' Puts H.Folder before the parts, so callers give only relative pieces such as
        ' ("nails.xml.files", "GRArticle.xml"); these are local paths, unlike the Windows paths
        ' that H.WinPath hands to the plug-in.
        Return Rows(XDocument.Load(Path.Combine({H.Folder}.Concat(parts).ToArray())))
    End Function

    ''' <summary>
    ''' ADO's persisted XML keeps its rows as z:row elements in the "#RowsetSchema" namespace; each
    ''' attribute becomes a key by its local name, so a column left out for a row is simply absent
    ''' from its map, which the ContainsKey checks rely on.
    ''' </summary>
    Private Shared Function Rows(doc As XDocument) As List(Of Dictionary(Of String, String))
        Dim z As XNamespace = "#RowsetSchema"
        Return doc.Descendants(z + "row").Select(Function(r) r.Attributes().ToDictionary(Function(a) a.Name.LocalName, Function(a) a.Value)).ToList()
    End Function

    ''' <summary>One column of a table file, sorted; "-" where a row lacks it.</summary>
    Private Function Column(name As String, ParamArray parts As String()) As String()
        ' The ordinal sort makes expected arrays independent of row order in the file. "-" keeps
        ' rows without the column in the count: rows {Name=B}, {Name=A} and {} give {"-", "A",
        ' "B"}, since "-" sorts before letters.
        Return Rows(parts).Select(Function(r) If(r.ContainsKey(name), r(name), "-")).OrderBy(Function(s) s, StringComparer.Ordinal).ToArray()
    End Function

    ''' <summary>
    ''' Checks both kinds because a ".files" companion is a folder while a master is a file; tests
    ''' use it to prove nothing was left behind.
    ''' </summary>
    Private Function Exists(ParamArray parts As String()) As Boolean
        Dim p = Path.Combine({H.Folder}.Concat(parts).ToArray())
        Return File.Exists(p) OrElse Directory.Exists(p)
    End Function

    ''' <summary>ExportData with any Selection, on the type's records read with a filter.</summary>
    Private Sub ExportSelection(safType As String, filter As String, selection As Object, file As String)
        ' Unlike H.Export, this passes the Selection object unchanged to SetOptions and
        ' ExportData, so a single ID, a filter string or Nothing can each be tried; with Nothing
        ' the filter that the records were opened with is used.
        Dim m = H.Create("XMLExport")
        Dim records = Db.InitObject(safType, "", filter, "", SAFRecordSetType.srOpen)
        m.SetOptions(records, selection)
        m.ExportData(records, selection, H.WinPath(file))
    End Sub

    <Fact>
    Public Sub RegisterExportWritesReferencesAsCodesAndTheChildRowsItReaches()
        ' Only article 2, the nails; each reached type gets its own file in the sibling folder
        ' nails.xml.files.
        H.Export(Db, "XMLExport", "GRArticle", {2}, H.WinPath("nails.xml"))
        Dim nails = Rows("nails.xml.files", "GRArticle.xml").Single()
        ' IDGRUnit becomes DXCGRUnit holding the unit's DXCode, and the price is written in
        ' invariant form with a dot.
        Assert.Equal({"ART-NAILS", "UNIT-KG", "3.2"}, {nails("DXCode"), nails("DXCGRUnit"), nails("Price")})
        ' The foreign key is written as the target's code only; a false flag is left out.
        Assert.False(nails.ContainsKey("IDGRUnit") OrElse nails.ContainsKey("IsService"))
        ' Only the one unit the nails reference is written, not the whole unit table.
        Assert.Equal({"UNIT-KG"}, Column("DXCode", "nails.xml.files", "GRUnit.xml"))
        ' Its two category rows and their categories; the categories' other rows (the hammer's) are not followed.
        Assert.Equal({"ART-NAILS"}, Column("DXCGRArticle", "nails.xml.files", "GRArticleCatRel.xml").Distinct())
        ' Each category appears once, so the relation file holds just the nails' two rows.
        Assert.Equal({"CAT-BUILD", "CAT-TOOLS"}, Column("DXCGRArticleCat", "nails.xml.files", "GRArticleCatRel.xml"))
        Assert.Equal({"CAT-BUILD", "CAT-TOOLS"}, Column("DXCode", "nails.xml.files", "GRArticleCat.xml"))

        ' The master file has one row per exported type, keyed here by SAFTYPE; ToDictionary would
        ' throw on a duplicate type.
        Dim master = Rows("nails.xml").ToDictionary(Function(r) r("SAFTYPE"))
        Assert.Equal({"GRArticle", "GRArticleCat", "GRArticleCatRel", "GRUnit"}, master.Keys.OrderBy(Function(k) k))
        ' MASTER marks the type the selection came from; RCOUNT is the row count of its table
        ' file: 1 for the single article here, 2 for the two category rows below.
        Assert.Equal({"True", "1"}, {master("GRArticle")("MASTER"), master("GRArticle")("RCOUNT")})
        ' Types reached only through references carry no MASTER attribute at all, in line with
        ' false flags being left out.
        Assert.False(master("GRUnit").ContainsKey("MASTER"))
        ' PATH is relative to the master's folder and uses "\" as the host's paths do.
        Assert.Equal({"2", "nails.xml.files\GRArticleCatRel.xml"}, {master("GRArticleCatRel")("RCOUNT"), master("GRArticleCatRel")("PATH")})
        ' Exactly one message, the success text, for the whole job.
        Assert.Equal({Success}, H.Callback.Messages)
    End Sub

    <Fact>
    Public Sub DocumentExportWritesTheHeaderTheDocumentRecordAndItsRows()
        ' H.Export returns the module, so its Properties can be read after the job.
        Dim m = H.Export(Db, "XMLExport", "SDInvoice", {1}, H.WinPath("inv.xml"))
        ' The document job's mask names the .SAFDoc.xml extension, while the file written here
        ' keeps the given name inv.xml.
        Assert.Equal("SAF andmevahetusfail (*.SAFDoc.xml)|*.SAFDoc.xml", ParamsValue(m.Properties, "FileMask"))
        ' The document header is written as its own GDocument table, one row for the one invoice.
        Dim header = Rows("inv.xml.files", "GDocument.xml").Single()
        ' DOCDATE is written in ISO form with a time part, even for a date without one.
        Assert.Equal({"{3F2504E0-4F89-11D3-9A0C-0305E82C3301}", "SDInvoice", "Invoice", "S-1001", "2024-03-01T00:00:00"},
                     {header("DOCGUID"), header("REFTYPE"), header("DOCNAME"), header("SOURCEDOCNO"), header("DOCDATE")})
        Dim invoice = Rows("inv.xml.files", "SDInvoice.xml").Single()
        ' The invoice row carries the header's DOCGUID, which ties the two files together;
        ' partner, owner and employee references are written as codes.
        Assert.Equal({header("DOCGUID"), "INV-1", "41", "COMP-ACME", "COMP-OWN", "EMP-1"},
                     {invoice("DOCGUID"), invoice("DocNo"), invoice("TotalAmount"), invoice("DXCPartner"), invoice("DXCOwner"), invoice("DXCEREmployee")})
        ' The rows keep IDSDInvoice as the raw ID 1 while the article reference becomes a code;
        ' this list is not sorted, so it also fixes the rows' order in the file.
        Assert.Equal({"1 ART-HAMMER 25", "1 ART-NAILS 16"}, Rows("inv.xml.files", "SDInvoiceRow.xml").Select(Function(r) r("IDSDInvoice") & " " & r("DXCGRArticle") & " " & r("Amount")))
        ' Only what invoice 1 reaches: not Beta Traders, not the paint.
        Assert.Equal({"COMP-ACME", "COMP-OWN"}, Column("DXCode", "inv.xml.files", "GRCompany.xml"))
        ' Only the articles on the invoice's rows, not the rest of the register.
        Assert.Equal({"ART-HAMMER", "ART-NAILS"}, Column("DXCode", "inv.xml.files", "GRArticle.xml"))

        ' In a document export the GDocument header is both MASTER and DOCMASTER, and the
        ' SDInvoice table carries neither flag.
        Dim master = Rows("inv.xml").ToDictionary(Function(r) r("SAFTYPE"))
        Assert.Equal({"True", "True"}, {master("GDocument")("MASTER"), master("GDocument")("DOCMASTER")})
        Assert.False(master("SDInvoice").ContainsKey("MASTER") OrElse master("SDInvoice").ContainsKey("DOCMASTER"))
        Assert.Equal({Success}, H.Callback.Messages)
    End Sub

    <Fact>
    Public Sub ReportsAreWrittenToRptFilesAndTheirScriptsToScriptFiles()
        ' Two reports; each one's content goes to a separate .rpt file named by its DXCode.
        H.Export(Db, "XMLExport", "GRReport", {1, 2}, H.WinPath("rep.xml"))
        ' The .rpt bytes are compared exactly, control characters included, so a text re-encoding
        ' of the content would fail here.
        Assert.Equal(Text.Encoding.ASCII.GetBytes("RFRM" & Chr(1) & Chr(0) & "Invoice"), File.ReadAllBytes(Path.Combine(H.Folder, "rep.xml.files", "REP-INVFORM.rpt")))
        Assert.Equal(Text.Encoding.ASCII.GetBytes("RFRM" & Chr(1) & Chr(0) & "Artic"), File.ReadAllBytes(Path.Combine(H.Folder, "rep.xml.files", "REP-ARTLIST.rpt")))
        Dim reports = Rows("rep.xml.files", "GRReport.xml")
        ' Report 1 references its script by code; report 2 has none, so the attribute is absent.
        ' The order is the file's.
        Assert.Equal({"SCR-INVHELP", "-"}, reports.Select(Function(r) If(r.ContainsKey("DXCSAFScript"), r("DXCSAFScript"), "-")))
        Assert.DoesNotContain(reports, Function(r) r.ContainsKey("RepDescription"))

        ' Report 1's script, its text in its own file, and the script's internal option.
        Dim script = Rows("rep.xml.files", "SAFScript.xml").Single()
        ' The script's text is not kept in its table row but moved to a file named by its code.
        Assert.Equal("SCR-INVHELP", script("DXCode"))
        Assert.False(script.ContainsKey("Script"))
        ' The text keeps its bare vbLf line ends; they are not turned into CRLF.
        Assert.Equal("Sub Main()" & vbLf & "  ' rounds invoice totals" & vbLf & "End Sub", File.ReadAllText(Path.Combine(H.Folder, "rep.xml.files", "SCR-INVHELP.script")))
        ' Only scripts that an exported report reaches are written; SCR-ARTTOOLS is referenced by
        ' neither.
        Assert.False(Exists("rep.xml.files", "SCR-ARTTOOLS.script"))
        ' The script's SAFMOption rows travel with it.
        Assert.Equal({"InvoiceHelper"}, Column("Name", "rep.xml.files", "SAFMOption.xml"))
    End Sub

    <Fact>
    Public Sub NumberExportNamesReportFilesByID()
        ' NumberExport writes the same content but names each .rpt by record ID.
        H.Export(Db, "NumberExport", "GRReport", {1, 2}, H.WinPath("num.xml"))
        ' 13 bytes is "RFRM" (4) plus 2 control characters plus "Invoice" (7); 2.rpt's 11 is 4 + 2
        ' + "Artic" (5), the same content the XMLExport test compares byte for byte.
        Assert.Equal(13L, New FileInfo(Path.Combine(H.Folder, "num.xml.files", "1.rpt")).Length)
        Assert.Equal(11L, New FileInfo(Path.Combine(H.Folder, "num.xml.files", "2.rpt")).Length)
        ' The code-named file is not written as well, though the table rows still hold DXCode.
        Assert.False(Exists("num.xml.files", "REP-INVFORM.rpt"))
        Assert.Equal({"REP-ARTLIST", "REP-INVFORM"}, Column("DXCode", "num.xml.files", "GRReport.xml"))
    End Sub

    <Fact>
    Public Sub ZipExportPacksTheMasterAndItsFolderIntoOneArchive()
        ' A snapshot of ZipTmp* folders in the temp folder; comparing it after the export proves
        ' the job's working folder was removed.
        Dim temp = Directory.GetDirectories(Path.GetTempPath(), "ZipTmp*")
        ' Given without an extension; the job adds ".zip".
        Dim m = H.Export(Db, "ZipExport", "GRArticle", {1}, H.WinPath("pack"))
        Assert.Equal(temp, Directory.GetDirectories(Path.GetTempPath(), "ZipTmp*"))
        Assert.Equal("SAF andmevahetusfail (*.zip)|*.zip", ParamsValue(m.Properties, "Filemask"))
        ' Only the archive remains: the master and its .files folder are not left beside it.
        Assert.Equal({"pack.zip"}, Directory.GetFileSystemEntries(H.Folder).Select(AddressOf Path.GetFileName).Where(Function(n) n.StartsWith("pack")))
        Using zip = ZipFile.Read(Path.Combine(H.Folder, "pack.zip"))
            ' The archive comment records the current culture's OEM code page as "cp:" followed by
            ' its number.
            Assert.Equal("cp:" & Globalization.CultureInfo.CurrentCulture.TextInfo.OEMCodePage, zip.Comment)
            ' Entry names use "/" and include a directory entry for the .files folder; the ordinal
            ' sort makes the check independent of the order of entries in the archive.
            Assert.Equal({"pack.xml", "pack.xml.files/", "pack.xml.files/GRArticle.xml", "pack.xml.files/GRArticleCat.xml", "pack.xml.files/GRArticleCatRel.xml", "pack.xml.files/GRUnit.xml"},
                         zip.Entries.Select(Function(e) e.FileName).OrderBy(Function(n) n, StringComparer.Ordinal))
            ' Inside the archive the master's PATH is still relative and uses "\".
            Assert.Equal("pack.xml.files\GRArticle.xml", Rows(Entry(zip, "pack.xml")).First()("PATH"))
            Assert.Equal({"ART-HAMMER"}, Rows(Entry(zip, "pack.xml.files/GRArticle.xml")).Select(Function(r) r("DXCode")))
        End Using
        Assert.Equal({Success}, H.Callback.Messages)
    End Sub

    ''' <summary>
    ''' Extract leaves the stream at its end, so Position is reset before XDocument.Load, which
    ''' would otherwise read nothing.
    ''' </summary>
    Private Shared Function Entry(zip As ZipFile, name As String) As XDocument
        Using s As New MemoryStream()
            zip(name).Extract(s)
            s.Position = 0
            Return XDocument.Load(s)
        End Using
    End Function

    <Fact>
    Public Sub ReverseExportWritesSalesInvoicesAsPurchaseInvoices()
        ' ".rev.xml" is appended to the given name, giving rev.rev.xml and the folder
        ' rev.rev.xml.files.
        Dim m = H.Export(Db, "XMLExportREV", "SDInvoice", {1}, H.WinPath("rev"))
        Assert.Equal("SAF andmevahetusfail (*.rev.xml)|*.rev.xml", ParamsValue(m.Properties, "Filemask"))
        ' The sales invoice is not written under its own type at all.
        Assert.False(Exists("rev.rev.xml.files", "SDInvoice.xml"))
        Dim header = Rows("rev.rev.xml.files", "GDocument.xml").Single()
        ' The reversed header names the purchase type and clears DOCNAME.
        Assert.Equal({"PDInvoice", ""}, {header("REFTYPE"), header("DOCNAME")})
        ' A new GUID is made rather than the source document's; any valid GUID passes.
        Assert.NotEqual("{3F2504E0-4F89-11D3-9A0C-0305E82C3301}", header("DOCGUID"))
        Assert.True(Guid.TryParse(header("DOCGUID"), Nothing))
        ' Our company becomes the partner; owner and employee are cleared.
        Dim invoice = Rows("rev.rev.xml.files", "PDInvoice.xml").Single()
        ' The new GUID is carried into the purchase invoice row, and our company fills both the
        ' partner and GRCompany fields.
        Assert.Equal({header("DOCGUID"), "PDInvoice", "COMP-OWN", "COMP-OWN", "", ""},
                     {invoice("DOCGUID"), invoice("REFTYPE"), invoice("DXCPartner"), invoice("DXCGRCompany"), invoice("DXCOwner"), invoice("DXCEREmployee")})
        ' The article rows move over to PDInvoiceRow with their codes.
        Assert.Equal({"ART-HAMMER", "ART-NAILS"}, Column("DXCGRArticle", "rev.rev.xml.files", "PDInvoiceRow.xml"))
        ' EREmployee is still exported though the invoice's employee field is cleared; both sides
        ' are sorted ordinally.
        Assert.Equal({"GDocument", "GRArticle", "GRArticleCat", "GRArticleCatRel", "GRCompany", "GRUnit", "EREmployee", "PDInvoice", "PDInvoiceRow"}.OrderBy(Function(s) s, StringComparer.Ordinal),
                     Column("SAFTYPE", "rev.rev.xml"))
        Assert.Contains("rev.rev.xml.files\PDInvoice.xml", Column("PATH", "rev.rev.xml"))
    End Sub

    ''' <summary>Article 5 has no export code.</summary>
    Private Sub AddArticleWithoutCode()
        ' A NULL DXCode is the only fault: IDGRUnit 1 points at an existing unit.
        Db.SAFConnect.ExecuteSQL("INSERT INTO GRArticle (ID, Code, Name, DXCode, IDGRUnit) VALUES (5, 'NOCODE', 'No code', NULL, 1)", SQLExecuteEnum.saoSQLDirect)
    End Sub

    <Fact>
    Public Sub ExportErrorsFollowErrResponse()
        AddArticleWithoutCode()
        ' Built with vbNewLine, matching the message text exactly.
        Dim missing = "The export was cancelled." & vbNewLine & "Articles - Code:NOCODE - Export code must have a value."
        ' A record without a code cancels the export: Ask tells why, Ignore and Abort end quietly; nothing is written.
        For Each response In {"Ask", "Ignore", "Abort"}
            ' Cleared in each round, so each response is checked on its own messages.
            H.Callback.Messages.Clear()
            H.Export(Db, "XMLExport", "GRArticle", {1, 5}, H.WinPath(response & ".xml"), "ErrResponse=" & response)
            ' Ask gives exactly the one message; Ignore and Abort give none, not even the success
            ' text.
            Assert.Equal(If(response = "Ask", {missing}, New String() {}), H.Callback.Messages.ToArray())
            ' The third argument names the failing response in the assertion message.
            Assert.False(Exists(response & ".xml"), response)
        Next

        ' A failing step (the .files folder blocked by a file): Ask reports it, Abort ends quietly,
        ' Ignore goes on after it; no table could be saved, so no index lists one.
        For Each response In {"Ask", "Ignore", "Abort"}
            H.Callback.Messages.Clear()
            ' A file where the .files folder should go, so the folder cannot be made.
            File.WriteAllText(Path.Combine(H.Folder, "blocked" & response & ".xml.files"), "")
            H.Export(Db, "XMLExport", "GRArticle", {1}, H.WinPath("blocked" & response & ".xml"), "ErrResponse=" & response)
            Select Case response
                ' Only the message count and that it is not the success text are fixed, not its
                ' wording.
                Case "Ask" : Assert.NotEqual(Success, H.Callback.Messages.Single())
                ' Ignore goes on past the failed step and still reports success, though no table
                ' was saved.
                Case "Ignore" : Assert.Equal({Success}, H.Callback.Messages)
                Case "Abort" : Assert.Empty(H.Callback.Messages)
            End Select
            Assert.False(Exists("blocked" & response & ".xml"), response)
        Next
    End Sub

    ''' <summary>
    ''' Calls with an empty file name gather records that the next named call writes, into one
    ''' file or one archive; only that call reports success. A record that cancels a call leaves
    ''' nothing of itself behind.
    ''' </summary>
    <Fact>
    Public Sub CallsWithoutAFileNameGatherRecordsForTheNextNamedCall()
        AddArticleWithoutCode()
        ' Opened without a filter, so every selected ID is reachable through the same record set.
        Dim records = Db.InitObject("GRArticle", "", "", "", SAFRecordSetType.srOpen)
        Dim m = H.Create("XMLExport")
        ' No file name: nothing is written and no success is reported yet.
        m.ExportData(records, 1, "")
        ' The record without a code cancels only this call; its message comes at once and the
        ' record is not kept for the next call.
        m.ExportData(records, 5, "")
        ' The named call writes the gathered article 1 together with its own article 2.
        m.ExportData(records, 2, H.WinPath("gathered.xml"))
        Assert.Equal({"ART-HAMMER", "ART-NAILS"}, Column("DXCode", "gathered.xml.files", "GRArticle.xml"))
        Assert.Equal({"The export was cancelled." & vbNewLine & "Articles - Code:NOCODE - Export code must have a value.", Success}, H.Callback.Messages)

        H.Callback.Messages.Clear()
        ' A new module starts its own gathering, so nothing from the XMLExport calls carries over.
        m = H.Create("ZipExport")
        m.ExportData(records, 1, "")
        m.ExportData(records, 2, H.WinPath("gathered"))
        Assert.Equal({Success}, H.Callback.Messages)
        Using zip = ZipFile.Read(Path.Combine(H.Folder, "gathered.zip"))
            Assert.Equal({"ART-HAMMER", "ART-NAILS"}, Rows(Entry(zip, "gathered.xml.files/GRArticle.xml")).Select(Function(r) r("DXCode")))
        End Using
    End Sub

    <Fact>
    Public Sub SkipExpErrorsExportsTheRestAndLogsTheSkippedRecord()
        AddArticleWithoutCode()
        Dim log = Path.Combine(H.Folder, "export.log")
        ' SkipExpErrors=1 lets the export continue past record 5 and sends the error to the log
        ' file given as General.LogFile.
        H.Export(Db, "XMLExport", "GRArticle", {1, 5}, H.WinPath("skip.xml"), "SkipExpErrors=1", "General.LogFile=" & log)
        Assert.Equal({Success}, H.Callback.Messages)
        Assert.Equal({"ART-HAMMER"}, Column("DXCode", "skip.xml.files", "GRArticle.xml"))
        Dim text = File.ReadAllText(log)
        ' The log section begins with a CRLF and a heading that starts with "****** Errors ", and
        ' its line ends in " ******"; the text between is not checked.
        Assert.StartsWith(vbCrLf & "****** Errors ", text)
        Assert.EndsWith(" ******" & vbCrLf & "Articles - Code:NOCODE - Export code must have a value." & vbNewLine, text)
        ' A later export without errors adds nothing to the log.
        H.Export(Db, "XMLExport", "GRArticle", {1}, H.WinPath("clean.xml"), "SkipExpErrors=1", "General.LogFile=" & log)
        ' The whole log is compared, so even an empty heading would fail.
        Assert.Equal(text, File.ReadAllText(log))
    End Sub

    <Fact>
    Public Sub AnOverwriteAnsweredNoKeepsTheFile()
        ' The callback answers the overwrite question with safNo.
        H.Callback.Answer = safNo
        For Each name In {"keep.xml", "keep.zip"}
            File.WriteAllText(Path.Combine(H.Folder, name), "old")
            H.Export(Db, If(name.EndsWith(".zip"), "ZipExport", "XMLExport"), "GRArticle", {1}, H.WinPath(name))
            Assert.Equal("old", File.ReadAllText(Path.Combine(H.Folder, name)))
        Next
        ' The question is asked once per name and is the only message: no success follows a
        ' refusal.
        Assert.Equal({"Selline fail on juba olemas, kas kirjutada üle?", "Selline fail on juba olemas, kas kirjutada üle?"}, H.Callback.Messages)
        ' The refusal comes before anything is made, so no .files folder is created.
        Assert.False(Exists("keep.xml.files"))
        ' Answered Yes, the master file is written anew.
        H.Callback.Answer = safYes
        H.Export(Db, "XMLExport", "GRArticle", {1}, H.WinPath("keep.xml"))
        ' The master's first row now lists GRArticle, so the "old" text was replaced.
        Assert.Equal("GRArticle", Rows("keep.xml").First()("SAFTYPE"))
    End Sub

    <Fact>
    Public Sub ExportDataAddsAMissingExtensionAndReplacesQuestionMarks()
        H.Export(Db, "XMLExport", "GRUnit", {1}, H.WinPath("plain"))
        ' An upper-case .XML counts as the extension and is kept as given.
        H.Export(Db, "XMLExport", "GRUnit", {1}, H.WinPath("upper.XML"))
        ' "?" becomes "_" in the file name.
        H.Export(Db, "XMLExport", "GRUnit", {1}, H.WinPath("what?.xml"))
        ' The reverse job appends ".rev.xml" even to a name that already ends in .xml.
        H.Export(Db, "XMLExportREV", "GRUnit", {1}, H.WinPath("units.xml"))
        ' The .db files are the test databases in the same folder and are filtered out.
        Assert.Equal({"plain.xml", "units.xml.rev.xml", "upper.XML", "what_.xml"},
                     Directory.GetFiles(H.Folder, "*.*").Select(AddressOf Path.GetFileName).Where(Function(n) Not n.EndsWith(".db")).OrderBy(Function(n) n, StringComparer.Ordinal))
        ' The .files folder follows the replaced name too.
        Assert.True(Exists("what_.xml.files", "GRUnit.xml"))
    End Sub

    <Fact>
    Public Sub SelectionIsOneIDAFilterOrTheListsOwnFilter()
        ' An integer selects one ID: 2 is the nails.
        ExportSelection("GRArticle", "", 2, "one.xml")
        ExportSelection("GRArticle", "", "Code='HAMMER'", "filter.xml")
        ' Nothing falls back to the list's own filter: with the sample's prices (hammer 12.5,
        ' nails 3.2) only the paint has Price>15.
        ExportSelection("GRArticle", "Price>15", Nothing, "list.xml")
        Assert.Equal({"ART-NAILS"}, Column("DXCode", "one.xml.files", "GRArticle.xml"))
        Assert.Equal({"ART-HAMMER"}, Column("DXCode", "filter.xml.files", "GRArticle.xml"))
        Assert.Equal({"ART-PAINTW"}, Column("DXCode", "list.xml.files", "GRArticle.xml"))

        ' Documents without a selection: the headers of the current record's type and name, quoted.
        Db.SAFConnect.ExecuteSQL("UPDATE GDocument SET DocName='Bob''s' WHERE ID=1", SQLExecuteEnum.saoSQLDirect)
        ExportSelection("SDInvoice", "", Nothing, "docs.xml")
        ' One invoice is found, so the doubled quote in the name reached the filter correctly.
        Assert.Equal({"INV-1"}, Column("DocNo", "docs.xml.files", "SDInvoice.xml"))
    End Sub

    <Fact>
    Public Sub IDListColumnsAreExportedAsCodesOnlyWhenEveryItemIsANumber()
        ' A document type made here: a table with a list column, registered as kind 'D' and linked
        ' to GDocument by ID. Document 3's list " 3, +1,,2" has spaces, a plus sign and an empty
        ' item yet counts as numbers; document 4's list holds an item that is not one.
        Db.SAFConnect.ExecuteSQL("CREATE TABLE WDocument (ID INTEGER PRIMARY KEY, GRArticleIDs VARCHAR(100));" &
            " INSERT INTO SAFTypes (Name, Kind) VALUES ('WDocument', 'D');" &
            " INSERT INTO SAFLinks (SAFType, Name, LinkObject, SrcField, TgtField, LinkAttributes) VALUES ('WDocument', 'GDocument', 'GDocument', 'ID', 'ID', 4);" &
            " INSERT INTO GDocument (ID, DocGUID, RefType, DocName, DocNo, TS) VALUES (3, '{C0000000-0000-0000-0000-000000000003}', 'WDocument', 'Pay', 'W-3', '2024-04-01 00:00:00')," &
            " (4, '{C0000000-0000-0000-0000-000000000004}', 'WDocument', 'Pay', 'W-4', '2024-04-01 00:00:00');" &
            " INSERT INTO WDocument VALUES (3, ' 3, +1,,2'), (4, '4,2 OR 1=1')", SQLExecuteEnum.saoSQLDirect)
        H.Export(Db, "XMLExport", "WDocument", {3, 4}, H.WinPath("w.xml"))
        ' The file's order; document 4 has no GRArticleIDs attribute at all.
        Assert.Equal({"ART-HAMMER,ART-NAILS,ART-PAINTW", "-"}, Rows("w.xml.files", "WDocument.xml").Select(Function(r) If(r.ContainsKey("GRArticleIDs"), r("GRArticleIDs"), "-")))
        ' The listed articles are exported with the document; nothing of the rejected list.
        Assert.Equal({"ART-HAMMER", "ART-NAILS", "ART-PAINTW"}, Column("DXCode", "w.xml.files", "GRArticle.xml"))
    End Sub

    <Fact>
    Public Sub UserOptionsAddExportExclusionsAndACategoryKeepsItsRows()
        ' Exclusion names are matched ignoring case ("grarticle.comments"), with spaces trimmed
        ' and "*" for any type (" *.Weight "); an option with value '0' excludes nothing, so Price
        ' stays.
        Db.SAFConnect.ExecuteSQL("INSERT INTO SAFUserOption (IDSAFUser, Category, Name, OptValue) VALUES" &
            " (0, 'XMLExportExclusion', 'grarticle.comments', '1'), (0, 'XMLExportExclusion', ' *.Weight ', '1'), (0, 'XMLExportExclusion', 'GRArticle.Price', '0')", SQLExecuteEnum.saoSQLDirect)
        H.Export(Db, "XMLExport", "GRArticle", {1}, H.WinPath("art.xml"))
        Dim hammer = Rows("art.xml.files", "GRArticle.xml").Single()
        Assert.False(hammer.ContainsKey("Comments") OrElse hammer.ContainsKey("Weight"))
        Assert.Equal("12.5", hammer("Price"))
        ' The sample's option leaves the invoice's comments out; the employee's first name (option 0) stays.
        H.Export(Db, "XMLExport", "SDInvoice", {1}, H.WinPath("inv.xml"))
        Assert.False(Rows("inv.xml.files", "SDInvoice.xml").Single().ContainsKey("Comments"))
        Assert.Equal({"John"}, Column("FirstName", "inv.xml.files", "EREmployee.xml"))
        ' A category exported itself brings its article rows, which an article's export leaves out.
        H.Export(Db, "XMLExport", "GRArticleCat", {1}, H.WinPath("cat.xml"))
        ' The relation rows sorted by article code: hammer once, nails twice.
        Assert.Equal({"ART-HAMMER", "ART-NAILS", "ART-NAILS"}, Column("DXCGRArticle", "cat.xml.files", "GRArticleCatRel.xml"))
    End Sub

    <Fact>
    Public Sub SStrFillsPlaceholdersInTheLanguageCreatePluginSets()
        ' The language is set by CreatePlugin and read by the shared SStr, so each call here
        ' changes what the following SStr calls return.
        H.Plugin.CreatePlugin("XMLExport", CType(3, SAFLanguageEnum))
        ' Placeholders are filled in order: ".a" replaces the first %s and "b" the second, which
        ' is why the result reads "*b.xml" with no dot.
        Assert.Equal("SAF Data Exchange File (*.a.xml)|*b.xml", UIStrings.SStr(UIStrings.safStrings.strXMLFileMask, ".a", "b"))
        ' Missing parameters drop their placeholders, extra ones are appended, none leaves the text as it is.
        Assert.Equal("SAF Data Exchange File (*.a.xml)|*.xml", UIStrings.SStr(UIStrings.safStrings.strXMLFileMask, ".a"))
        Assert.Equal("Data exported successfullyXY", UIStrings.SStr(UIStrings.safStrings.msg_ExSuccess, "X", "Y"))
        Assert.Equal("SAF Data Exchange File (*%s.xml)|*%s.xml", UIStrings.SStr(UIStrings.safStrings.strXMLFileMask))
        Assert.Equal("", UIStrings.SStr(UIStrings.safStrings.str_Last))
        ' The third language has no texts of its own (English); an unknown one falls back to English; the default is Estonian.
        H.Plugin.CreatePlugin("XMLExport", CType(5, SAFLanguageEnum))
        ' Language 5 gives the English text.
        Assert.Equal("Data exported successfully", UIStrings.SStr(UIStrings.safStrings.msg_ExSuccess))
        H.Plugin.CreatePlugin("XMLExport", CType(7, SAFLanguageEnum))
        Assert.Equal("Export error - aborted", UIStrings.SStr(UIStrings.safStrings.msg_ExError))
        ' Each CreatePlugin sets the language afresh, whichever module it creates.
        H.Plugin.CreatePlugin("ZipExport", SAFLanguageEnum.SAFDefaultLang)
        Assert.Equal(Success, UIStrings.SStr(UIStrings.safStrings.msg_ExSuccess))
    End Sub

    <Fact>
    Public Sub ReverseDocumentAndSeekRules()
        ' A consignment reverses to the partner's receipt and back; a filter is found by its name.
        Assert.Equal("PDReceiptD", mdlGlobal.ReverseField("SDConsignmD"))
        Assert.Equal("SDConsignmD", mdlGlobal.ReverseField("PDReceiptD"))
        Assert.Equal("Name", mdlGlobal.SeekField("GRFilter"))
    End Sub

End Class
