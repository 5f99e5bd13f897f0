Imports System.Xml.Linq

''' <summary>
''' The export index (ADOMaster) on the ADODB stand-in: saved in ADO's XML format, loaded back into
''' the table proxies, and refusing table paths outside the index's folder. Paths use "\" as the
''' host's do (run with MONO_IOMAP=all).
''' </summary>
Public Class ADOTests
    Implements IDisposable

    Private ReadOnly mDir As String = Path.Combine(Path.GetTempPath(), "adotests-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly mMasterPath As String  ' mDir/export with a trailing "\", as XMLExport sets it
    Private ReadOnly mIndex As String

    Public Sub New()
        Directory.CreateDirectory(Path.Combine(mDir, "export", "index.xml.files"))
        Directory.CreateDirectory(Path.Combine(mDir, "outside"))
        mMasterPath = Path.Combine(mDir, "export").Replace("/", "\") & "\"
        mIndex = mMasterPath & "index.xml"
        mdlGlobal.g_ADOProxies = New Dictionary(Of String, ADOProxy)
        mdlGlobal.g_ADOConn = Nothing
        mdlGlobal.g_FastImport = False
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(mDir, True)
    End Sub

    ''' <summary>A table file as ADOProxy.XMLSave writes it for a document type.</summary>
    Private Shared Sub SaveTable(ByVal file As String, ByVal rows As Integer)
        Dim rs As New ADODB.Recordset
        rs.Fields.Append("ID", ADODB.DataTypeEnum.adInteger)
        rs.Fields.Append("DocGUID", ADODB.DataTypeEnum.adGUID)
        rs.Open()
        For i As Integer = 1 To rows
            rs.AddNew()
            rs.Fields("ID").Value = i
            rs.Fields("DocGUID").Value = Guid.NewGuid().ToString("B")
            rs.Update()
        Next
        rs.Save(file, ADODB.PersistFormatEnum.adPersistXML)
    End Sub

    Private Function NewMaster() As ADOMaster
        Return New ADOMaster With {.MasterPath = mMasterPath, .DBase = "SAFDB"}
    End Function

    <Fact>
    Public Sub XMLSaveWritesTheRegisteredTablesInADOsXMLFormat()
        Dim master = NewMaster()
        Assert.True(master.RegisterTable("SDInvoice", 2, mMasterPath & "index.xml.files\SDInvoice.xml", True, False))
        Assert.True(master.RegisterTable("SDOrder", 1, mMasterPath & "index.xml.files\SDOrder.xml", False, True))
        File.WriteAllText(mIndex.Replace("\", "/"), "an older index")
        Assert.True(master.XMLSave(mIndex))

        Dim doc = XDocument.Load(mIndex.Replace("\", "/"))
        Dim s As XNamespace = "uuid:BDC6E3F0-6DA3-11d1-A2A3-00AA00C14882"
        Dim dt As XNamespace = "uuid:C2F41010-65B3-11d1-A29F-00AA00C14882"
        Dim rs As XNamespace = "urn:schemas-microsoft-com:rowset"
        Dim z As XNamespace = "#RowsetSchema"
        Dim columns = doc.Root.Element(s + "Schema").Element(s + "ElementType").Elements(s + "AttributeType").
            ToDictionary(Function(a) a.Attribute("name").Value, Function(a) a.Element(s + "datatype"))
        Assert.Equal({"SAFTYPE", "RCOUNT", "MASTER", "DOCMASTER", "DBASE", "PATH"}, columns.Keys)
        Assert.Equal("string", columns("SAFTYPE").Attribute(dt + "type").Value)
        Assert.Equal("20", columns("SAFTYPE").Attribute(dt + "maxLength").Value)
        Assert.Equal("int", columns("RCOUNT").Attribute(dt + "type").Value)
        Assert.Equal("boolean", columns("MASTER").Attribute(dt + "type").Value)
        Assert.Equal("255", columns("PATH").Attribute(dt + "maxLength").Value)

        Dim rows = doc.Root.Element(rs + "data").Elements(z + "row").ToList()
        Assert.Equal(2, rows.Count)
        Assert.Equal("SDInvoice", rows(0).Attribute("SAFTYPE").Value)
        Assert.Equal("2", rows(0).Attribute("RCOUNT").Value)
        Assert.Equal("index.xml.files\SDInvoice.xml", rows(0).Attribute("PATH").Value)
        Assert.Equal("True", rows(0).Attribute("MASTER").Value)
        Assert.Equal("SAFDB", rows(0).Attribute("DBASE").Value)
        ' A non-master row leaves MASTER and DBASE empty, so they are not written.
        Assert.Null(rows(1).Attribute("MASTER"))
        Assert.Null(rows(1).Attribute("DBASE"))
        Assert.Equal("True", rows(1).Attribute("DOCMASTER").Value)
    End Sub

    <Fact>
    Public Sub ARegistrationThatFailsAddsNoRow()
        Dim master = NewMaster()
        Assert.True(master.RegisterTable("SDInvoice", 1, mMasterPath & "index.xml.files\SDInvoice.xml", True, False))
        ' SAFType holds 20 characters at most, PATH 255.
        Assert.False(master.RegisterTable(New String("X"c, 21), 1, mMasterPath & "x.xml", False, False))
        Assert.False(master.RegisterTable("SDOrder", 1, mMasterPath & New String("x"c, 256), False, False))
        master.XMLSave(mIndex)
        Dim z As XNamespace = "#RowsetSchema"
        Assert.Single(XDocument.Load(mIndex.Replace("\", "/")).Descendants(z + "row"))
    End Sub

    <Fact>
    Public Sub LoadADOSetGivesEachTableItsRowsAndFlags()
        SaveTable(mMasterPath & "index.xml.files\SDInvoice.xml", 2)
        SaveTable(mMasterPath & "index.xml.files\SDOrder.xml", 3)
        Dim writer = NewMaster()
        writer.RegisterTable("SDInvoice", 2, mMasterPath & "index.xml.files\SDInvoice.xml", True, False)
        writer.RegisterTable("SDOrder", 3, mMasterPath & "index.xml.files\SDOrder.xml", False, True)
        writer.XMLSave(mIndex)

        Dim reader = NewMaster()
        Assert.True(reader.XMLLoad(mIndex))
        Assert.True(reader.LoadADOSet())
        Dim invoice = mdlGlobal.GetADOProxy("SDInvoice")
        Dim order = mdlGlobal.GetADOProxy("SDOrder")
        Assert.Equal(2, invoice.RecCount())
        Assert.Equal(3, order.RecCount())
        Assert.True(invoice.Master)
        Assert.False(invoice.DocMaster)
        Assert.False(order.Master)
        Assert.True(order.DocMaster)
    End Sub

    <Fact>
    Public Sub LoadADOSetRefusesATablePathOutsideTheIndexFolder()
        SaveTable(mMasterPath & "..\outside\SDOrder.xml", 1)
        Dim writer = NewMaster()
        ' Stored as given, because it does not start with MasterPath.
        writer.RegisterTable("SDOrder", 1, "..\outside\SDOrder.xml", False, False)
        writer.XMLSave(mIndex)

        Dim reader = NewMaster()
        Assert.True(reader.XMLLoad(mIndex))
        Assert.False(reader.LoadADOSet())
        Assert.False(mdlGlobal.CheckADOProxy("SDOrder"))
    End Sub

End Class
