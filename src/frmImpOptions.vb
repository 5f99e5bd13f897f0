' Lets the user edit the code, dxcode and name of every record in a recordset handed in by the
' caller, through a grid backed by an SGXArray. The caller must set ADORSet before the form loads:
' Load copies each record's bookmark and three fields into the array, and OK uses the bookmarks to
' write the edited values back record by record. Canceled tells the caller afterwards whether the
' edits were kept.
Option Compare Text
Imports ADODB
Friend Class frmImpOptions
	Inherits SAFCompNET.SAFIForm

	' members
	'===============================================================================================================================================
	Private mADORSet As ADODB.Recordset = New ADODB.Recordset
	''' <summary>
	''' Starts False; only Cancel or a failure in OK or Load sets it True.
	''' </summary>
	Private mCanceled As Boolean

	' routines
	'===============================================================================================================================================
	Public WriteOnly Property ADORSet() As ADODB.Recordset
		Set(ByVal Value As ADODB.Recordset)
			' Load reads this set, so it has to be assigned before the form is shown; otherwise
			' Load works on the empty Recordset created above.
			mADORSet = Value
		End Set
	End Property
	Public ReadOnly Property Canceled() As Boolean
		Get
			Canceled = mCanceled
		End Get
	End Property
	
	' events
	'===============================================================================================================================================
	
	Private Sub cmdCancel_ClickEvent(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
		mCanceled = True
		Me.Close()

	End Sub
	
	Private Sub cmdOK_ClickEvent(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOK.Click
		Dim RecordCounter As Integer
		
		mCanceled = False
		' A row that cannot be written back closes the form as canceled, so the caller does not
		' go on as if the edits were saved.
		On Error GoTo cmdOK_Error
		
		dgrImpRecords.UpdateData()
		' Column 0 of each row holds the bookmark taken at load, so row 3 returns to the fourth
		' record listed, whatever record is current now.
		For RecordCounter = 0 To dgrImpRecords.Array.UpperBound(1)
			mADORSet.Bookmark = dgrImpRecords.Array.Value(RecordCounter, 0)
			mADORSet.Fields("code").Value = dgrImpRecords.Array.Value(RecordCounter, 1)
			mADORSet.Fields("dxcode").Value = dgrImpRecords.Array.Value(RecordCounter, 2)
			mADORSet.Fields("name").Value = dgrImpRecords.Array.Value(RecordCounter, 3)
			' Each record is saved as soon as its row is copied, so rows before a failing one stay
			' saved.
			mADORSet.Update()
		Next RecordCounter
		
		Me.Close()
		Exit Sub

cmdOK_Error:
		mCanceled = True
		Me.Close()
	End Sub
	
	Private Sub frmImpOptions_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
		Dim ADOField As ADODB.Field
		Dim RecordCounter As Integer
		Dim XArray As New SAFGrid.SGXArray
        On Error GoTo frmImpOptions_Load_Error

        cmdOK.Text = UIStrings.SStr(UIStrings.safStrings.str_cmdOK)
        cmdCancel.Text = UIStrings.SStr(UIStrings.safStrings.str_cmdCancel)
        ' One array row per record and four columns (bookmark, code, dxcode, name); for example, 5
        ' records give rows 0 to 4.
        XArray.ReDimArray(mADORSet.RecordCount - 1, 3)
        With dgrImpRecords
            .Columns.Add("bkm", "")
            .Columns.Add("Code", UIStrings.SStr(UIStrings.safStrings.str_Code))
            .Columns.Add("DXCode", UIStrings.SStr(UIStrings.safStrings.str_DXCode))
            .Columns.Add("Name", UIStrings.SStr(UIStrings.safStrings.str_Name))
            .Columns("bkm").Visible = False
            .Columns("code").Visible = False
            .Columns("code").FillWeight = 100
            .Columns("DXCode").Visible = False
            .Columns("DXCode").FillWeight = 100
            .Columns("Name").Visible = False
            .Columns("Name").FillWeight = 100
            .RowHeight = 25
            .EditMode = DataGridViewEditMode.EditOnKeystrokeOrF2

            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        End With
        ' Every column starts hidden and is shown only when the set has a field of that name;
        ' Option Compare Text makes this match ignore case.
        For Each ADOField In mADORSet.Fields
            If (ADOField.Name = "Code") OrElse (ADOField.Name = "DXCode") OrElse (ADOField.Name = "Name") Then
                dgrImpRecords.Columns(ADOField.Name).Visible = True
            End If
        Next ADOField

        ' Reads from the first record whatever position the caller left; the bookmarks stored here
        ' let OK find each record again. An empty set leaves the grid without rows.
        If mADORSet.RecordCount > 0 Then mADORSet.MoveFirst()
        RecordCounter = 0
        Do While Not mADORSet.EOF
            ' Kept in the hidden bkm column, so the user never sees or edits it.
            XArray.Value(RecordCounter, 0) = mADORSet.Bookmark
            XArray.Value(RecordCounter, 1) = mADORSet.Fields("code").Value
            XArray.Value(RecordCounter, 2) = mADORSet.Fields("dxcode").Value
            XArray.Value(RecordCounter, 3) = mADORSet.Fields("name").Value
            RecordCounter = RecordCounter + 1
            mADORSet.MoveNext()
        Loop

        dgrImpRecords.Array = XArray

        Exit Sub

frmImpOptions_Load_Error:
        ' A set that cannot be listed (a missing field) closes the form as canceled.
        mCanceled = True
        Me.Close()
    End Sub
End Class
