' Stand-in for the host application (the SAF business application), which cannot be had here and is
' not rebuilt: no business rules, scripts or recalculation. This file: a type's fields (table
' columns and links from SAFLinks) as ISAFFields / ISAFField / ISAFLinkProperty.
Imports Mellaria.SAF.SAFTypeLibNET

Namespace Mellaria.SAF.SAFHost

    ''' <summary>The fields of a type or of a SQL result, looked up without regard to case.</summary>
    Public Class SAFFields
        Implements ISAFFields

        Private ReadOnly mList As New List(Of SAFField)
        Private ReadOnly mByName As New Dictionary(Of String, SAFField)(StringComparer.OrdinalIgnoreCase)

        Friend Sub New(fields As IEnumerable(Of SAFField))
            For Each f In fields
                If Not mByName.ContainsKey(f.Name) Then mList.Add(f) : mByName.Add(f.Name, f)
            Next
        End Sub

        Default Public ReadOnly Property Item(Name As String) As ISAFField Implements ISAFFields.Item
            Get
                Return Find(Name)
            End Get
        End Property

        ''' <summary>The field, or an error naming the missing field.</summary>
        Friend Function Find(name As String) As SAFField
            Dim f As SAFField = Nothing
            If name IsNot Nothing AndAlso mByName.TryGetValue(name, f) Then Return f
            Throw New ArgumentException("There is no field '" & name & "'.")
        End Function

        Public Function Exists(Name As String) As Boolean Implements ISAFFields.Exists
            Return Name IsNot Nothing AndAlso mByName.ContainsKey(Name)
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mList.GetEnumerator()
        End Function
    End Class

    ''' <summary>A table column, or a link (FTProxy) to the records of another type.</summary>
    Public Class SAFField
        Implements ISAFField

        Private ReadOnly mName As String
        Private ReadOnly mType As SAFDataType
        Private ReadOnly mSize As Integer
        Private ReadOnly mDesign As Boolean
        Private ReadOnly mLinkAttributes As Integer
        Private ReadOnly mLinkObject As String = ""
        Private ReadOnly mLinkQuery As String = ""
        Private ReadOnly mLinkProperty As SAFLinkProperty
        ''' <summary>The table that holds the column (GDocument for a document's header columns).</summary>
        Friend ReadOnly Table As String

        ''' <summary>A column; its type comes from the declared SQL type. Not design items: ID and
        ''' the foreign keys (INTEGER columns ID&lt;Name&gt;), for which the export writes codes, and the
        ''' time stamp TS, which the export adds itself for the types that carry it.</summary>
        Friend Sub New(name As String, declaredType As String, table As String)
            mName = name
            Me.Table = table
            mType = DataType(declaredType, mSize)
            mDesign = Not ((name.StartsWith("ID", StringComparison.OrdinalIgnoreCase) AndAlso mType = SAFDataType.FTInteger) OrElse
                           name.Equals("TS", StringComparison.OrdinalIgnoreCase))
        End Sub

        ''' <summary>A link: Value is the source field, Name the target's field.</summary>
        Friend Sub New(name As String, linkObject As String, srcField As String, tgtField As String, linkAttributes As Integer, linkQuery As String)
            mName = name
            mType = SAFDataType.FTProxy
            mLinkObject = linkObject
            mLinkProperty = New SAFLinkProperty(tgtField, srcField)
            mLinkAttributes = linkAttributes
            mLinkQuery = If(linkQuery, "")
        End Sub

        Friend ReadOnly Property IsLink As Boolean
            Get
                Return mType = SAFDataType.FTProxy
            End Get
        End Property

        ''' <summary>The SAF data type of a declared SQL type; Size gets a VARCHAR's length.</summary>
        Friend Shared Function DataType(declaredType As String, ByRef size As Integer) As SAFDataType
            Dim t = If(declaredType, "").ToUpperInvariant().Trim()
            Dim p = t.IndexOf("("c)
            If p >= 0 Then
                Integer.TryParse(t.Substring(p + 1).TrimEnd(")"c, " "c), size)
                t = t.Substring(0, p).Trim()
            End If
            Select Case t
                Case "INTEGER", "INT", "BIGINT" : Return SAFDataType.FTInteger
                Case "TEXT" : Return SAFDataType.FTText
                Case "REAL", "FLOAT", "DOUBLE" : Return SAFDataType.FTFloat
                Case "MONEY" : Return SAFDataType.FTCurrency
                Case "BIT", "BOOLEAN" : Return SAFDataType.FTBoolean
                Case "DATETIME", "DATE" : Return SAFDataType.FTDateTime2
                Case "GUID" : Return SAFDataType.FTSAFGUID
                Case "BLOB" : Return SAFDataType.FTFormattedMemo
                Case Else : Return SAFDataType.FTString
            End Select
        End Function

        Public ReadOnly Property Name As String Implements ISAFField.Name
            Get
                Return mName
            End Get
        End Property

        Public ReadOnly Property FType As SAFDataType Implements ISAFField.FType
            Get
                Return mType
            End Get
        End Property

        Public ReadOnly Property Size As Integer Implements ISAFField.Size
            Get
                Return mSize
            End Get
        End Property

        ''' <summary>FADesignItem as described at the constructor; FAIgnoreAttr and SAFFA_Exclusion never.</summary>
        Public ReadOnly Property Attributes(Attribute As ISAFFieldAttributeEnum) As Object Implements ISAFField.Attributes
            Get
                Return Attribute = ISAFFieldAttributeEnum.FADesignItem AndAlso mDesign AndAlso Not IsLink
            End Get
        End Property

        Public ReadOnly Property LinkAttributes As Integer Implements ISAFField.LinkAttributes
            Get
                Return mLinkAttributes
            End Get
        End Property

        Public ReadOnly Property LinkObject As String Implements ISAFField.LinkObject
            Get
                Return mLinkObject
            End Get
        End Property

        Public ReadOnly Property LinkProperty As ISAFLinkProperty Implements ISAFField.LinkProperty
            Get
                Return mLinkProperty
            End Get
        End Property

        Public ReadOnly Property LinkQuery As String Implements ISAFField.LinkQuery
            Get
                Return mLinkQuery
            End Get
        End Property
    End Class

    Public Class SAFLinkProperty
        Implements ISAFLinkProperty

        Private ReadOnly mName, mValue As String

        Friend Sub New(name As String, value As String)
            mName = name
            mValue = value
        End Sub

        ''' <summary>The target's field (ID for a reference, ID&lt;Parent&gt; for a child list).</summary>
        Public ReadOnly Property Name As String Implements ISAFLinkProperty.Name
            Get
                Return mName
            End Get
        End Property

        ''' <summary>The source field (ID&lt;Name&gt; for a reference, ID for a child list).</summary>
        Public ReadOnly Property Value As String Implements ISAFLinkProperty.Value
            Get
                Return mValue
            End Get
        End Property
    End Class

    ''' <summary>What the stand-in knows of a type: its table(s), kind, columns and links.</summary>
    Friend Class SAFTypeInfo
        Public Name As String
        Public Kind As String
        ''' <summary>The FROM source: the table, or for a document the join with its GDocument header.</summary>
        Public Source As String
        ''' <summary>The tables written on Update, header first.</summary>
        Public Tables As New List(Of String)
        Public Columns As New List(Of SAFField)
        Public Fields As SAFFields

        Public Function FindColumn(name As String) As SAFField
            Return Columns.Find(Function(c) String.Equals(c.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Function FindLink(name As String) As SAFField
            If Not Fields.Exists(name) Then Return Nothing
            Dim f = Fields.Find(name)
            Return If(f.IsLink, f, Nothing)
        End Function
    End Class

End Namespace
