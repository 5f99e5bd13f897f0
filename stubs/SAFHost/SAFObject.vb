' Stand-in for the host application (the SAF business application), which cannot be had here and is
' not rebuilt: no business rules, scripts or recalculation (Execute does nothing). This file: a
' set of records (ISAFObject), either a type's rows or the read-only result of a SQL query.
Imports Mono.Data.Sqlite
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib

Namespace Mellaria.SAF.SAFHost

    ''' <summary>The records of a type (filter, order) or of a SQL query, read into memory, with a
    ''' cursor. Link fields give the linked records as another SAFObject.</summary>
    Public Class SAFObject
        Implements ISAFObject

        Private ReadOnly mServer As SAFServer
        Private ReadOnly mType As SAFTypeInfo   ' Nothing for a SQL result
        Private ReadOnly mSQL As String
        Private ReadOnly mOrder As String
        Private ReadOnly mParent As ISAFObject
        Private mFilter As String
        Private mParams As Dictionary(Of String, Object)
        Private mFields As SAFFields
        Private mRows As List(Of Dictionary(Of String, Object))
        Private mPos As Integer
        Private mNew As Dictionary(Of String, Object)   ' the record being added, until Update
        Private ReadOnly mChanged As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Private mValid As Boolean = True
        Private mError As String = ""
        Private mRestricted As Boolean

        Friend Sub New(server As SAFServer, type As SAFTypeInfo, filter As String, order As String, params As Dictionary(Of String, Object), parent As ISAFObject)
            mServer = server
            mType = type
            mFields = type.Fields
            mFilter = If(filter, "")
            mOrder = If(order, "")
            mParams = params
            mParent = parent
            Load()
        End Sub

        Friend Sub New(server As SAFServer, sql As String)
            mServer = server
            mSQL = sql
            mFilter = ""
            mOrder = ""
            Load()
        End Sub

        Private Sub Load()
            Dim rs As SAFResult
            If mType Is Nothing Then
                rs = mServer.Query(mSQL, Nothing, Nothing)
                mFields = New SAFFields(rs.Columns)
            Else
                rs = mServer.Query("SELECT * FROM " & mType.Source & If(mFilter.Trim() = "", "", " WHERE (" & mFilter & ")") &
                                   " ORDER BY " & If(mOrder.Trim() = "", "ID", mOrder), mParams, mType)
            End If
            mRows = rs.Rows
            mPos = 0
            mNew = Nothing
            mChanged.Clear()
        End Sub

        ''' <summary>The current record: the one being added, else the one at the cursor.</summary>
        Private ReadOnly Property Row As Dictionary(Of String, Object)
            Get
                If mNew IsNot Nothing Then Return mNew
                Return If(mPos < mRows.Count, mRows(mPos), Nothing)
            End Get
        End Property

        Public ReadOnly Property SAFType As String Implements ISAFObject.SAFType
            Get
                Return If(mType Is Nothing, "", mType.Name)
            End Get
        End Property

        ''' <summary>A column's value (Nothing for NULL and at EOF), or for a link the linked records.
        ''' A dotted name follows links: "GDocument.DocName".</summary>
        Public Property Field(Name As String) As Object Implements ISAFObject.Field
            Get
                Dim r = Row
                If r Is Nothing Then Return Nothing
                Dim dot = Name.IndexOf("."c)
                If dot > 0 Then Return CType(Field(Name.Substring(0, dot)), ISAFObject).Field(Name.Substring(dot + 1))
                Dim v As Object = Nothing
                If r.TryGetValue(Name, v) Then Return v
                Dim link = If(mType Is Nothing, Nothing, mType.FindLink(Name))
                If link Is Nothing Then Throw New ArgumentException("There is no field '" & Name & "' in " & SAFType & ".")
                ' The target records whose target field equals this record's source field.
                Dim key As Object = Nothing
                r.TryGetValue(link.LinkProperty.Value, key)
                Dim target = mServer.FindType(link.LinkObject)
                If target Is Nothing Then Throw New InvalidOperationException("The link " & Name & " points at " & link.LinkObject & ", which has no table.")
                Dim filter = If(key Is Nothing, "0=1", If(link.LinkQuery = "", link.LinkProperty.Name & "=<?>", link.LinkQuery).Replace("<?>", "@link"))
                Return New SAFObject(mServer, target, filter, "", SAFServer.Params("@link", key), Me)
            End Get
            Set(value As Object)
                If mType Is Nothing Then Throw New InvalidOperationException("The result of a SQL query is read-only.")
                Dim r = Row
                Dim c = mType.FindColumn(Name)
                If r Is Nothing Then Throw New InvalidOperationException("There is no current record in " & SAFType & ".")
                If c Is Nothing Then Throw New ArgumentException("There is no column '" & Name & "' in " & SAFType & ".")
                r(c.Name) = If(IsDBNull(value), Nothing, value)
                mChanged.Add(c.Name)
            End Set
        End Property

        Public ReadOnly Property Fields As ISAFFields Implements ISAFObject.Fields
            Get
                Return mFields
            End Get
        End Property

        ''' <summary>saboRestricted is kept as set; saboIDTName (= NameAttribute) is the type's name;
        ''' saoaErrorString is the error of the last failed Update.</summary>
        Public Property Attributes(Attribute As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
            Get
                Select Case Attribute
                    Case ISAFObjectAttributeEnum.saboRestricted : Return mRestricted
                    Case ISAFObjectAttributeEnum.saboIDTName : Return SAFType
                    Case ISAFObjectAttributeEnum.saoaErrorString : Return mError
                End Select
                Return Nothing
            End Get
            Set(value As Object)
                If Attribute = ISAFObjectAttributeEnum.saboRestricted Then mRestricted = CBool(value)
            End Set
        End Property

        Public Sub FirstRec() Implements ISAFObject.FirstRec
            mNew = Nothing
            mPos = 0
        End Sub

        Public Sub NextRec() Implements ISAFObject.NextRec
            mNew = Nothing
            If mPos < mRows.Count Then mPos += 1
        End Sub

        Public ReadOnly Property EOF As Boolean Implements ISAFObject.EOF
            Get
                Return mNew Is Nothing AndAlso mPos >= mRows.Count
            End Get
        End Property

        Public ReadOnly Property BOF As Boolean Implements ISAFObject.BOF
            Get
                Return mNew Is Nothing AndAlso mRows.Count = 0
            End Get
        End Property

        ''' <summary>Starts a new record; Update inserts it.</summary>
        Public Sub AddNew() Implements ISAFObject.AddNew
            If mType Is Nothing Then Throw New InvalidOperationException("The result of a SQL query is read-only.")
            mNew = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            For Each c In mType.Columns
                mNew(c.Name) = Nothing
            Next
            mChanged.Clear()
        End Sub

        ''' <summary>Writes the record (a new one gets its ID) and reads it back. A broken
        ''' constraint (a unique code taken twice) leaves IsValid False and the error text in
        ''' Attributes(saoaErrorString).</summary>
        Public Sub Update() Implements ISAFObject.Update
            If mType Is Nothing Then Throw New InvalidOperationException("The result of a SQL query is read-only.")
            Dim r = Row
            If r Is Nothing Then Throw New InvalidOperationException("There is no current record in " & SAFType & ".")
            Try
                Dim id = mServer.SaveRow(mType, r, mChanged, mNew IsNot Nothing)
                Dim saved = mServer.Query("SELECT * FROM " & mType.Source & " WHERE ID=@id", SAFServer.Params("@id", id), mType).Rows(0)
                If mNew Is Nothing Then
                    mRows(mPos) = saved
                Else
                    mRows.Add(saved)
                    mPos = mRows.Count - 1
                    mNew = Nothing
                End If
                mChanged.Clear()
                mValid = True
                mError = ""
            Catch ex As SqliteException
                mValid = False
                mError = If(ex.Message.Contains("UNIQUE"), mServer.Translate("Err_MustBeUnique", SAFLanguageEnum.salUser, SAFLanguageEnum.salDefault) & ": ", "") &
                         ex.Message.Replace(vbLf, " ")
            End Try
        End Sub

        Public ReadOnly Property IsValid As Boolean Implements ISAFObject.IsValid
            Get
                Return mValid
            End Get
        End Property

        Public ReadOnly Property Count As Integer Implements ISAFObject.Count
            Get
                Return mRows.Count
            End Get
        End Property

        ''' <summary>Moves to the first record from the current one on that meets the criteria (a SQL
        ''' condition); at EOF and False when there is none.</summary>
        Public Function Find(Criteria As String, Direction As SAFFindDirectionEnum) As Boolean Implements ISAFObject.Find
            If mType Is Nothing Then Throw New NotSupportedException("Find works on the records of a type.")
            mNew = Nothing
            Dim ids As New HashSet(Of Object)(mServer.Query("SELECT ID FROM " & mType.Source & " WHERE " & If(mFilter.Trim() = "", "", "(" & mFilter & ") AND ") &
                                                            "(" & Criteria & ")", mParams, mType).Rows.Select(Function(x) x("ID")))
            While mPos < mRows.Count AndAlso Not ids.Contains(mRows(mPos)("ID"))
                mPos += 1
            End While
            Return mPos < mRows.Count
        End Function

        ''' <summary>The host's business methods are not rebuilt: nothing happens.</summary>
        Public Function Execute(Method As String, Params As ISAFParams, Flags As Integer) As Object Implements ISAFObject.Execute
            Return Nothing
        End Function

        Public ReadOnly Property SAFConnect As ISAFConnect Implements ISAFObject.SAFConnect
            Get
                Return mServer.SAFConnect
            End Get
        End Property

        ''' <summary>Setting the filter reads the records again.</summary>
        Public Property Filter As String Implements ISAFObject.Filter
            Get
                Return mFilter
            End Get
            Set(value As String)
                If mType Is Nothing Then Throw New NotSupportedException("A SQL result cannot be filtered.")
                mFilter = If(value, "")
                mParams = Nothing
                Load()
            End Set
        End Property

        ''' <summary>For linked records, the record set they were reached from.</summary>
        Public ReadOnly Property Parent As ISAFObject Implements ISAFObject.Parent
            Get
                Return mParent
            End Get
        End Property

        Public ReadOnly Property Order As String Implements ISAFObject.Order
            Get
                Return mOrder
            End Get
        End Property
    End Class

End Namespace
