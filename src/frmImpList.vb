' Shows the records of an import recordset in a multi-select list so the user can choose which
' ones to import, then marks the chosen records in that recordset. The caller sets SAFObject,
' ADORSet and, where needed, Mode, and then calls Init. Init builds the columns from
' EvaluateFieldsColl and adds one row per record. For each row it looks up the matching database
' record and labels the row Missing, Newer, Same or Older. The selection options and check boxes
' reselect rows by that label through SelectRecords. On OK, each selected row's record is found
' again with Recordset.Find and its _ImpMaster field is set to True; Canceled stays True unless
' that step completes.
Option Compare Text
Option Strict Off
Option Explicit On

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFCompNET
Imports Mellaria.SAF.VB6Helper
Imports ADODB

Friend Class frmImpList
	Inherits SAFIForm
	''' <summary>
	''' The ADORSet setter replaces this initial empty recordset, and PerformOKClick writes
	''' _ImpMaster into whichever recordset was set.
	''' </summary>
	Private mADORSet As Recordset = New Recordset
    Private mSAFServer As ISAFServer
	Private mSAFObject As ISAFObject

	''' <summary>
	''' Field names for the columns: index 0 heads the item-text column, and each later index i maps
	''' to SubItems(i) of every row.
	''' </summary>
	Private mFieldsColl As List(Of String)
    ''' <summary>
    ''' Field names of the import recordset, compared ignoring case, so HasADOField can test for a
    ''' column without touching a field that does not exist.
    ''' </summary>
    Private mADOFields As HashSet(Of String)
	''' <summary>
	''' Recordset field that supplies each row's text; GDocument leaves it unset because Init builds
	''' that text from DocName or RefType.
	''' </summary>
	Private mNameField As String
	Private mTableName As String

	Private mCanceled As Boolean
	''' <summary>
	''' While False, the Newer/Same/Older handlers do nothing; the option handlers clear it while
	''' they tick all three boxes, and EnableDocSelOptions sets it again.
	''' </summary>
	Private mClickChkButton As Boolean
	''' <summary>
	''' "SAFShortcut" switches shortcut rows to REALSAFINDEX keys and keeps the tree-import check
	''' box off.
	''' </summary>
	Private mMode As String
	''' <summary>
	''' Non-empty after a failed Init; the Activated handler then closes the form once it is shown.
	''' </summary>
	Private mLoadError As String
	
	Public ReadOnly Property LoadError() As String
		Get
			LoadError = mLoadError
		End Get
	End Property
	Public ReadOnly Property Canceled() As Boolean
		Get
			Canceled = mCanceled
		End Get
	End Property
	''' <summary>
	''' Value must not be Nothing; the server comes from its connection's parent, and the table name
	''' from NameAttribute drives every table-specific branch in this form.
	''' </summary>
	Public WriteOnly Property SAFObject() As ISAFObject
		Set(ByVal Value As ISAFObject)
			mSAFObject = Value
			mSAFServer = Value.SAFConnect.Parent
			mTableName = Convert.ToString(mSAFObject.Attributes(ISAFObjectAttributeEnum.NameAttribute))
		End Set
	End Property
	
	''' <summary>
	''' Also caches the field names that HasADOField reads, so this must be set before Init.
	''' </summary>
	Public WriteOnly Property ADORSet() As Recordset
		Set(ByVal Value As Recordset)
			mADORSet = Value

            mADOFields = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each ADOField As Field In mADORSet.Fields
                mADOFields.Add(ADOField.Name)
            Next
		End Set
	End Property
	
	Public Property Mode() As String
		Get
			Mode = mMode
		End Get
		Set(ByVal Value As String)
			mMode = Value
		End Set
	End Property
	Private Sub cmdCancel_ClickEvent(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
		Me.Close()
	End Sub
	
	
    ''' <summary>
    ''' Runs the OK action: marks each selected row's record with _ImpMaster, and for the budget
    ''' tables also shows the options dialog before closing.
    ''' </summary>
    Friend Sub PerformOKClick()
        Dim objItm As System.Windows.Forms.ListViewItem
        Dim Itms As ListView.ListViewItemCollection
        Dim impOptFrm As frmImpOptions
        Dim aFilter As Object

        ' Any runtime error jumps to ErrHandler, which restores the cursor and closes the form as
        ' canceled.
        On Error GoTo ErrHandler

        Itms = lvwImpList.Items
        Me.Cursor = Cursors.WaitCursor
        For Each objItm In Itms
            If objItm.Selected Then
                ' Find searches forward from the current record, so rewinding first lets a key be
                ' found even when it lies before the previous match.
                mADORSet.MoveFirst()
                ' Option Compare Text makes these = tests case-insensitive, so "SAFShortCut" also
                ' matches "SAFShortcut". Document items are keyed by the bare DocGUID, and the
                ' others by "_" plus the key, which Mid(...,2) strips: the item name "_A100"
                ' searches DXCode='A100'.
                If mTableName = "GDocument" Or mTableName = "GDContract" Then
                    mADORSet.Find("DocGUID='" & objItm.Name & "'")
                ElseIf mTableName = "GRFilter" Then
                    ' Doubling single quotes keeps a key that contains an apostrophe inside the
                    ' Find literal.
                    mADORSet.Find("SAFIndex='" & Replace(Mid(objItm.Name, 2), "'", "''", Compare:=CompareMethod.Text) & "'")
                ElseIf mTableName = "GRArtCompletion" Or mTableName = "MRBOM" Then
                    mADORSet.Find("DXCGRArticle='" & Replace(Mid(objItm.Name, 2), "'", "''", Compare:=CompareMethod.Text) & "'")
                ElseIf mTableName = "SAFShortCut" Or mTableName = "SAFTree" Or mTableName = "SAFOptionList" Then
                    If Mode = "SAFShortcut" Then
                        mADORSet.Find("REALSAFIndex='" & Replace(Mid(objItm.Name, 2), "'", "''", Compare:=CompareMethod.Text) & "'")
                    Else
                        mADORSet.Find("SAFIndex='" & Replace(Mid(objItm.Name, 2), "'", "''", Compare:=CompareMethod.Text) & "'")
                    End If
                Else
                    mADORSet.Find("DXCode='" & Replace(Mid(objItm.Name, 2), "'", "''", Compare:=CompareMethod.Text) & "'")
                End If
                ' A failed Find leaves the recordset at EOF, so a selected row with no matching
                ' record is skipped.
                If Not mADORSet.EOF And Not mADORSet.BOF Then
                    mADORSet.Fields("_ImpMaster").Value = True
                End If
            End If
        Next objItm
        Me.Cursor = Cursors.Default

        objItm = Nothing
        Itms = Nothing

		If mTableName = "BQStatement" Or mTableName = "BQBudget" Then
			' The caller's filter is saved so that both branches below can restore it after the
			' options dialog has seen only the marked records.
			aFilter = mADORSet.Filter
			mADORSet.Filter = "_ImpMaster=TRUE"
            impOptFrm = New frmImpOptions
            impOptFrm.ADORSet = mADORSet
            impOptFrm.Text = "Import - " & mSAFServer.Translate(mTableName, SAFLanguageEnum.SAFLangScript, SAFLanguageEnum.SAFLangCurrent)
            impOptFrm.ShowDialog()

			If impOptFrm.Canceled = True Then
				impOptFrm.Close()
                impOptFrm = Nothing
                mADORSet.Filter = aFilter
				' Canceling the options dialog goes through the error path, so the form reports
				' Canceled even though _ImpMaster is already set on the selected records.
				GoTo ErrHandler
			Else
				impOptFrm.Close()
                impOptFrm = Nothing
				mADORSet.Filter = aFilter
			End If			
		End If
		
		' This is the only place that clears the flag, which starts as True in
		' Form_Initialize. Closing the window any other way therefore reports Canceled.
		mCanceled = False
		Me.Close()
		Exit Sub
		
' Reached both by runtime errors and by canceling the options dialog.
ErrHandler: 
		Me.Cursor = Cursors.Default		
		mCanceled = True
		Me.Close()
	End Sub
	
	Private Sub cmdOK_ClickEvent(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOK.Click
        PerformOKClick()
    End Sub
	Private Sub frmImpList_Activated(ByVal eventSender As Object, ByVal eventArgs As EventArgs) Handles Me.Activated
        ' Init closes the form itself only when the form is visible; if Init failed before the
        ' form was shown, the form closes here on its first activation.
        If mLoadError <> "" And Me.Visible = True Then
            Me.Close()
        End If
    End Sub
    ''' <summary>
    ''' Sets the default Canceled result and creates the list that EvaluateFieldsColl appends to;
    ''' this must have run before Init.
    ''' </summary>
    Private Sub Form_Initialize()
		mCanceled = True
        mFieldsColl = New List(Of String)
	End Sub
	
	''' <summary>
	''' Builds the whole list: translated captions, columns, one row per recordset record with its
	''' status label, and then the column widths. If it fails before a row is complete, the error is
	''' stored in LoadError, Canceled is set and the form closes.
	''' </summary>
	Public Sub Init()
		Dim i, iLastI As Integer
		Dim objHeader As ColumnHeader
        Dim objItm As System.Windows.Forms.ListViewItem = Nothing
		Dim obj As ISAFObject = Nothing		
		Dim dFile As System.IO.FileInfo = Nothing
        Dim iFieldsCollCnt As Integer
        Dim value As Object
        Dim Itms As System.Windows.Forms.ListView.ListViewItemCollection
        Dim strTitle As String
        Dim strError As String

        On Error GoTo ErrHandler

        Call TranslateCaptions()

        Call EvaluateFieldsColl()

        iFieldsCollCnt = mFieldsColl.Count

        iLastI = 999
        lvwImpList.MultiSelect = True
		
		lvwImpList.BeginUpdate()

        With lvwImpList.Columns

            If mTableName <> "GRREPORT" Then

                For i = 0 To iFieldsCollCnt - 1
                    ' Integer division gives each field column an equal share: a list 700 wide
                    ' with 5 fields gets 700 \ 7 = 100 per column.
                    objHeader = .Add(mSAFServer.Translate(mFieldsColl(i), SAFLanguageEnum.SAFLangScript, SAFLanguageEnum.SAFLangCurrent), lvwImpList.Width \ (iFieldsCollCnt + 2))
                    objHeader.Name = mFieldsColl(i)
                Next i

            Else

                ' Report layout: with the fields Name, DXCode, SAFType, SAFIndex, TS, the columns
                ' become Name, DXCode, SAFType, SAFIndex, RptFileDate, TS, SaveDate and then
                ' InXMLFile, so the last field sits between the two date columns.
                For i = 0 To iFieldsCollCnt - 2
                    objHeader = .Add(mSAFServer.Translate(mFieldsColl(i), SAFLanguageEnum.SAFLangScript, SAFLanguageEnum.SAFLangCurrent), lvwImpList.Width \ (iFieldsCollCnt + 2))
                    objHeader.Name = mFieldsColl(i)
                Next i

                objHeader = .Add(SStr(safStrings.str_RptFileDate), lvwImpList.Width \ 10)
                objHeader.Name = "RptFileDate"
                objHeader = .Add(mSAFServer.Translate(mFieldsColl(iFieldsCollCnt - 1), SAFLanguageEnum.SAFLangScript, SAFLanguageEnum.SAFLangCurrent), lvwImpList.Width \ (iFieldsCollCnt + 2))
                objHeader.Name = mFieldsColl(iFieldsCollCnt - 1)
                objHeader = .Add(SStr(safStrings.str_SaveDate), lvwImpList.Width \ 10)
                objHeader.Name = "SaveDate"
            End If

            ' The status column comes last; its subitem index is iLastI below.
            objHeader = .Add(SStr(safStrings.str_InXMLFile), lvwImpList.Width \ 10)
            objHeader.Name = "InXMLFile"

        End With

        lvwImpList.View = View.Details
		
		fraDocSelOptions.Visible = True
		' The list starts in custom selection, with the status check boxes disabled.
		DisableDocSelOptions()

        Itms = lvwImpList.Items

        mADORSet.MoveFirst()
		
		Do While Not mADORSet.EOF
            strTitle = ""
            ' Each row looks up its own database record; a row without one has none.
            obj = Nothing
            ' The key-not-unique message is preset. Any error raised while this row is added or
            ' its database record is queried leaves this message in LoadError, and the form
            ' closes.
            strError = SStr(safStrings.err_KeyNotUnique)

			If mTableName = "GDocument" Then
				' Documents without RefType or DocGUID get no row; the row text falls back from
				' DocName to RefType.
				If IsDbNull(mADORSet.Fields("RefType").Value) = True Then GoTo SkipRecord
				If IsDbNull(mADORSet.Fields("DocGUID").Value) = True Then GoTo SkipRecord

				If IsDbNull(mADORSet.Fields("DocName").Value) = False Then
					strTitle = Convert.ToString(mADORSet.Fields("DocName").Value)
				End If
				If strTitle = "" Then
					strTitle = Convert.ToString(mADORSet.Fields("RefType").Value)
				End If

                objItm = Itms.Add(mADORSet.Fields("DocGUID").Value.ToString, mSAFServer.Translate(strTitle, SAFLanguageEnum.SAFLangScript, SAFLanguageEnum.SAFLangCurrent), 0)

                ' obj receives the ID and TS of the database document that has the same DocGUID.
                obj = mSAFServer.InitObject("SELECT ID, TS FROM GDocument with (nolock) WHERE DocGUID='" & Replace(Convert.ToString(mADORSet.Fields("DocGUID").Value), "'", "''") & "'", "", "", "", SAFRecordSetType.rstOpenForwardOnly)

			ElseIf mTableName = "GDContract" Then
				If IsDbNull(mADORSet.Fields("DocGUID").Value) Then GoTo SkipRecord

				objItm = Itms.Add(mADORSet.Fields("DocGUID").Value.ToString, IIf(IsDbNull(mADORSet.Fields(mNameField).Value), "", Convert.ToString(mADORSet.Fields(mNameField).Value)), 0)

				obj = mSAFServer.InitObject("SELECT ID, TS FROM GDCONTRACT WHERE DocGUID='" & Replace(Convert.ToString(mADORSet.Fields("DocGUID").Value), "'", "''") & "'", "", "", "", SAFRecordSetType.rstOpenForwardOnly)

			Else
				' These tables are keyed by "_" plus REALSAFINDEX in shortcut mode, by DXCode for
				' macros, and by SAFIndex otherwise.
				If mTableName = "SAFShortcut" Or mTableName = "SAFTree" Or mTableName = "SAFOptionList" Or mTableName = "SAFMacro" Or mTableName = "GRFilter" Then
                    If Mode = "SAFShortcut" And mTableName = "SAFShortcut" Then
                        objItm = Itms.Add("_" & Convert.ToString(mADORSet.Fields("REALSAFINDEX").Value), IIf(IsDbNull(mADORSet.Fields(mNameField).Value), "", Convert.ToString(mADORSet.Fields(mNameField).Value)), 0)
					ElseIf mTableName = "SAFMacro" Then
                        objItm = Itms.Add("_" & Convert.ToString(mADORSet.Fields("DXCode").Value), IIf(IsDbNull(mADORSet.Fields(mNameField).Value), "", Convert.ToString(mADORSet.Fields(mNameField).Value)), 0)
                    Else
                        objItm = Itms.Add("_" & Convert.ToString(mADORSet.Fields("SAFIndex").Value), IIf(IsDbNull(mADORSet.Fields(mNameField).Value), "", Convert.ToString(mADORSet.Fields(mNameField).Value)), 0)
                    End If

                    ' Among these tables, only macros look up the database row. The others leave
                    ' obj empty.
                    If IsDbNull(mADORSet.Fields("_ID").Value) = False Then
                        'Needed for macros
                        If mTableName = "SAFMacro" Then
                            obj = mSAFServer.InitObject("SELECT TS FROM " & mTableName & " WHERE ID=" & CLng(mADORSet.Fields("_ID").Value), "", "", "", SAFRecordSetType.rstOpenForwardOnly)
                        End If
                    End If
                Else
                    ' The remaining tables are keyed by DXCode, else by Name, else by DXCGRArticle
                    ' for the two article tables. A report queries SAVEDATE instead of TS because
                    ' its status below compares save dates.
                    If HasADOField("DXCode") Then
                        value = mADORSet.Fields(mNameField).Value
                        objItm = Itms.Add("_" & Convert.ToString(mADORSet.Fields("DXCode").Value), IIf(IsDbNull(value), "", Convert.ToString(value)), 0)

                        value = mADORSet.Fields("_ID").Value
                        If IsDbNull(value) = False Then
                            If mTableName = "GRReport" Then
                                obj = mSAFServer.InitObject("SELECT SAVEDATE FROM " & mTableName & " with (nolock) WHERE ID=" & CLng(value), "", "", "", SAFRecordSetType.rstOpenForwardOnly)
                            Else
                                obj = mSAFServer.InitObject("SELECT TS FROM " & mTableName & " with (nolock) WHERE ID=" & CLng(value), "", "", "", SAFRecordSetType.rstOpenForwardOnly)
                            End If
                        End If
                    ElseIf HasADOField("Name") Then
                        objItm = Itms.Add("_" & Convert.ToString(mADORSet.Fields("Name").Value), IIf(IsDbNull(mADORSet.Fields(mNameField).Value), "", Convert.ToString(mADORSet.Fields(mNameField).Value)), 0)

                        If IsDbNull(mADORSet.Fields("_ID").Value) = False Then
                            obj = mSAFServer.InitObject("SELECT TS FROM " & mTableName & " with (nolock) WHERE ID=" & CLng(mADORSet.Fields("_ID").Value), "", "", "", SAFRecordSetType.rstOpenForwardOnly)
                        End If
                    Else
                        If mTableName = "GRArtCompletion" Or mTableName = "MRBOM" Then
                            objItm = Itms.Add("_" & Convert.ToString(mADORSet.Fields("DXCGRArticle").Value), IIf(IsDbNull(mADORSet.Fields(mNameField).Value), "", Convert.ToString(mADORSet.Fields(mNameField).Value)), 0)
                        End If
                    End If
                End If
            End If

            ' From here on the row exists. A later error leaves strError empty, so LoadError stays
            ' empty and the form stays open with the rows loaded so far.
            strError = ""

            ' The loop starts at 1 because field 0 is the item text. Each pass adds one subitem
            ' first, so SubItems(i) exists before it is written.
            For i = 1 To iFieldsCollCnt - 1

                objItm.SubItems.Add("")

                If HasADOField(mFieldsColl(i)) Then
                    value = mADORSet.Fields(mFieldsColl(i)).Value
                    If IsDbNull(value) = False And IsNothing(value) = False Then

                        If mFieldsColl(i) = "SAFType" Then
                            objItm.SubItems(i).Text = mSAFServer.Translate(Convert.ToString(value), SAFLanguageEnum.SAFLangScript, SAFLanguageEnum.SAFLangCurrent)
                        ElseIf mFieldsColl(i) = "TS" Then
                            objItm.SubItems(i).Text = Vb6Format(value, "yyyy\-mm\-dd HH:MM:SS")
                        ElseIf mFieldsColl(i) = "DocDate" Then
                            objItm.SubItems(i).Text = Vb6Format(value, "yyyy\-mm\-dd")
                        ElseIf mFieldsColl(i) = "SAFINDEX" And Mode = "SAFShortcut" And mTableName = "SAFShortcut" Then
                            objItm.SubItems(i).Text = Convert.ToString(mADORSet.Fields("REALSAFINDEX").Value)
                        Else
                            objItm.SubItems(i).Text = Convert.ToString(value)
                        End If
                    End If
                Else
                    ' Errors in the report-file lookup are ignored; ContinueRpt restores the
                    ' normal handler.
                    On Error Resume Next
                    ' A report's TS column, when the recordset has no TS, fills three subitems:
                    ' the .rpt file's last write time at i, the recordset's SAVEDATE at i+1 and
                    ' the database SAVEDATE at i+2. The file is looked for under
                    ' g_ADOMaster.FilePath, by DXCode first and then by ID.
                    If mTableName = "GRREPORT" And mFieldsColl(i) = "TS" Then
                        value = mADORSet.Fields("DXCode").Value
                        If IO.File.Exists(g_ADOMaster.FilePath & "\" & Convert.ToString(value) & ".rpt") Then
                            dFile = New IO.FileInfo(g_ADOMaster.FilePath & "\" & Convert.ToString(value) & ".rpt")
                        ElseIf IO.File.Exists(g_ADOMaster.FilePath & "\" & Convert.ToString(mADORSet.Fields("ID").Value) & ".rpt") Then
                            dFile = New IO.FileInfo(g_ADOMaster.FilePath & "\" & Convert.ToString(mADORSet.Fields("ID").Value) & ".rpt")
                        End If

                        ' These two subitems back the extra date columns added for reports, and
                        ' they are created before the early jump so that the indexes after them
                        ' still line up.
                        objItm.SubItems.Add("")
                        objItm.SubItems.Add("")

                        ' Without a report file, the two save-date columns stay blank.
                        If dFile Is Nothing Then
                            GoTo ContinueRpt
                        Else
                            objItm.SubItems(i).Text = Vb6Format(dFile.LastWriteTime, "yyyy\-mm\-dd HH:MM:SS")
                            dFile = Nothing
                        End If

                        If HasADOField("SAVEDATE") Then
                            value = mADORSet.Fields("SAVEDATE").Value
                            If IsDbNull(value) = False And IsNothing(value) = False Then
                                objItm.SubItems(i + 1).Text = Vb6Format(value, "yyyy\-mm\-dd HH:MM:SS")
                            End If
                        End If

                        If Not obj Is Nothing Then objItm.SubItems(i + 2).Text = Vb6Format(obj.Field("SAVEDATE"), "yyyy\-mm\-dd HH:MM:SS")

                    End If

ContinueRpt:
                    On Error GoTo ErrHandler

                End If

            Next i

            ' Reports carry two extra columns: with 5 fields the status goes to subitem 7, the
            ' InXMLFile column.
            If mTableName = "GRREPORT" Then
                iLastI = iFieldsCollCnt + 2
            Else
                iLastI = iFieldsCollCnt
            End If

            objItm.SubItems.Add("")

            ' A null _ID means there is no database record, so the row is Missing. Otherwise
            ' SAVEDATE, if present, is used before TS. A database date earlier than the
            ' recordset's gives Newer, an equal date gives Same, and a later database date or a
            ' null recordset date gives Older.
            If IsDbNull(mADORSet.Fields("_ID").Value) Then
                objItm.SubItems(iLastI).Text = SStr(safStrings.str_Missing)
            ElseIf HasADOField("SAVEDATE") Then
                value = mADORSet.Fields("SAVEDATE").Value
                If IsDbNull(value) Then
                    objItm.SubItems(iLastI).Text = SStr(safStrings.str_Older)
                ElseIf CDate(obj.Field("SAVEDATE")) < CDate(value) Then
                    objItm.SubItems(iLastI).Text = SStr(safStrings.str_Newer)
                ElseIf CDate(obj.Field("SAVEDATE")) = CDate(value) Then
                    objItm.SubItems(iLastI).Text = SStr(safStrings.str_Same)
                Else
                    objItm.SubItems(iLastI).Text = SStr(safStrings.str_Older)
                End If
            ElseIf HasADOField("TS") Then
                If IsDbNull(mADORSet.Fields("TS").Value) Then
                    objItm.SubItems(iLastI).Text = SStr(safStrings.str_Older)
                ElseIf CDate(obj.Field("TS")) < CDate(mADORSet.Fields("TS").Value) Then
                    objItm.SubItems(iLastI).Text = SStr(safStrings.str_Newer)
                ElseIf CDate(obj.Field("TS")) = CDate(mADORSet.Fields("TS").Value) Then
                    objItm.SubItems(iLastI).Text = SStr(safStrings.str_Same)
                Else
                    objItm.SubItems(iLastI).Text = SStr(safStrings.str_Older)
                End If
            End If

SkipRecord:
            ' Skipped records also arrive here, so the loop always advances.
            mADORSet.MoveNext()
        Loop

        Itms = Nothing

        If mTableName = "GDocument" Then
            lvwImpList.Sorting = System.Windows.Forms.SortOrder.Ascending
        End If

        If g_ReverseDocImport Then
            chkUpdateDoc.Checked = True
        End If

        ' The date columns are sized to their content only after all rows exist.
        If lvwImpList.Columns.ContainsKey("TS") Then
            lvwImpList.Columns("TS").AutoResize(ColumnHeaderAutoResizeStyle.ColumnContent)
        End If
        If lvwImpList.Columns.ContainsKey("RptFileDate") Then
            lvwImpList.Columns("RptFileDate").AutoResize(ColumnHeaderAutoResizeStyle.ColumnContent)
        End If
        If lvwImpList.Columns.ContainsKey("SaveDate") Then
            lvwImpList.Columns("SaveDate").AutoResize(ColumnHeaderAutoResizeStyle.ColumnContent)
        End If

        strError = ""

' Reached on both success and error; EndUpdate must run in both cases to pair with BeginUpdate.
ErrHandler:
		lvwImpList.EndUpdate()

        mLoadError = strError

        objItm = Nothing
        obj = Nothing

        If strError <> "" Then
            Me.Cursor = Cursors.Default
            mCanceled = True

            ' An invisible form is left for the Activated handler to close.
            If Me.Visible = True Then
                Me.Close()
            End If
        End If
    End Sub
	
	''' <summary>
	''' Appends the column fields for the current table; the first field heads the item-text column.
	''' Reports, forms and scripts share one five-field layout. Because it appends, it expects an
	''' empty list. It runs after TranslateCaptions, so the tree-import caption below replaces the
	''' generic one.
	''' </summary>
	Private Sub EvaluateFieldsColl()
        Dim fc As List(Of String)
		chkUpdateDoc.Enabled = False
        fc = mFieldsColl
        If mTableName <> "GRReport" And mTableName <> "SAFForms" And mTableName <> "SAFScript" Then
            If mTableName = "GDocument" Then
                fc.Add("DocName")
                fc.Add("DocDate")
                fc.Add("SourceDocNo")
                fc.Add("TS")
                fc.Add("DocGUID")
                chkUpdateDoc.Enabled = True
            ElseIf mTableName = "GDContract" Then
                fc.Add("ContractNo")
                fc.Add("Docdate")
                fc.Add("TS")
                fc.Add("DocGUID")
            ElseIf mTableName = "GRCompContPerson" Then
                fc.Add("SurName")
                fc.Add("FirstName")
                fc.Add("Code")
                fc.Add("DXCode")
                fc.Add("TS")
            ElseIf mTableName = "GRFilter" Then
                fc.Add("Name")
                fc.Add("SAFType")
                fc.Add("SAFIndex")
            ElseIf mTableName = "SAFShortCut" Or mTableName = "SAFTree" Then
                fc.Add("Name")
                fc.Add("SAFIndex")
                ' Outside shortcut mode, tree and shortcut imports enable the check box, relabel
                ' it and tick it.
                If mMode <> "SAFShortcut" Then
                    chkUpdateDoc.Enabled = True
                    chkUpdateDoc.Text = SStr(safStrings.str_ImportNewTree)
                    chkUpdateDoc.Checked = True
                End If
            ElseIf mTableName = "SAFOptionList" Then
                fc.Add("Category")
                fc.Add("Name")
                fc.Add("SAFIndex")
            ElseIf mTableName = "WRPerson" Or mTableName = "ERPerson" Then
                fc.Add("Code")
                fc.Add("DXCode")
                fc.Add("TS")
            ElseIf mTableName = "GRArtCompletion" Or mTableName = "MRBOM" Then
                fc.Add("DXCode")
            ElseIf mTableName = "SAFMacro" Then
                fc.Add("Name")
                fc.Add("DXCode")
                fc.Add("DocType")
                fc.Add("SAFIndex")
                fc.Add("TS")
            Else
                fc.Add("Name")
                fc.Add("Code")
                fc.Add("DXCode")
                fc.Add("TS")
            End If
        Else
            fc.Add("Name")
            fc.Add("DXCode")
            fc.Add("SAFType")
            fc.Add("SAFIndex")
            fc.Add("TS")
        End If
        fc = Nothing
        ' GDocument needs no name field because Init builds its text from DocName or RefType.
        If mTableName = "GDocument" Then
        ElseIf mTableName = "EREmployee" Or mTableName = "GRCompContPerson" Then
            mNameField = "SurName"
        ElseIf mTableName = "GDContract" Then
            mNameField = "CONTRACTNO"
        ElseIf mTableName = "WRPerson" Or mTableName = "ERPerson" Then
            mNameField = "Code"
        ElseIf mTableName = "GRArtCompletion" Or mTableName = "MRBOM" Then
            mNameField = "DXCGRArticle"
        ElseIf mTableName = "SAFOptionList" Then
            mNameField = "Category"
        Else
            mNameField = "Name"
        End If
    End Sub
	
	''' <summary>
	''' Sorts ascending by the clicked column index on each click; an error leaves the order
	''' unchanged.
	''' </summary>
	Private Sub lvwImpList_ColumnClick(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.ColumnClickEventArgs) Handles lvwImpList.ColumnClick
        On Error GoTo ExitColumnClick
        lvwImpList.ListViewItemSorter = New ListViewComparer(eventArgs.Column)
        lvwImpList.Sorting = SortOrder.Ascending
ExitColumnClick:
    End Sub
	
	''' <summary>
	''' Focusing the list switches to custom selection, which disables the status check boxes.
	''' </summary>
	Private Sub lvwImpList_Enter(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles lvwImpList.Enter
        optSelCustom.Checked = True
        Call SetOKButtonState()
    End Sub
	Private Sub lvwImpList_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles lvwImpList.SelectedIndexChanged
        Call SetOKButtonState()
    End Sub
	
	''' <summary>
	''' Handles both CheckedChanged and Click, so one click can run this twice; running it again
	''' gives the same result.
	''' </summary>
	Private Sub optSelCustom_ClickEvent(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles optSelCustom.CheckedChanged, optSelCustom.Click
        If optSelCustom.Checked Then
            Call DisableDocSelOptions()
        End If
    End Sub
	
	''' <summary>
	''' Selects every row, then ticks all three boxes while mClickChkButton is False so that their
	''' handlers do not reselect.
	''' </summary>
	Private Sub optSelAll_ClickEvent(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles optSelAll.CheckedChanged, optSelAll.Click
        If optSelAll.Checked Then
            Call SelectRecords()

            mClickChkButton = False
            chkNewer.Checked = True
            chkSame.Checked = True
            chkOlder.Checked = True
            Call EnableDocSelOptions()
        End If
    End Sub
	
	Private Sub optSelExisting_ClickEvent(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles optSelExisting.CheckedChanged, optSelExisting.Click
        If optSelExisting.Checked Then
            ' Passing Missing with False, and ChangeAll left True, deselects the Missing rows and
            ' selects all the others.
            Call SelectRecords(SStr(safStrings.str_Missing), False)

            mClickChkButton = False
            chkNewer.Checked = True
            chkSame.Checked = True
            chkOlder.Checked = True
            Call EnableDocSelOptions()
        End If
    End Sub
	
	Private Sub optSelMissing_ClickEvent(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles optSelMissing.CheckedChanged, optSelMissing.Click
        If optSelMissing.Checked Then
            ' Selects the Missing rows and deselects all the others.
            Call SelectRecords(SStr(safStrings.str_Missing))
            Call DisableDocSelOptions()
        End If
    End Sub
	
	Private Sub chkNewer_ClickEvent(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkNewer.CheckedChanged, chkNewer.Click
        ' ChangeAll is False, so only rows with this status change: unticking Newer deselects the
        ' Newer rows and leaves the Same and Older rows as they were.
        If mClickChkButton Then
            If chkNewer.Checked = True Then
                SelectRecords(SStr(safStrings.str_Newer), True, False)
            Else
                SelectRecords(SStr(safStrings.str_Newer), False, False)
            End If
        End If
    End Sub
	
	Private Sub chkSame_ClickEvent(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkSame.CheckedChanged, chkSame.Click
        If mClickChkButton Then
            If chkSame.Checked = True Then
                SelectRecords(SStr(safStrings.str_Same), True, False)
            Else
                SelectRecords(SStr(safStrings.str_Same), False, False)
            End If
        End If
    End Sub
	
	Private Sub chkOlder_ClickEvent(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkOlder.CheckedChanged, chkOlder.Click
        If mClickChkButton Then
            If chkOlder.Checked = True Then
                SelectRecords(SStr(safStrings.str_Older), True, False)
            Else
                SelectRecords(SStr(safStrings.str_Older), False, False)
            End If
        End If
    End Sub
	 
    ''' <summary>
    ''' An empty filter sets every row to SelectionValue. Otherwise the status subitem at
    ''' mFieldsColl.Count, plus 2 for reports (the same index as iLastI in Init), is compared with
    ''' the filter: matching rows get SelectionValue, and when ChangeAll is True all other rows get
    ''' the opposite.
    ''' </summary>
    Private Sub SelectRecords(Optional ByVal SelFilter As String = "", Optional ByVal SelectionValue As Boolean = True, Optional ByVal ChangeAll As Boolean = True)
        Dim objItm As System.Windows.Forms.ListViewItem
        Dim Itms As System.Windows.Forms.ListView.ListViewItemCollection
        Dim ColIndex As Integer


        Itms = lvwImpList.Items
        lvwImpList.BeginUpdate()
        If SelFilter = "" Then
            For Each objItm In Itms
                objItm.Selected = SelectionValue
            Next objItm
        Else
            If mTableName = "GRREPORT" Then
                ColIndex = 2
            Else
                ColIndex = 0
            End If

            For Each objItm In Itms
                If objItm.SubItems(mFieldsColl.Count + ColIndex).Text = SelFilter Then
                    objItm.Selected = SelectionValue
                ElseIf optSelAll.Checked = True AndAlso SelFilter = SStr(safStrings.str_Newer) AndAlso objItm.SubItems(mFieldsColl.Count + ColIndex).Text = SStr(safStrings.str_Missing) Then
                    objItm.Selected = SelectionValue
                ElseIf ChangeAll = True Then
                    objItm.Selected = Not SelectionValue
                End If

            Next objItm
        End If
        lvwImpList.EndUpdate()

        objItm = Nothing
        Itms = Nothing

        ' Updates the OK button after every selection change.
        Call SetOKButtonState()
    End Sub
	
	Private Sub TranslateCaptions()
        ' Needs SAFObject set first, because it reads the server and the table name.
        Me.Text = "Import - " & mSAFServer.Translate(mTableName, SAFLanguageEnum.SAFLangScript, SAFLanguageEnum.SAFLangCurrent)
		cmdOK.Text = SStr(safStrings.str_cmdOK)
		cmdCancel.Text = SStr(safStrings.str_cmdCancel)
		
		optSelAll.Text = SStr(safStrings.str_optSelAll)
		optSelMissing.Text = SStr(safStrings.str_optSelMissing)
		optSelExisting.Text = SStr(safStrings.str_optSelExisting)
		optSelCustom.Text = SStr(safStrings.str_optSelCustom)
		
		fraDocSelOptions.Text = SStr(safStrings.str_fraDocSelOptions)
		chkNewer.Text = SStr(safStrings.str_Newer)
		chkSame.Text = SStr(safStrings.str_Same)
		chkOlder.Text = SStr(safStrings.str_Older)
		
		chkUpdateDoc.Text = SStr(safStrings.str_UpdateDoc)
	End Sub
	
	Private Sub EnableDocSelOptions()
		fraDocSelOptions.Enabled = True
		chkNewer.Enabled = True
		chkSame.Enabled = True
		chkOlder.Enabled = True
		' Re-arms the status check box handlers that the option handlers silenced.
		mClickChkButton = True
    End Sub
	
	Private Sub DisableDocSelOptions()
		fraDocSelOptions.Enabled = False
		chkNewer.Enabled = False
		chkSame.Enabled = False
		chkOlder.Enabled = False
    End Sub
	
	''' <summary>
	''' OK is enabled only while at least one row is selected.
	''' </summary>
	Private Sub SetOKButtonState()
        Dim bStatus As Boolean

        bStatus = False
        If lvwImpList.SelectedItems.Count > 0 Then bStatus = True

        cmdOK.Enabled = bStatus

    End Sub
    ''' <summary>
    ''' The lookup ignores case and needs ADORSet to have been set.
    ''' </summary>
    Private Function HasADOField(ByVal FieldName As String) As Boolean
        Return mADOFields.Contains(FieldName)
    End Function
End Class
