' Stand-in for ADO (Microsoft ActiveX Data Objects, namespace ADODB). ADO is a COM library and
' Mono has no COM, so this is an in-memory recordset on System.Data with the members that the
' plug-in calls, and ADO's documented XML persistence format for Save and Open(file).
' Errors are raised with ADO's numbers: 3001 bad argument, 3021 no current record, 3219 not
' allowed in this context, 3265 no such item, 3367 already in the collection, 3704 closed,
' 3705 already open, 58 file exists, -2147217887 a value that does not fit the field.
Option Strict On

Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml

Namespace ADODB

    Public Enum DataTypeEnum
        adInteger = 3
        adDouble = 5
        adCurrency = 6
        adDate = 7
        adBoolean = 11
        adGUID = 72
        adWChar = 130
        adVarChar = 200
        adVarWChar = 202
        adLongVarWChar = 203
        adLongVarBinary = 205
    End Enum

    Public Enum SearchDirectionEnum
        adSearchForward = 1
    End Enum

    Public Enum CursorLocationEnum
        adUseClient = 3
    End Enum

    Public Enum CursorTypeEnum
        adOpenStatic = 3
    End Enum

    Public Enum LockTypeEnum
        adLockOptimistic = 3
    End Enum

    Public Enum CommandTypeEnum
        adCmdFile = 256
    End Enum

    Public Enum PersistFormatEnum
        adPersistXML = 1
    End Enum

    <Flags>
    Public Enum FieldAttributeEnum
        adFldIsNullable = &H20
        adFldMayBeNull = &H40
    End Enum

    ''' <summary>0 = no edit, adEditInProgress = a field of an existing row changed, 2 = AddNew.</summary>
    Public Enum EditModeEnum
        adEditInProgress = 1
    End Enum

    ''' <summary>Only the persistence provider, which opens saved recordsets, is known.</summary>
    Public Class Connection
        Public Sub Open(ByVal ConnectionString As String)
            If ConnectionString Is Nothing OrElse
               Not ConnectionString.Replace(" ", "").ToLowerInvariant().Contains("provider=mspersist") Then
                Err.Raise(3706, "ADODB.Connection", "Provider cannot be found. It may not be properly installed.")
            End If
        End Sub
    End Class

    ''' <summary>A field property; only "Optimize" (an index hint, accepted and kept) exists.</summary>
    Public Class [Property]
        Public Property Value As Object
    End Class

    Public Class Field
        Private ReadOnly mRs As Recordset
        Private ReadOnly mColumn As DataColumn
        ''' <summary>
        ''' Setting Optimize to True only stores the value here. Find and Filter still test the rows
        ''' one after another, whereas ADO builds an index on the column so that they can use it.
        ''' </summary>
        Private ReadOnly mOptimize As New [Property] With {.Value = False}
        Friend ReadOnly DefinedSize As Integer
        Friend ReadOnly Attributes As FieldAttributeEnum

        Friend Sub New(ByVal rs As Recordset, ByVal column As DataColumn, ByVal type As DataTypeEnum, ByVal size As Integer, ByVal attrib As FieldAttributeEnum)
            mRs = rs : mColumn = column : Me.Type = type : DefinedSize = size : Attributes = attrib
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return mColumn.ColumnName
            End Get
        End Property

        Public ReadOnly Property Type As DataTypeEnum

        Public ReadOnly Property Properties(ByVal Name As String) As [Property]
            Get
                If Not String.Equals(Name, "Optimize", StringComparison.OrdinalIgnoreCase) Then
                    Err.Raise(3265, "ADODB.Properties", "Item cannot be found in the collection corresponding to the requested name or ordinal.")
                End If
                Return mOptimize
            End Get
        End Property

        ''' <summary>DBNull when empty. A Field assigned as the value stores that field's value.</summary>
        Public Property Value As Object
            Get
                Return mRs.CurrentRow()(mColumn)
            End Get
            Set(ByVal v As Object)
                Dim stored As Object = ToStored(v)
                mRs.EditRow()(mColumn) = stored
            End Set
        End Property

        Friend ReadOnly Property Column As DataColumn
            Get
                Return mColumn
            End Get
        End Property

        Private Function ToStored(ByVal v As Object) As Object
            If TypeOf v Is Field Then v = DirectCast(v, Field).Value
            If v Is Nothing OrElse IsDBNull(v) Then Return DBNull.Value
            Dim stored As Object = Nothing
            Try
                stored = Coerce(v)
            Catch ex As Exception When TypeOf ex Is InvalidCastException OrElse TypeOf ex Is FormatException OrElse TypeOf ex Is OverflowException
                CantStore()
            End Try
            If DefinedSize > 0 AndAlso TypeOf stored Is String AndAlso CStr(stored).Length > DefinedSize AndAlso
               (Type = DataTypeEnum.adVarChar OrElse Type = DataTypeEnum.adVarWChar OrElse Type = DataTypeEnum.adWChar) Then CantStore()
            Return stored
        End Function

        ''' <summary>The value in this field's type; a GUID as ADO gives it back, "{XXXXXXXX-…}".</summary>
        Friend Function Coerce(ByVal v As Object) As Object
            Select Case Type
                Case DataTypeEnum.adBoolean : Return CBool(v)
                Case DataTypeEnum.adInteger : Return CInt(v)
                Case DataTypeEnum.adDouble : Return CDbl(v)
                Case DataTypeEnum.adCurrency : Return Math.Round(CDec(v), 4)
                Case DataTypeEnum.adDate : Return CDate(v)
                Case DataTypeEnum.adGUID
                    Dim g As Guid = If(TypeOf v Is Guid, DirectCast(v, Guid), Guid.Parse(CStr(v)))
                    Return g.ToString("B").ToUpperInvariant()
                Case DataTypeEnum.adLongVarBinary : Return DirectCast(v, Byte())
                Case Else : Return CStr(v)
            End Select
        End Function

        Private Sub CantStore()
            Err.Raise(-2147217887, "ADODB.Field", "Multiple-step operation generated errors. Check each status value. (" & Name & ")")
        End Sub
    End Class

    Public Class Fields
        Implements IEnumerable

        Private ReadOnly mRs As Recordset
        Private ReadOnly mTable As DataTable
        Private ReadOnly mList As New List(Of Field)

        Friend Sub New(ByVal rs As Recordset, ByVal table As DataTable)
            mRs = rs : mTable = table
        End Sub

        ''' <summary>Only before Open; a name already there (in any case) raises 3367.</summary>
        Public Sub Append(ByVal Name As String, ByVal Type As DataTypeEnum, Optional ByVal DefinedSize As Integer = 0, Optional ByVal Attrib As FieldAttributeEnum = 0)
            If mRs.IsOpen Then Err.Raise(3219, "ADODB.Fields", "Operation is not allowed in this context.")
            If mTable.Columns.Contains(Name) Then Err.Raise(3367, "ADODB.Fields", "Object is already in collection. Cannot append.")
            Dim clr As System.Type
            Select Case Type
                Case DataTypeEnum.adBoolean : clr = GetType(Boolean)
                Case DataTypeEnum.adInteger : clr = GetType(Integer)
                Case DataTypeEnum.adDouble : clr = GetType(Double)
                Case DataTypeEnum.adCurrency : clr = GetType(Decimal)
                Case DataTypeEnum.adDate : clr = GetType(Date)
                Case DataTypeEnum.adLongVarBinary : clr = GetType(Byte())
                Case DataTypeEnum.adGUID, DataTypeEnum.adWChar, DataTypeEnum.adVarChar, DataTypeEnum.adVarWChar, DataTypeEnum.adLongVarWChar
                    clr = GetType(String)
                Case Else
                    ' Types outside this list raise 3001 here, such as adBigInt, adNumeric or
                    ' adSmallInt, although ADO's Append accepts them.
                    Err.Raise(3001, "ADODB.Fields", "Arguments are of the wrong type, are out of acceptable range, or are in conflict with one another.")
                    Return
            End Select
            mList.Add(New Field(mRs, mTable.Columns.Add(Name, clr), Type, DefinedSize, Attrib))
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return mList.Count
            End Get
        End Property

        ''' <summary>Looks the name up without regard to case; a missing one raises 3265.</summary>
        Default Public ReadOnly Property Item(ByVal Name As String) As Field
            Get
                Dim c As DataColumn = mTable.Columns(Name)
                If c Is Nothing Then Err.Raise(3265, "ADODB.Fields", "Item cannot be found in the collection corresponding to the requested name or ordinal. (" & Name & ")")
                Return mList(c.Ordinal)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mList.GetEnumerator()
        End Function
    End Class

    Public Class Recordset
        Private Const Src As String = "ADODB.Recordset"
        Private Const NsS As String = "uuid:BDC6E3F0-6DA3-11d1-A2A3-00AA00C14882"
        Private Const NsDt As String = "uuid:C2F41010-65B3-11d1-A29F-00AA00C14882"
        Private Const NsRs As String = "urn:schemas-microsoft-com:rowset"
        Private Const NsZ As String = "#RowsetSchema"

        Private ReadOnly mTable As New DataTable()
        Private ReadOnly mFields As Fields
        Private ReadOnly mBookmarks As New Dictionary(Of DataRow, Integer)
        Private mView As New List(Of DataRow)   ' the rows that pass Filter, in Sort order
        Private mPos As Integer                 ' index into mView; mView.Count is EOF
        Private mOpen As Boolean
        Private mFilter As String = ""
        Private mSort As String = ""
        Private mEdit As Integer                ' an EditModeEnum value
        Private mPosBeforeAdd As Integer

        Public Sub New()
            mFields = New Fields(Me, mTable)
        End Sub

        Public ReadOnly Property Fields As Fields
            Get
                Return mFields
            End Get
        End Property

        ''' <summary>
        ''' Stored and read back, but no member here consults it. Every set keeps its rows in memory
        ''' whatever this holds, whereas ADO picks a client or server cursor from it.
        ''' </summary>
        Public Property CursorLocation As CursorLocationEnum = CType(2, CursorLocationEnum)

        Friend ReadOnly Property IsOpen As Boolean
            Get
                Return mOpen
            End Get
        End Property

        ''' <summary>
        ''' Without a source, opens the appended fields as an empty set; with one, loads a file saved
        ''' in ADO's XML format (the options are taken as adCmdFile).
        ''' </summary>
        Public Sub Open(Optional ByVal Source As String = "", Optional ByVal ActiveConnection As Connection = Nothing,
                        Optional ByVal CursorType As CursorTypeEnum = CType(-1, CursorTypeEnum),
                        Optional ByVal LockType As LockTypeEnum = CType(-1, LockTypeEnum),
                        Optional ByVal Options As CommandTypeEnum = CType(-1, CommandTypeEnum))
            If mOpen Then Err.Raise(3705, Src, "Operation is not allowed when the object is open.")
            ' ActiveConnection, CursorType, LockType and Options are never read. A non-empty
            ' Source is always loaded as a saved XML file, whereas ADO interprets Source by
            ' Options and the connection, for example as SQL text, a table name or a file.
            If String.IsNullOrEmpty(Source) Then
                If mFields.Count = 0 Then Err.Raise(3001, Src, "Arguments are of the wrong type, are out of acceptable range, or are in conflict with one another.")
            Else
                Load(Source)
            End If
            mOpen = True
            mFilter = "" : mSort = "" : mEdit = 0
            mView = Query("", "") : mPos = 0
        End Sub

        Public Sub Close()
            CheckOpen()
            If mEdit <> 0 Then Err.Raise(3219, Src, "Operation is not allowed in this context.")
            mTable.Rows.Clear() : mBookmarks.Clear() : mView.Clear()
            mOpen = False
        End Sub

        Public ReadOnly Property EOF As Boolean
            Get
                CheckOpen()
                Return mPos >= mView.Count
            End Get
        End Property

        ''' <summary>There is no moving backwards, so BOF is only True for an empty set.</summary>
        Public ReadOnly Property BOF As Boolean
            Get
                CheckOpen()
                Return mView.Count = 0
            End Get
        End Property

        ''' <summary>The number of rows that pass the filter.</summary>
        Public ReadOnly Property RecordCount As Integer
            Get
                CheckOpen()
                Return mView.Count
            End Get
        End Property

        Public ReadOnly Property EditMode As EditModeEnum
            Get
                CheckOpen()
                Return CType(mEdit, EditModeEnum)
            End Get
        End Property

        Public Sub MoveFirst()
            CheckOpen() : Commit()
            If mView.Count = 0 Then NoCurrentRecord()
            mPos = 0
        End Sub

        Public Sub MoveNext()
            CheckOpen() : Commit()
            If mPos >= mView.Count Then NoCurrentRecord()
            mPos += 1
        End Sub

        Public Sub AddNew()
            CheckOpen() : Commit()
            Dim row As DataRow = mTable.NewRow()
            mTable.Rows.Add(row)
            mBookmarks.Add(row, mTable.Rows.Count)
            mPosBeforeAdd = mPos
            mView.Add(row) : mPos = mView.Count - 1
            mEdit = 2
        End Sub

        Public Sub Update()
            CheckOpen() : Commit()
        End Sub

        Public Sub CancelUpdate()
            CheckOpen()
            If mEdit = EditModeEnum.adEditInProgress Then
                mView(mPos).CancelEdit()
            ElseIf mEdit = 2 Then
                Dim row As DataRow = mView(mPos)
                mView.RemoveAt(mPos) : mBookmarks.Remove(row) : mTable.Rows.Remove(row)
                mPos = mPosBeforeAdd
            End If
            mEdit = 0
        End Sub

        ''' <summary>
        ''' A criteria string; "", 0 or Nothing removes it, and with none set it reads back as 0.
        ''' Setting it moves to the first row that passes.
        ''' </summary>
        Public Property Filter As Object
            Get
                CheckOpen()
                If mFilter = "" Then Return 0
                Return mFilter
            End Get
            Set(ByVal value As Object)
                CheckOpen() : Commit()
                Dim s As String = If(value Is Nothing OrElse IsDBNull(value), "", CStr(value).Trim())
                ' Only 0 is taken as a constant. ADO's other FilterGroupEnum values, such as
                ' adFilterPendingRecords, fail here as criteria text, and an array of bookmarks,
                ' which ADO also accepts, is not supported.
                If s = "0" Then s = ""
                mView = Query(s, mSort)
                mFilter = s : mPos = 0
            End Set
        End Property

        Public Property Sort As String
            Get
                Return mSort
            End Get
            Set(ByVal value As String)
                CheckOpen() : Commit()
                If value Is Nothing Then value = ""
                mView = Query(mFilter, value)
                mSort = value : mPos = 0
            End Set
        End Property

        ''' <summary>
        ''' Identifies a row for as long as the set is open, whatever the filter. Going back to a
        ''' row that the current filter leaves out shows it again in its place, as ADO shows an
        ''' edited row until the filter is set anew.
        ''' </summary>
        Public Property Bookmark As Object
            Get
                Return mBookmarks(CurrentRow())
            End Get
            Set(ByVal value As Object)
                CheckOpen() : Commit()
                Dim n As Integer
                If Not Integer.TryParse(Convert.ToString(value, CultureInfo.InvariantCulture), n) OrElse n < 1 OrElse n > mTable.Rows.Count Then
                    Err.Raise(3001, Src, "Arguments are of the wrong type, are out of acceptable range, or are in conflict with one another. (Bookmark)")
                End If
                Dim row As DataRow = mTable.Rows(n - 1)
                Dim i As Integer = mView.IndexOf(row)
                If i < 0 Then
                    Dim keep As New HashSet(Of DataRow)(mView) From {row}
                    mView = Query("", mSort).Where(AddressOf keep.Contains).ToList()
                    i = mView.IndexOf(row)
                End If
                mPos = i
            End Set
        End Property

        ''' <summary>Searches forward from the current row (after skipping rows); EOF when none matches.</summary>
        Public Sub Find(ByVal Criteria As String, Optional ByVal SkipRecords As Integer = 0,
                        Optional ByVal SearchDirection As SearchDirectionEnum = SearchDirectionEnum.adSearchForward)
            CheckOpen() : Commit()
            ' A backward search raises 3001 here, whereas ADO accepts adSearchBackward. The Start
            ' argument that ADO's Find takes does not exist in this stub, so the search always
            ' begins at the current row.
            If String.IsNullOrWhiteSpace(Criteria) OrElse SearchDirection <> SearchDirectionEnum.adSearchForward Then
                Err.Raise(3001, Src, "Arguments are of the wrong type, are out of acceptable range, or are in conflict with one another.")
            End If
            ' Find uses the same parser as Filter, so AND, OR and parentheses are accepted. ADO's
            ' Find takes a criterion on a single column only and fails on more than one.
            Dim test As Func(Of DataRow, Boolean) = New Criteria(Criteria, mFields).Parse()
            Dim i As Integer = mPos + SkipRecords
            Do While i < mView.Count AndAlso Not test(mView(i))
                i += 1
            Loop
            mPos = Math.Min(i, mView.Count)
        End Sub

        ''' <summary>Writes the rows that pass the filter; an existing file raises error 58.</summary>
        Public Sub Save(ByVal FileName As String, ByVal PersistFormat As PersistFormatEnum)
            CheckOpen() : Commit()
            ' Only XML is written. adPersistADTG, ADO's default binary format, raises 3001 here
            ' instead of being saved.
            If PersistFormat <> PersistFormatEnum.adPersistXML Then Err.Raise(3001, Src, "Arguments are of the wrong type, are out of acceptable range, or are in conflict with one another.")
            If IO.File.Exists(FileName) Then Err.Raise(58, Src, "File already exists. (" & FileName & ")")
            Using stream As New IO.FileStream(FileName, IO.FileMode.CreateNew), w As New XmlTextWriter(stream, New UTF8Encoding(False))
                w.Formatting = Formatting.Indented : w.IndentChar = ControlChars.Tab : w.Indentation = 1 : w.QuoteChar = "'"c
                w.WriteStartElement("xml")
                w.WriteAttributeString("xmlns", "s", Nothing, NsS)
                w.WriteAttributeString("xmlns", "dt", Nothing, NsDt)
                w.WriteAttributeString("xmlns", "rs", Nothing, NsRs)
                w.WriteAttributeString("xmlns", "z", Nothing, NsZ)
                w.WriteStartElement("s", "Schema", NsS)
                w.WriteAttributeString("id", "RowsetSchema")
                w.WriteStartElement("s", "ElementType", NsS)
                w.WriteAttributeString("name", "row")
                w.WriteAttributeString("content", "eltOnly")
                w.WriteAttributeString("rs", "updatable", NsRs, "true")
                Dim number As Integer = 0
                For Each f As Field In mFields
                    number += 1
                    w.WriteStartElement("s", "AttributeType", NsS)
                    w.WriteAttributeString("name", f.Name)
                    w.WriteAttributeString("rs", "number", NsRs, CStr(number))
                    If (f.Attributes And FieldAttributeEnum.adFldIsNullable) <> 0 Then w.WriteAttributeString("rs", "nullable", NsRs, "true")
                    If (f.Attributes And FieldAttributeEnum.adFldMayBeNull) <> 0 Then w.WriteAttributeString("rs", "maybenull", NsRs, "true")
                    w.WriteAttributeString("rs", "write", NsRs, "true")
                    w.WriteStartElement("s", "datatype", NsS)
                    Select Case f.Type
                        Case DataTypeEnum.adVarChar : WriteType(w, "string", "str", f.DefinedSize, 0, False, False)
                        Case DataTypeEnum.adVarWChar : WriteType(w, "string", "", f.DefinedSize, 0, False, False)
                        Case DataTypeEnum.adWChar : WriteType(w, "string", "", f.DefinedSize, 0, True, False)
                        Case DataTypeEnum.adLongVarWChar : WriteType(w, "string", "", f.DefinedSize, 0, False, True)
                        Case DataTypeEnum.adLongVarBinary : WriteType(w, "bin.hex", "", f.DefinedSize, 0, False, True)
                        Case DataTypeEnum.adInteger : WriteType(w, "int", "", 4, 10, True, False)
                        Case DataTypeEnum.adBoolean : WriteType(w, "boolean", "", 2, 0, True, False)
                        Case DataTypeEnum.adDouble : WriteType(w, "float", "", 8, 15, True, False)
                        Case DataTypeEnum.adCurrency : WriteType(w, "i8", "currency", 8, 19, True, False)
                        Case DataTypeEnum.adDate : WriteType(w, "dateTime", "variantdate", 16, 0, True, False)
                        Case DataTypeEnum.adGUID : WriteType(w, "uuid", "", 16, 0, True, False)
                    End Select
                    w.WriteEndElement()
                    w.WriteEndElement()
                Next
                w.WriteStartElement("s", "extends", NsS)
                w.WriteAttributeString("type", "rs:rowbase")
                w.WriteEndElement()
                w.WriteEndElement()
                w.WriteEndElement()
                w.WriteStartElement("rs", "data", NsRs)
                For Each row As DataRow In mView
                    w.WriteStartElement("z", "row", NsZ)
                    For Each f As Field In mFields
                        Dim v As Object = row(f.Name)
                        If IsDBNull(v) Then Continue For
                        w.WriteStartAttribute(f.Name)
                        ' Tabs are written as character references, which attribute value
                        ' normalization would otherwise turn into spaces.
                        Dim parts As String() = ToXml(f.Type, v).Split(ControlChars.Tab)
                        For p As Integer = 0 To parts.Length - 1
                            If p > 0 Then w.WriteCharEntity(ControlChars.Tab)
                            w.WriteString(parts(p))
                        Next
                        w.WriteEndAttribute()
                    Next
                    w.WriteEndElement()
                Next
                w.WriteEndElement()
                w.WriteEndElement()
            End Using
        End Sub

        Private Shared Sub WriteType(ByVal w As XmlWriter, ByVal type As String, ByVal dbType As String, ByVal maxLength As Integer,
                                     ByVal precision As Integer, ByVal fixedLength As Boolean, ByVal isLong As Boolean)
            w.WriteAttributeString("dt", "type", NsDt, type)
            If dbType <> "" Then w.WriteAttributeString("rs", "dbtype", NsRs, dbType)
            w.WriteAttributeString("dt", "maxLength", NsDt, CStr(maxLength))
            If precision > 0 Then w.WriteAttributeString("rs", "precision", NsRs, CStr(precision))
            If fixedLength Then w.WriteAttributeString("rs", "fixedlength", NsRs, "true")
            If isLong Then w.WriteAttributeString("rs", "long", NsRs, "true")
        End Sub

        Private Shared Function ToXml(ByVal type As DataTypeEnum, ByVal v As Object) As String
            Select Case type
                Case DataTypeEnum.adBoolean : Return If(CBool(v), "True", "False")
                Case DataTypeEnum.adDate : Return CDate(v).ToString("yyyy-MM-dd\THH:mm:ss", CultureInfo.InvariantCulture)
                Case DataTypeEnum.adDouble : Return CDbl(v).ToString("R", CultureInfo.InvariantCulture)
                Case DataTypeEnum.adLongVarBinary : Return BitConverter.ToString(DirectCast(v, Byte())).Replace("-", "")
                Case Else : Return Convert.ToString(v, CultureInfo.InvariantCulture)
            End Select
        End Function

        Private Shared Function FromXml(ByVal type As DataTypeEnum, ByVal s As String) As Object
            Dim inv As CultureInfo = CultureInfo.InvariantCulture
            Select Case type
                Case DataTypeEnum.adBoolean : Return s.Equals("true", StringComparison.OrdinalIgnoreCase) OrElse s = "1" OrElse s = "-1"
                Case DataTypeEnum.adInteger : Return Integer.Parse(s, inv)
                Case DataTypeEnum.adDouble : Return Double.Parse(s, NumberStyles.Float, inv)
                Case DataTypeEnum.adCurrency : Return Decimal.Parse(s, NumberStyles.Float, inv)
                Case DataTypeEnum.adDate : Return Date.Parse(s, inv)
                Case DataTypeEnum.adLongVarBinary
                    Dim b(s.Length \ 2 - 1) As Byte
                    For i As Integer = 0 To b.Length - 1
                        b(i) = Convert.ToByte(s.Substring(2 * i, 2), 16)
                    Next
                    Return b
                Case Else : Return s
            End Select
        End Function

        ''' <summary>Reads ADO's XML format: the columns from s:Schema, the rows from rs:data.</summary>
        Private Sub Load(ByVal fileName As String)
            Dim doc As New XmlDocument()
            Try
                Using stream As New IO.FileStream(fileName, IO.FileMode.Open, IO.FileAccess.Read)
                    doc.Load(stream)
                End Using
            Catch ex As IO.IOException
                Err.Raise(-2147287038, Src, "File could not be opened. (" & fileName & ")")
            Catch ex As XmlException
                Err.Raise(-2147467259, Src, "Recordset cannot be created. Source XML is incomplete or invalid. (" & ex.Message & ")")
            End Try
            Dim ns As New XmlNamespaceManager(doc.NameTable)
            ns.AddNamespace("s", NsS) : ns.AddNamespace("rs", NsRs) : ns.AddNamespace("z", NsZ)
            Dim byAttribute As New Dictionary(Of String, Field)
            For Each at As XmlElement In doc.SelectNodes("/*/s:Schema/s:ElementType/s:AttributeType", ns)
                Dim dtNode As XmlElement = If(DirectCast(at.SelectSingleNode("s:datatype", ns), XmlElement), at)
                Dim dtType As String = dtNode.GetAttribute("type", NsDt)
                Dim dbType As String = dtNode.GetAttribute("dbtype", NsRs)
                Dim size As Integer
                Integer.TryParse(dtNode.GetAttribute("maxLength", NsDt), size)
                Dim t As DataTypeEnum
                Select Case dtType
                    Case "int" : t = DataTypeEnum.adInteger
                    Case "boolean" : t = DataTypeEnum.adBoolean
                    Case "float", "r8" : t = DataTypeEnum.adDouble
                    Case "i8" : t = If(dbType = "currency", DataTypeEnum.adCurrency, DataTypeEnum.adDouble)
                    Case "dateTime", "date" : t = DataTypeEnum.adDate
                    Case "uuid" : t = DataTypeEnum.adGUID
                    Case "bin.hex" : t = DataTypeEnum.adLongVarBinary
                    Case Else
                        If dtNode.GetAttribute("long", NsRs) = "true" OrElse dtType <> "string" Then
                            t = DataTypeEnum.adLongVarWChar
                        ElseIf dbType = "str" Then
                            t = DataTypeEnum.adVarChar
                        ElseIf dtNode.GetAttribute("fixedlength", NsRs) = "true" Then
                            t = DataTypeEnum.adWChar
                        Else
                            t = DataTypeEnum.adVarWChar
                        End If
                End Select
                Dim attrib As FieldAttributeEnum = 0
                If at.GetAttribute("nullable", NsRs) = "true" Then attrib = attrib Or FieldAttributeEnum.adFldIsNullable
                If at.GetAttribute("maybenull", NsRs) = "true" Then attrib = attrib Or FieldAttributeEnum.adFldMayBeNull
                ' A name that is not a valid XML name is stored in rs:name.
                Dim realName As String = If(at.HasAttribute("name", NsRs), at.GetAttribute("name", NsRs), at.GetAttribute("name"))
                mFields.Append(realName, t, size, attrib)
                byAttribute(at.GetAttribute("name")) = mFields(realName)
            Next
            If mFields.Count = 0 Then Err.Raise(-2147467259, Src, "Recordset cannot be created. Source XML is incomplete or invalid. (no columns)")
            ' Elements under rs:update and rs:delete are not read. Rows under rs:insert come back
            ' as ordinary rows, whereas ADO restores all of these as pending batch changes. Save
            ' here writes every row as a plain z:row.
            For Each zRow As XmlElement In doc.SelectNodes("/*/rs:data/z:row | /*/rs:data/rs:insert/z:row", ns)
                Dim row As DataRow = mTable.NewRow()
                For Each a As XmlAttribute In zRow.Attributes
                    Dim f As Field = Nothing
                    If a.NamespaceURI = "" AndAlso byAttribute.TryGetValue(a.LocalName, f) Then
                        Try
                            row(f.Name) = FromXml(f.Type, a.Value)
                        Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is OverflowException OrElse TypeOf ex Is ArgumentException
                            Err.Raise(-2147467259, Src, "Recordset cannot be created. Source XML is incomplete or invalid. (" & f.Name & "='" & a.Value & "')")
                        End Try
                    End If
                Next
                mTable.Rows.Add(row)
                mBookmarks.Add(row, mTable.Rows.Count)
            Next
        End Sub

        ''' <summary>The row that Field.Value reads; raises 3021 at EOF.</summary>
        Friend Function CurrentRow() As DataRow
            CheckOpen()
            If mPos >= mView.Count Then NoCurrentRecord()
            Return mView(mPos)
        End Function

        ''' <summary>The row that Field.Value writes: an existing row goes into edit until Update or a move.</summary>
        Friend Function EditRow() As DataRow
            Dim row As DataRow = CurrentRow()
            If mEdit = 0 Then
                row.BeginEdit()
                mEdit = EditModeEnum.adEditInProgress
            End If
            Return row
        End Function

        Private Sub Commit()
            If mEdit = EditModeEnum.adEditInProgress Then mView(mPos).EndEdit()
            mEdit = 0
        End Sub

        Private Sub CheckOpen()
            If Not mOpen Then Err.Raise(3704, Src, "Operation is not allowed when the object is closed.")
        End Sub

        Private Sub NoCurrentRecord()
            Err.Raise(3021, Src, "Either BOF or EOF is True, or the current record has been deleted. Requested operation requires a current record.")
        End Sub

        ''' <summary>
        ''' The rows, in insertion order or sorted, that pass the criteria. Criteria and sort are
        ''' evaluated here rather than by DataTable.Select, which under Mono slows down badly once
        ''' rows are edited between selects.
        ''' </summary>
        Private Function Query(ByVal criteria As String, ByVal sort As String) As List(Of DataRow)
            Dim rows As IEnumerable(Of DataRow) = mTable.Rows.Cast(Of DataRow)()
            If criteria <> "" Then rows = rows.Where(New Criteria(criteria, mFields).Parse())
            If sort <> "" Then rows = rows.OrderBy(Function(r) r, SortOrder(sort))
            Return rows.ToList()
        End Function

        ''' <summary>Sort: names with an optional ASC or DESC, separated by commas; nulls first.</summary>
        Private Function SortOrder(ByVal sort As String) As IComparer(Of DataRow)
            Dim keys As New List(Of Tuple(Of DataColumn, Integer))
            For Each part As String In sort.Split(","c)
                Dim words As String() = part.Trim().Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
                If words.Length = 0 OrElse words.Length > 2 OrElse (words.Length = 2 AndAlso Not {"ASC", "DESC"}.Contains(words(1).ToUpperInvariant())) Then BadArgument(sort)
                Dim name As String = words(0).Trim("["c, "]"c)
                If Not mTable.Columns.Contains(name) Then BadArgument(sort)
                keys.Add(Tuple.Create(mTable.Columns(name), If(words.Length = 2 AndAlso words(1).ToUpperInvariant() = "DESC", -1, 1)))
            Next
            Return Comparer(Of DataRow).Create(
                Function(a, b)
                    For Each k As Tuple(Of DataColumn, Integer) In keys
                        Dim x As Object = a(k.Item1), y As Object = b(k.Item1)
                        Dim c As Integer = If(IsDBNull(x), If(IsDBNull(y), 0, -1), If(IsDBNull(y), 1, CompareValues(x, y)))
                        If c <> 0 Then Return c * k.Item2
                    Next
                    Return 0
                End Function)
        End Function

        ''' <summary>Strings compare without regard to case, as in ADO's Find and Filter.</summary>
        Private Shared Function CompareValues(ByVal x As Object, ByVal y As Object) As Integer
            If TypeOf x Is String Then Return String.Compare(CStr(x), CStr(y), CultureInfo.CurrentCulture, CompareOptions.IgnoreCase)
            Return DirectCast(x, IComparable).CompareTo(y)
        End Function

        Private Shared Sub BadArgument(ByVal what As String)
            Err.Raise(3001, Src, "Arguments are of the wrong type, are out of acceptable range, or are in conflict with one another. (" & what & ")")
        End Sub

        ''' <summary>
        ''' ADO criteria: "name op value" clauses joined by AND and OR, with parentheses. A name may
        ''' be in brackets; op is =, &lt;&gt;, &lt;, &gt;, &lt;=, &gt;= or LIKE (with * or % at either
        ''' end); a value is 'text' (quotes doubled inside), #date#, a number, TRUE, FALSE, NULL or
        ''' an unquoted {GUID}. The value is converted to the field's type; a null field passes
        ''' only "= NULL".
        ''' </summary>
        Private Class Criteria
            Private ReadOnly mText As String
            Private ReadOnly mFields As Fields
            Private mAt As Integer

            Public Sub New(ByVal text As String, ByVal fields As Fields)
                mText = text : mFields = fields
            End Sub

            Public Function Parse() As Func(Of DataRow, Boolean)
                Dim test As Func(Of DataRow, Boolean) = ParseOr()
                SkipSpace()
                If mAt < mText.Length Then BadArgument(mText)
                Return test
            End Function

            ''' <summary>
            ''' AND binds tighter than OR here, and any grouping in parentheses is accepted. ADO's
            ''' Filter gives the two operators equal precedence, and it rejects a group joined by OR
            ''' that is then combined with another clause by AND.
            ''' </summary>
            Private Function ParseOr() As Func(Of DataRow, Boolean)
                Dim test As Func(Of DataRow, Boolean) = ParseAnd()
                Do While TakeWord("OR")
                    Dim a As Func(Of DataRow, Boolean) = test, b As Func(Of DataRow, Boolean) = ParseAnd()
                    test = Function(r) a(r) OrElse b(r)
                Loop
                Return test
            End Function

            Private Function ParseAnd() As Func(Of DataRow, Boolean)
                Dim test As Func(Of DataRow, Boolean) = ParseClause()
                Do While TakeWord("AND")
                    Dim a As Func(Of DataRow, Boolean) = test, b As Func(Of DataRow, Boolean) = ParseClause()
                    test = Function(r) a(r) AndAlso b(r)
                Loop
                Return test
            End Function

            Private Function ParseClause() As Func(Of DataRow, Boolean)
                SkipSpace()
                If Take("(") Then
                    Dim inner As Func(Of DataRow, Boolean) = ParseOr()
                    SkipSpace()
                    If Not Take(")") Then BadArgument(mText)
                    Return inner
                End If
                Dim name As String
                If Take("[") Then
                    name = ReadWhile(Function(c) c <> "]"c)
                    If Not Take("]") Then BadArgument(mText)
                Else
                    name = ReadWhile(Function(c) Char.IsLetterOrDigit(c) OrElse c = "_"c)
                End If
                Dim field As Field = Nothing
                For Each f As Field In mFields
                    If String.Equals(f.Name, name, StringComparison.OrdinalIgnoreCase) Then field = f
                Next
                If field Is Nothing Then BadArgument(mText)
                SkipSpace()
                Dim op As String
                If TakeWord("LIKE") Then
                    op = "LIKE"
                Else
                    op = ReadWhile(Function(c) c = "="c OrElse c = "<"c OrElse c = ">"c)
                    If Not {"=", "<>", "<", ">", "<=", ">="}.Contains(op) Then BadArgument(mText)
                End If
                Dim value As Object = ReadValue()
                Dim column As DataColumn = field.Column
                If IsDBNull(value) Then
                    If op = "=" Then Return Function(r) IsDBNull(r(column))
                    If op = "<>" Then Return Function(r) Not IsDBNull(r(column))
                    BadArgument(mText)
                End If
                If op = "LIKE" Then
                    Dim pattern As New Regex("^" & Regex.Escape(CStr(value)).Replace("\*", ".*").Replace("%", ".*") & "$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                    Return Function(r) Not IsDBNull(r(column)) AndAlso pattern.IsMatch(CStr(r(column)))
                End If
                Dim target As Object = Nothing
                Try
                    target = field.Coerce(value)
                Catch ex As Exception When TypeOf ex Is InvalidCastException OrElse TypeOf ex Is FormatException OrElse TypeOf ex Is OverflowException
                    BadArgument(mText)
                End Try
                Return Function(r)
                           Dim v As Object = r(column)
                           If IsDBNull(v) Then Return False
                           Dim c As Integer = CompareValues(v, target)
                           Select Case op
                               Case "=" : Return c = 0
                               Case "<>" : Return c <> 0
                               Case "<" : Return c < 0
                               Case ">" : Return c > 0
                               Case "<=" : Return c <= 0
                               Case Else : Return c >= 0
                           End Select
                       End Function
            End Function

            Private Function ReadValue() As Object
                SkipSpace()
                If Take("'") Then
                    Dim sb As New StringBuilder()
                    Do
                        If mAt >= mText.Length Then BadArgument(mText)
                        If mText(mAt) = "'"c Then
                            mAt += 1
                            If mAt >= mText.Length OrElse mText(mAt) <> "'"c Then Return sb.ToString()
                        End If
                        sb.Append(mText(mAt))
                        mAt += 1
                    Loop
                End If
                If Take("#") Then
                    Dim d As String = ReadWhile(Function(c) c <> "#"c)
                    Dim result As Date
                    If Not Take("#") OrElse Not Date.TryParse(d, CultureInfo.InvariantCulture, DateTimeStyles.None, result) Then BadArgument(mText)
                    Return result
                End If
                If Take("{") Then
                    Dim g As String = ReadWhile(Function(c) c <> "}"c)
                    If Not Take("}") Then BadArgument(mText)
                    Return "{" & g & "}"
                End If
                Dim word As String = ReadWhile(Function(c) Char.IsLetterOrDigit(c) OrElse c = "."c OrElse c = "-"c OrElse c = "+"c)
                Select Case word.ToUpperInvariant()
                    Case "TRUE" : Return True
                    Case "FALSE" : Return False
                    Case "NULL" : Return DBNull.Value
                End Select
                Dim number As Double
                If Not Double.TryParse(word, NumberStyles.Float, CultureInfo.InvariantCulture, number) Then BadArgument(mText)
                Return number
            End Function

            Private Sub SkipSpace()
                Do While mAt < mText.Length AndAlso Char.IsWhiteSpace(mText(mAt))
                    mAt += 1
                Loop
            End Sub

            Private Function Take(ByVal token As String) As Boolean
                If String.CompareOrdinal(mText, mAt, token, 0, token.Length) <> 0 Then Return False
                mAt += token.Length
                Return True
            End Function

            ''' <summary>A keyword, in any case, that is not the start of a longer name.</summary>
            Private Function TakeWord(ByVal word As String) As Boolean
                SkipSpace()
                Dim past As Integer = mAt + word.Length
                If past > mText.Length OrElse String.Compare(mText, mAt, word, 0, word.Length, StringComparison.OrdinalIgnoreCase) <> 0 Then Return False
                If past < mText.Length AndAlso (Char.IsLetterOrDigit(mText(past)) OrElse mText(past) = "_"c) Then Return False
                mAt = past
                Return True
            End Function

            Private Function ReadWhile(ByVal accept As Func(Of Char, Boolean)) As String
                Dim start As Integer = mAt
                Do While mAt < mText.Length AndAlso accept(mText(mAt))
                    mAt += 1
                Loop
                Return mText.Substring(start, mAt - start)
            End Function
        End Class
    End Class

End Namespace
