' Stand-in for the host application (the SAF business application), which cannot be had here and is
' not rebuilt: no business rules, scripts or recalculation, and no licence is ever granted. This
' file: the server (ISAFServer) and its connection (ISAFConnect) over a SQLite database file.
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

Namespace Mellaria.SAF.SAFHost

    ''' <summary>The host's server on a SQLite database file. A file that does not exist yet is
    ''' created from sample.sql, which ships beside this assembly.</summary>
    Public Class SAFServer
        Implements ISAFServer, IDisposable

        Friend ReadOnly Db As SqliteConnection
        Friend ReadOnly DatabaseName As String
        Private ReadOnly mConnect As SAFConnection
        Private ReadOnly mTypes As New Dictionary(Of String, SAFTypeInfo)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly mTexts As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Public Sub New(databasePath As String)
            Dim create = Not File.Exists(databasePath)
            DatabaseName = Path.GetFileNameWithoutExtension(databasePath)
            mConnect = New SAFConnection(Me)
            Db = New SqliteConnection("Data Source=" & databasePath & ";Version=3")
            Db.Open()
            If create Then
                Try
                    Execute(File.ReadAllText(Path.Combine(Path.GetDirectoryName(GetType(SAFServer).Assembly.Location), "sample.sql")), Nothing)
                Catch
                    Db.Close()
                    File.Delete(databasePath)
                    Throw
                End Try
            End If
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Db.Dispose()
        End Sub

        Public ReadOnly Property SAFConnect As ISAFConnect Implements ISAFServer.SAFConnect
            Get
                Return mConnect
            End Get
        End Property

        ''' <summary>A SELECT gives its read-only result; otherwise Source names a type, read with
        ''' the filter and order. A type without a table gives Nothing.</summary>
        Public Function InitObject(Source As String, Order As String, Filter As String, Fields As String, RecordSetType As SAFRecordSetType) As ISAFObject Implements ISAFServer.InitObject
            If Source Is Nothing Then Return Nothing
            If Source.TrimStart().StartsWith("SELECT", StringComparison.OrdinalIgnoreCase) Then Return New SAFObject(Me, Source)
            Dim t = FindType(Source)
            If t Is Nothing Then Return Nothing
            Return New SAFObject(Me, t, Filter, Order, Nothing, Nothing)
        End Function

        ''' <summary>An empty record set of the type, for its fields or for AddNew.</summary>
        Public Function NewObject(SAFType As String) As ISAFObject Implements ISAFServer.NewObject
            Return InitObject(SAFType, "", "0=1", "", SAFRecordSetType.srOpen)
        End Function

        ''' <summary>The text from SAFTexts; a key without a row comes back unchanged.</summary>
        Public Function Translate(Text As String, FromLanguage As SAFLanguageEnum, ToLanguage As SAFLanguageEnum) As String Implements ISAFServer.Translate
            If String.IsNullOrEmpty(Text) Then Return Text
            Dim s As String = Nothing
            If Not mTexts.TryGetValue(Text, s) Then
                Dim v = Lookup("SAFTexts", "Name", Text, "Text")
                s = If(v Is Nothing, Text, CStr(v))
                mTexts(Text) = s
            End If
            Return s
        End Function

        Public Function newISAFParams() As ISAFParams Implements ISAFServer.newISAFParams
            Return CreateParams()
        End Function

        ''' <summary>The licence attributes (saaRecOnly, saaCanWriteData, saaProgram) are never granted.</summary>
        Public ReadOnly Property Attributes(Attribute As SAFServerAttributeEnum) As Object Implements ISAFServer.Attributes
            Get
                Return False
            End Get
        End Property

        ''' <summary>The type's table, columns and links; Nothing when there is no such table.</summary>
        Friend Function FindType(name As String) As SAFTypeInfo
            name = If(name, "").Trim()
            Dim t As SAFTypeInfo = Nothing
            If mTypes.TryGetValue(name, t) Then Return t
            Dim table = TableName(name)
            If table IsNot Nothing Then
                t = New SAFTypeInfo With {.Name = table, .Kind = CStr(Lookup("SAFTypes", "Name", table, "Kind"))}
                Dim header = If(t.Kind = "D" AndAlso Not table.Equals("GDocument", StringComparison.OrdinalIgnoreCase), TableName("GDocument"), Nothing)
                If header IsNot Nothing Then t.Tables.Add(header) : AddColumns(t, header)
                t.Tables.Add(table)
                AddColumns(t, table)
                ' A document's records join its own table with their GDocument header of the same ID.
                t.Source = If(header Is Nothing, Quote(table), "(SELECT G.*" & String.Concat(t.Columns.Where(Function(c) c.Table = table).Select(Function(c) ", T." & Quote(c.Name))) &
                    " FROM " & Quote(table) & " T JOIN " & Quote(header) & " G ON G.ID=T.ID)")
                Dim links As New List(Of SAFField)
                If TableName("SAFLinks") IsNot Nothing Then
                    For Each r In Query("SELECT * FROM SAFLinks WHERE SAFType=@t ORDER BY ID", Params("@t", table), Nothing).Rows
                        Dim target = TableName(CStr(r("LinkObject")))
                        links.Add(New SAFField(CStr(r("Name")), If(target, CStr(r("LinkObject"))), CStr(r("SrcField")), CStr(r("TgtField")), CInt(r("LinkAttributes")), CStr(r("LinkQuery"))))
                    Next
                End If
                t.Fields = New SAFFields(t.Columns.Concat(links))
            End If
            mTypes(name) = t
            Return t
        End Function

        Private Sub AddColumns(t As SAFTypeInfo, table As String)
            For Each r In Query("PRAGMA table_info(" & Quote(table) & ")", Nothing, Nothing).Rows
                If t.FindColumn(CStr(r("name"))) Is Nothing Then t.Columns.Add(New SAFField(CStr(r("name")), CStr(r("type")), table))
            Next
        End Sub

        ''' <summary>The table's name as created, found without regard to case; Nothing if none.</summary>
        Private Function TableName(name As String) As String
            Dim r = Query("SELECT name FROM sqlite_master WHERE type='table' AND name=@n COLLATE NOCASE", Params("@n", name), Nothing).Rows
            Return If(r.Count = 0, Nothing, CStr(r(0)("name")))
        End Function

        Private Shared Function Quote(name As String) As String
            Return """" & name.Replace("""", """""") & """"
        End Function

        Friend Shared Function Params(ParamArray nameValues() As Object) As Dictionary(Of String, Object)
            Dim d As New Dictionary(Of String, Object)
            For i = 0 To nameValues.Length - 2 Step 2
                d(CStr(nameValues(i))) = nameValues(i + 1)
            Next
            Return d
        End Function

        ''' <summary>R, D or "" for the type, from SAFTypes (for isRegister / isDocument).</summary>
        Friend Function TypeKind(name As String) As String
            Dim t = FindType(name)
            Return If(t Is Nothing, "", If(t.Kind, "").ToUpperInvariant())
        End Function

        ''' <summary>One value of the first row whose key column equals the value; Nothing if none.</summary>
        Friend Function Lookup(type As String, keyColumn As String, keyValue As Object, column As String) As Object
            Dim table = TableName(type)
            If table Is Nothing Then Return Nothing
            Dim r = Query("SELECT " & Quote(column) & " AS V FROM " & Quote(table) & " WHERE " & Quote(keyColumn) & "=@k LIMIT 1", Params("@k", keyValue), Nothing).Rows
            Return If(r.Count = 0, Nothing, r(0)("V"))
        End Function

        ''' <summary>The user's option (or every user's, IDSAFUser 0), else the default given.</summary>
        Friend Function UserOption(user As Integer, category As String, name As String, defaultValue As Object) As Object
            Dim r = Query("SELECT OptValue FROM SAFUserOption WHERE Category=@c AND Name=@n AND (IDSAFUser=@u OR IFNULL(IDSAFUser,0)=0) ORDER BY IDSAFUser DESC LIMIT 1",
                          Params("@c", category, "@n", name, "@u", user), Nothing).Rows
            If r.Count = 0 OrElse r(0)("OptValue") Is Nothing Then Return defaultValue
            Dim v = r(0)("OptValue")
            If defaultValue IsNot Nothing AndAlso Not TypeOf defaultValue Is String Then
                Try
                    Return Convert.ChangeType(v, defaultValue.GetType(), CultureInfo.InvariantCulture)
                Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidCastException
                End Try
            End If
            Return v
        End Function

        ' SQL -------------------------------------------------------------------------------------

        Private Shared ReadOnly NoLock As New Regex("\bWITH\s*\(\s*NOLOCK\s*\)", RegexOptions.IgnoreCase)

        ''' <summary>SQL Server's SQL made SQLite's: WITH (NOLOCK) is dropped and so is the N of N'…'.
        ''' String literals themselves are left as they are.</summary>
        Friend Shared Function ToSQLite(sql As String) As String
            Dim result As New StringBuilder(), code As New StringBuilder()
            Dim i = 0
            While i < sql.Length
                If sql(i) <> "'"c Then
                    code.Append(sql(i))
                    i += 1
                    Continue While
                End If
                Dim n = code.Length
                If n > 0 AndAlso Char.ToUpperInvariant(code(n - 1)) = "N"c AndAlso (n = 1 OrElse Not (Char.IsLetterOrDigit(code(n - 2)) OrElse code(n - 2) = "_"c)) Then code.Length = n - 1
                result.Append(NoLock.Replace(code.ToString(), " "))
                code.Clear()
                Dim j = i + 1
                While j < sql.Length AndAlso Not (sql(j) = "'"c AndAlso (j + 1 >= sql.Length OrElse sql(j + 1) <> "'"c))
                    j += If(sql(j) = "'"c, 2, 1)
                End While
                j = Math.Min(j, sql.Length - 1)
                result.Append(sql, i, j - i + 1)
                i = j + 1
            End While
            Return result.Append(NoLock.Replace(code.ToString(), " ")).ToString()
        End Function

        Friend Function Execute(sql As String, parameters As IDictionary(Of String, Object)) As Integer
            Using cmd = Command(sql, parameters)
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        ''' <summary>Runs a query; a type's columns give the value types, else the declared types.</summary>
        Friend Function Query(sql As String, parameters As IDictionary(Of String, Object), type As SAFTypeInfo) As SAFResult
            Dim result As New SAFResult()
            Using cmd = Command(sql, parameters), rd = cmd.ExecuteReader()
                For i = 0 To rd.FieldCount - 1
                    Dim c = If(type Is Nothing, Nothing, type.FindColumn(rd.GetName(i)))
                    result.Columns.Add(If(c, New SAFField(rd.GetName(i), rd.GetDataTypeName(i), "")))
                Next
                While rd.Read()
                    Dim row As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                    For i = 0 To rd.FieldCount - 1
                        If Not row.ContainsKey(result.Columns(i).Name) Then row(result.Columns(i).Name) = ReadValue(rd, i, result.Columns(i).FType)
                    Next
                    result.Rows.Add(row)
                End While
            End Using
            Return result
        End Function

        Private Function Command(sql As String, parameters As IDictionary(Of String, Object)) As SqliteCommand
            Dim cmd = Db.CreateCommand()
            cmd.CommandText = ToSQLite(sql)
            If parameters IsNot Nothing Then
                For Each p In parameters
                    cmd.Parameters.AddWithValue(p.Key, WriteValue(p.Value))
                Next
            End If
            Return cmd
        End Function

        ''' <summary>A value read from SQLite as the field's type; NULL reads as Nothing.</summary>
        Private Shared Function ReadValue(rd As SqliteDataReader, i As Integer, type As SAFDataType) As Object
            If rd.IsDBNull(i) Then Return Nothing
            ' Mono.Data.Sqlite reads REAL as Single; the stored double is read as it is.
            If type = SAFDataType.FTFloat Then Return rd.GetDouble(i)
            Dim v = rd.GetValue(i)
            Select Case type
                Case SAFDataType.FTCurrency : Return Convert.ToDecimal(v, CultureInfo.InvariantCulture)
                Case SAFDataType.FTBoolean : Return Convert.ToBoolean(v, CultureInfo.InvariantCulture)
                Case SAFDataType.FTDateTime2 : Return If(TypeOf v Is String, Date.Parse(CStr(v), CultureInfo.InvariantCulture), v)
                Case SAFDataType.FTSAFGUID : Return If(TypeOf v Is Guid, CType(v, Guid).ToString("B").ToUpperInvariant(), v)
            End Select
            If TypeOf v Is Long AndAlso CLng(v) >= Integer.MinValue AndAlso CLng(v) <= Integer.MaxValue Then Return CInt(v)
            Return v
        End Function

        ''' <summary>A value as SQLite stores it: dates as text, booleans as 0/1, GUIDs in braces.</summary>
        Friend Shared Function WriteValue(v As Object) As Object
            If v Is Nothing OrElse IsDBNull(v) Then Return DBNull.Value
            If TypeOf v Is Date Then Return CDate(v).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
            If TypeOf v Is Boolean Then Return If(CBool(v), 1, 0)
            If TypeOf v Is Guid Then Return CType(v, Guid).ToString("B").ToUpperInvariant()
            If TypeOf v Is Decimal OrElse TypeOf v Is Single Then Return Convert.ToDouble(v, CultureInfo.InvariantCulture)
            Return v
        End Function

        ''' <summary>A string written to a numeric column is stored as a number, "" as 0, as the host's database does.</summary>
        Private Shared Function AsColumnType(v As Object, type As SAFDataType) As Object
            If Not TypeOf v Is String OrElse Not {SAFDataType.FTInteger, SAFDataType.FTFloat, SAFDataType.FTCurrency}.Contains(type) Then Return v
            Return If(CStr(v).Trim() = "", 0, Convert.ToDouble(v, CultureInfo.InvariantCulture))
        End Function

        ''' <summary>Inserts (new ID) or updates the record's changed columns; a document's header
        ''' columns go to GDocument, the others to its own table with the same ID.</summary>
        Friend Function SaveRow(t As SAFTypeInfo, row As Dictionary(Of String, Object), changed As ICollection(Of String), isNew As Boolean) As Long
            Dim id As Object = Nothing
            row.TryGetValue("ID", id)
            Using tx = Db.BeginTransaction()
                For Each table In t.Tables
                    Dim tbl = table
                    Dim cols = t.Columns.Where(Function(c) c.Table = tbl AndAlso c.Name <> "ID" AndAlso changed.Contains(c.Name)).Select(Function(c) c.Name).ToList()
                    Dim p = cols.ToDictionary(Function(c) "@" & c, Function(c) AsColumnType(row(c), t.FindColumn(c).FType))
                    p("@ID") = id
                    If isNew Then
                        If id IsNot Nothing Then cols.Insert(0, "ID")
                        Execute("INSERT INTO " & Quote(tbl) & If(cols.Count = 0, " DEFAULT VALUES",
                                " (" & String.Join(", ", cols.Select(AddressOf Quote)) & ") VALUES (" & String.Join(", ", cols.Select(Function(c) "@" & c)) & ")"), p)
                        If id Is Nothing Then id = Query("SELECT last_insert_rowid() AS ID", Nothing, Nothing).Rows(0)("ID")
                    ElseIf cols.Count > 0 Then
                        Execute("UPDATE " & Quote(tbl) & " SET " & String.Join(", ", cols.Select(Function(c) Quote(c) & "=@" & c)) & " WHERE ID=@ID", p)
                    End If
                Next
                tx.Commit()
            End Using
            Return CLng(id)
        End Function
    End Class

    ''' <summary>A query's columns and rows (column name to value, without regard to case).</summary>
    Friend Class SAFResult
        Public Columns As New List(Of SAFField)
        Public Rows As New List(Of Dictionary(Of String, Object))
    End Class

    ''' <summary>The connection of the one user (ID 1) to the server's database.</summary>
    Public Class SAFConnection
        Implements ISAFConnect

        Private ReadOnly mServer As SAFServer

        Friend Sub New(server As SAFServer)
            mServer = server
        End Sub

        Public ReadOnly Property Parent As ISAFServer Implements ISAFConnect.Parent
            Get
                Return mServer
            End Get
        End Property

        ''' <summary>Runs SQL Server's SQL (made SQLite's); the result is the number of rows changed.</summary>
        Public Function ExecuteSQL(SQL As String, Mode As SQLExecuteEnum) As Object Implements ISAFConnect.ExecuteSQL
            Return mServer.Execute(SQL, Nothing)
        End Function

        Public ReadOnly Property UserID As Integer Implements ISAFConnect.UserID
            Get
                Return 1
            End Get
        End Property

        Public Function GetUserOption(IDUser As Integer, Category As String, Name As String, DefaultValue As Object, AllUsers As Boolean) As Object Implements ISAFConnect.GetUserOption
            Return mServer.UserOption(IDUser, Category, Name, DefaultValue)
        End Function

        Public ReadOnly Property DBType As DBTypeEnum Implements ISAFConnect.DBType
            Get
                Return DBTypeEnum.dbtypeSQLite
            End Get
        End Property

        ''' <summary>The host's named actions are not rebuilt: nothing happens.</summary>
        Public Function Execute(Name As String, Argument As Object) As Object Implements ISAFConnect.Execute
            Return Nothing
        End Function

        ''' <summary>No audit settings: 0.</summary>
        Public Function GetAudit(IDUser As Integer, Category As String, SAFType As String, ID As Integer, Action As Integer) As Integer Implements ISAFConnect.GetAudit
            Return 0
        End Function

        ''' <summary>No audit log is kept.</summary>
        Public Sub WriteLog(Action As LogActionEnum, SAFType As String, ID As Integer, Text As String, DocNo As String, DocDate As Integer) Implements ISAFConnect.WriteLog
        End Sub

        ''' <summary>Attribute 12 is the database's name; others are Nothing.</summary>
        Public ReadOnly Property Attributes(Attribute As Integer) As Object Implements ISAFConnect.Attributes
            Get
                Return If(Attribute = 12, mServer.DatabaseName, Nothing)
            End Get
        End Property
    End Class

End Namespace
