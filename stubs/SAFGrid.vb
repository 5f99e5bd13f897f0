' Stand-in for the host's grid library Mellaria.SAF.SAFGrid, which cannot be had here.
' Written from the plug-in's caller (frmImpOptions): SGrid is a DataGridView in virtual mode that shows
' and edits the cells of an SGXArray; the designer's other grid properties are accepted.
Namespace Mellaria.SAF.SAFGrid

    Public Enum SGridDataModeConstants
        SGridBound = 0
    End Enum

    Public Enum MarqueeStyleConstants
        SGridClassic2 = 0
    End Enum

    ''' <summary>A two-dimensional array of values: rows 0 to UpperBound(1), columns 0 to UpperBound(2).</summary>
    Public Class SGXArray
        Private mData As Object(,)

        Public Sub ReDimArray(rowUBound As Integer, colUBound As Integer)
            ReDim mData(rowUBound, colUBound)
        End Sub

        Public Property Value(row As Integer, col As Integer) As Object
            Get
                Return mData(row, col)
            End Get
            Set(v As Object)
                mData(row, col) = v
            End Set
        End Property

        ''' <summary>The last index of a dimension (1 = rows, 2 = columns); -1 when empty.</summary>
        Public Function UpperBound(dimension As Integer) As Integer
            If mData Is Nothing Then Return -1
            Return mData.GetUpperBound(dimension - 1)
        End Function
    End Class

    ''' <summary>
    ''' Shows the rows of Array in the columns that the form adds (grid column i is array column i),
    ''' and writes cell edits back into Array.
    ''' </summary>
    Public Class SGrid
        Inherits DataGridView

        Private mArray As SGXArray

        Public Sub New()
            VirtualMode = True
        End Sub

        ''' <summary>
        ''' The grid's columns, found by name ignoring case as .NET's DataGridView does; Mono's compares
        ''' exactly, and frmImpOptions adds "Code" but reads Columns("code").
        ''' </summary>
        Public Class ColumnCollection
            Inherits DataGridViewColumnCollection

            Public Sub New(grid As DataGridView)
                MyBase.New(grid)
            End Sub

            Default Public Overloads ReadOnly Property Item(columnName As String) As DataGridViewColumn
                Get
                    For Each c As DataGridViewColumn In Me
                        If String.Equals(c.Name, columnName, StringComparison.OrdinalIgnoreCase) Then Return c
                    Next
                    Return Nothing
                End Get
            End Property
        End Class

        Protected Overrides Function CreateColumnsInstance() As DataGridViewColumnCollection
            Return New ColumnCollection(Me)
        End Function

        Public Shadows ReadOnly Property Columns As ColumnCollection
            Get
                Return CType(MyBase.Columns, ColumnCollection)
            End Get
        End Property

        Public Property AllowRowSelect As Boolean
        Public Property AlternatingRowStyle As Boolean
        Public Property CellTipsDelay As Integer
        Public Property ColumnFooters As Boolean
        Public Property DataMode As SGridDataModeConstants
        Public Property MarqueeStyle As MarqueeStyleConstants

        Public Property AllowUpdate As Boolean
            Get
                Return Not [ReadOnly]
            End Get
            Set(value As Boolean)
                [ReadOnly] = Not value
            End Set
        End Property

        Public Property RowHeight As Integer
            Get
                Return RowTemplate.Height
            End Get
            Set(value As Integer)
                RowTemplate.Height = value
            End Set
        End Property

        Public Property Array As SGXArray
            Get
                Return mArray
            End Get
            Set(value As SGXArray)
                mArray = value
                Rows.Clear()
                If mArray IsNot Nothing AndAlso mArray.UpperBound(1) >= 0 Then RowCount = mArray.UpperBound(1) + 1
                Invalidate()
            End Set
        End Property

        ''' <summary>Commits the edit in progress, so that it is in Array.</summary>
        Public Sub UpdateData()
            If IsCurrentCellInEditMode Then EndEdit()
        End Sub

        ' Mono's DataGridView starts an edit on a keystroke whatever EditMode says; with
        ' EditProgrammatically only code may start one.
        Private mInKey As Boolean

        Protected Overrides Function ProcessKeyEventArgs(ByRef m As Message) As Boolean
            mInKey = True
            Try
                Return MyBase.ProcessKeyEventArgs(m)
            Finally
                mInKey = False
            End Try
        End Function

        Protected Overrides Sub OnCellBeginEdit(e As DataGridViewCellCancelEventArgs)
            If mInKey AndAlso EditMode = DataGridViewEditMode.EditProgrammatically Then e.Cancel = True
            MyBase.OnCellBeginEdit(e)
        End Sub

        Private Function InArray(row As Integer, col As Integer) As Boolean
            Return mArray IsNot Nothing AndAlso row >= 0 AndAlso row <= mArray.UpperBound(1) AndAlso
                col >= 0 AndAlso col <= mArray.UpperBound(2)
        End Function

        Protected Overrides Sub OnCellValueNeeded(e As DataGridViewCellValueEventArgs)
            If InArray(e.RowIndex, e.ColumnIndex) Then e.Value = mArray.Value(e.RowIndex, e.ColumnIndex)
            MyBase.OnCellValueNeeded(e)
        End Sub

        Protected Overrides Sub OnCellValuePushed(e As DataGridViewCellValueEventArgs)
            If InArray(e.RowIndex, e.ColumnIndex) Then mArray.Value(e.RowIndex, e.ColumnIndex) = e.Value
            MyBase.OnCellValuePushed(e)
        End Sub
    End Class

End Namespace
