Imports System.Xml.Linq

''' <summary>
''' The export index (ADOMaster) on the ADODB stand-in: a table whose registration fails leaves no
''' row in the saved index. Paths use "\" as the host's do (run with MONO_IOMAP=all).
''' </summary>
Public Class ADOTests
    Implements IDisposable

    Private ReadOnly mDir As String = Path.Combine(Path.GetTempPath(), "adotests-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly mMasterPath As String  ' mDir/export with a trailing "\", as XMLExport sets it
    Private ReadOnly mIndex As String

    Public Sub New()
        Directory.CreateDirectory(Path.Combine(mDir, "export", "index.xml.files"))
        mMasterPath = Path.Combine(mDir, "export").Replace("/", "\") & "\"
        mIndex = mMasterPath & "index.xml"
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(mDir, True)
    End Sub

    Private Function NewMaster() As ADOMaster
        Return New ADOMaster With {.MasterPath = mMasterPath, .DBase = "SAFDB"}
    End Function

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

End Class
