' Looks up the server ID of each row in the proxy's ADO recordset me_ADOSet and writes it into the
' row's _ID field. ScanExisting and Imp_PrefetchIDs both walk the recordset and build quoted SQL
' IN lists of key values. Each list is sent in a batch once it passes 30000 characters, and Find
' then locates every returned key. Imp_FillDictionary fills the shared article and company
' dictionaries, which Imp_PrefetchIDs can turn into a new recordset. GetSAFObject caches the
' server object in me_SAFObject. With Option Compare Text, every string comparison here ignores
' case.
Option Compare Text

Imports ADODB
Imports Mellaria
Imports Mellaria.SAF
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions

Partial Friend Class ADOProxy

	''' <summary>
	''' Stores each key under its upper-cased text, with the original text as the value, so "abc"
	''' and "ABC" share one slot. Dictionary.Add throws on a duplicate, which jumps to nodict and
	''' returns False with the cursor left mid-set.
	''' </summary>
	Public Function Imp_FillDictionary(ByVal DictSAFType As String, ByVal KeyField As String) As Boolean
		On Error GoTo nodict
		If me_ADOSet Is Nothing Then Exit Function
		With me_ADOSet
			.MoveFirst()
			Do Until .EOF
				Dim vKey As Object = Nothing
				vKey = .Fields(KeyField).Value
				' Null keys are skipped and add nothing.
				If IsDBNull(vKey) Or IsNothing(vKey) Then
				Else
					' Any type other than GRArticle or GRCompany adds nothing but still returns
					' True.
					Select Case DictSAFType
						Case "GRArticle"
							g_DictGRArticle.Add(UCase(Convert.ToString(vKey)), Convert.ToString(vKey))
						Case "GRCompany"
							g_DictGRCompany.Add(UCase(Convert.ToString(vKey)), Convert.ToString(vKey))
					End Select
				End If
				.MoveNext()
			Loop
			.MoveFirst()
		End With
		Return True
nodict:
	End Function

	''' <summary>
	''' Only register-like types (keyed by DXCODE) and document types (keyed by DOCGUID) are
	''' prefetched; for any other type it returns False.
	''' </summary>
	Public Function Imp_PrefetchIDs() As Boolean
		Dim UseGUID As Boolean, Completed As Boolean
		Dim vBookMark As Object
		Dim Dict As Dictionary(Of String, String)
		Dim DXCode, TableFields, IDField As String
		Dim Codes As String = ""
		Dim tmpSAFObj As ISAFObject

		vBookMark = Nothing

		On Error GoTo noprefetch
		If g_SAFServer Is Nothing Then Exit Function
		If me_SAFType = "" Then Exit Function
		If me_SAFType = "GRReport" OrElse me_SAFType = "SAFForms" OrElse me_SAFType = "SAFScript" OrElse me_SAFType = "SAFMacro" Or isRegister(g_SAFServer.SAFConnect, Nothing, me_SAFType) OrElse me_SAFType = "DRSTOCKRESERVE" OrElse me_SAFType = "BRPERIOD" OrElse me_SAFType = "BRPERIODBEGINNING" OrElse me_SAFType = "BQSTATEMENT" OrElse me_SAFType = "WQSTATEMENT" OrElse me_SAFType = "BQBUDGET" Then
			TableFields = "DXCODE, ID"
			IDField = "DXCODE"
		ElseIf isDocument(g_SAFServer.SAFConnect, Nothing, me_SAFType) Or me_SAFType = "GDOCUMENT" Then
			UseGUID = True
			TableFields = "DOCGUID, ID"
			IDField = "DOCGUID"
		Else
			Exit Function
		End If

		' With no recordset yet, it builds one holding _ID plus the key column, filled from the
		' dictionary values of GRArticle or GRCompany.
		If me_ADOSet Is Nothing Then
			me_ADOSet = New Recordset
			me_ADOFields = Nothing
			With me_ADOSet
				' Find and Bookmark below need a client-side cursor, and the Optimize property
				' indexes the key column so that Find runs faster.
				.CursorLocation = CursorLocationEnum.adUseClient
				.Fields.Append("_ID", DataTypeEnum.adInteger)
				.Fields.Append(IDField, DataTypeEnum.adVarWChar, 127)
				.Open()
				.Fields(IDField).Properties("Optimize").Value = True
			End With
			Select Case me_SAFType
				Case "GRArticle"
					Dict = g_DictGRArticle
				Case "GRCompany"
					Dict = g_DictGRCompany
				Case Else
					' Other types keep the new empty recordset in me_ADOSet and return False.
					Exit Function
			End Select
			For Each DictValue As String In Dict.Values
				me_ADOSet.AddNew()
				me_ADOSet.Fields(IDField).Value = DictValue
				me_ADOSet.Update()
			Next
		End If

		' Each row adds its key plus three characters of quotes and comma. The row that pushes
		' Codes past 30000 closes the batch, so a batch can run a little past that length.
		With me_ADOSet
			.MoveFirst()
			Do Until .EOF
				If UseGUID Then
					Codes = Codes & "'" & Replace(Convert.ToString(.Fields("DOCGUID").Value), "'", "''") & "',"
				Else
					Codes = Codes & "'" & Replace(Convert.ToString(.Fields("DXCode").Value), "'", "''") & "',"
				End If
				.MoveNext()
				If Len(Codes) > 30000 Or .EOF Then
					If .EOF Then
						Completed = True
					Else
						' The bookmark is taken after MoveNext, so it marks the first row of the
						' next batch. It is needed because Find below moves the cursor.
						vBookMark = .Bookmark
					End If
					If Len(Codes) = 0 Then
						GoTo prefetched
					End If
					' Drops the trailing comma from the list, for example "'A','B'," becomes
					' "'A','B'".
					Codes = Left(Codes, Len(Codes) - 1)

					tmpSAFObj = g_SAFServer.InitObject("SELECT " & TableFields & " FROM " & me_SAFType & " with (nolock) WHERE " & IDField & " IN(" & Codes & ") ORDER BY ID", "", "", "", SAFRecordSetType.SAFRecordSetTypeSQL)
					If tmpSAFObj Is Nothing Then Exit Function
					With tmpSAFObj
						Do Until .EOF
							DXCode = Convert.ToString(.Field(IDField))
							me_ADOSet.MoveFirst()
							' Find stops at the first match, so when keys repeat only the first
							' row gets the ID. Keys the server does not return keep their old _ID.
							me_ADOSet.Find(IDField & "=" & If(UseGUID, DXCode, "'" & Replace(DXCode, "'", "''") & "'"))
							If Not me_ADOSet.EOF Then
								me_ADOSet.Fields("_ID").Value = .Field("ID")
							End If
							.NextRec()
						Loop
					End With
					If Completed Then
						GoTo prefetched
					End If
					' Restores the outer cursor to the saved row so the next batch starts where
					' this one ended.
					.MoveFirst()
					.Bookmark = vBookMark
					Codes = ""

				End If
			Loop
			.MoveFirst()
		End With
prefetched:
		Return True
noprefetch:
	End Function

	''' <summary>
	''' If no FindOption is given, the filter is "1=0", which matches no rows. The object is then
	''' opened for its field layout only.
	''' </summary>
	Private Function GetSAFObject(ByVal SAFType As String, Optional ByVal FindOption As String = "", Optional ByVal CreateNewSAFObject As Boolean = False) As Boolean
		Dim SearchStr As String
		Dim LD As LinkDescriptor
		If FindOption = "" Then
			SearchStr = "1=0"
		Else
			SearchStr = FindOption
		End If
		On Error GoTo none
		If SAFType = "" Then Exit Function
		' A new object is created when the type changes or nothing is cached. For imports, each
		' field whose link parses goes into me_FieldMap, and a repeated field name makes Add
		' throw, so the function returns False.
		If SAFType <> me_SAFType Or me_SAFObject Is Nothing Then
			If g_SAFServer Is Nothing Then Exit Function
			me_SAFObject = g_SAFServer.InitObject(SAFType, "", SearchStr, "*", SAFRecordSetType.SAFRecordSetTypeSearch)
			If me_SAFObject Is Nothing Then Exit Function
			me_SAFType = SAFType
			If g_ImportExport = SAFPluginTypeEnum.SAFPluginTypeAdoImp Then
				For Each Field As ISAFField In me_SAFObject.Fields
					LD = New LinkDescriptor()
					With LD
						If .ParseLink(me_SAFType, Field, me_ADOSet) Then
							me_FieldMap.Add(.FieldName, LD)
						End If
					End With
				Next
			End If
		Else
			' For the same type, a fresh object is built only when one is requested or a real
			' filter is given. Otherwise the cached object just gets the "1=0" filter.
			If CreateNewSAFObject Or SearchStr <> "1=0" Then
				me_SAFObject = g_SAFServer.InitObject(SAFType, "", SearchStr, "*", SAFRecordSetType.SAFRecordSetTypeSearch)
			Else
				me_SAFObject.Filter = SearchStr
			End If
		End If
		GetSAFObject = True
		Exit Function
none:
	End Function

	''' <summary>
	''' The key column and the select list depend on the type. GRArtCompletion and MRBOM query
	''' GRArticle and match it through the DXCGRArticle column. Any unknown type falls back to a
	''' SAFIndex column if the recordset has one.
	''' </summary>
	Public Function ScanExisting(ByVal SAFType As String, Optional ByVal FillWithZeros As Boolean = False, Optional Mode As String = "") As Boolean

		Dim Codes, DXCode, TableFields, IDField As String
		Dim UseGUID As Boolean, SAFIndex As Boolean
		Dim vBookMark As Object
		Dim bGRArtCompletion, bMRBOM, Completed As Boolean

		vBookMark = Nothing

		On Error GoTo ScanExit
		If me_ADOSet Is Nothing Then GoTo ScanExit
		If g_SAFServer Is Nothing Then GoTo ScanExit

		If SAFType = "" Then GoTo ScanExit
		If SAFType = "GRReport" Or SAFType = "SAFForms" Or SAFType = "SAFScript" Or SAFType = "SAFMacro" Then
			TableFields = "DXCODE, ID, TS"
			IDField = "DXCODE"
		ElseIf SAFType = "SAFShortcut" Or SAFType = "SAFTree" Or SAFType = "SAFOptionList" Then
			TableFields = "SAFIndex, ID, Name"
			IDField = "SAFIndex"
		ElseIf isRegister(g_SAFServer.SAFConnect, Nothing, SAFType) Or SAFType = "DRSTOCKRESERVE" Or SAFType = "BRPERIOD" Or SAFType = "BRPERIODBEGINNING" Or SAFType = "BQSTATEMENT" Or SAFType = "WQSTATEMENT" Or SAFType = "BQBUDGET" Then
			TableFields = "DXCODE, ID, TS"
			IDField = "DXCODE"
		ElseIf isDocument(g_SAFServer.SAFConnect, Nothing, SAFType) Or SAFType = "GDOCUMENT" Then
			UseGUID = True
			TableFields = "DOCGUID, ID, REFTYPE, TS, DOCNAME, DOCDATE, SOURCEDOCNO"
			IDField = "DOCGUID"
		ElseIf SAFType = "GRFILTER" Then
			TableFields = "NAME, ID"
			IDField = "NAME"
		ElseIf SAFType = "GRArtCompletion" Then
			bGRArtCompletion = True
			TableFields = "DXCODE, ID, TS"
			IDField = "DXCODE"
			SAFType = "GRArticle"
		ElseIf SAFType = "MRBOM" Then
			bMRBOM = True
			TableFields = "DXCODE, ID, TS"
			IDField = "DXCODE"
			SAFType = "GRArticle"
		ElseIf SAFType = "GDCONTRACT" Then
			TableFields = "DOCGUID, ID, TS, DOCDATE"
			IDField = "DOCGUID"
			UseGUID = True
		Else
			' Resume Next turns a missing SAFIndex field into a non-zero Err, which is checked
			' next, instead of a jump to ScanExit.
			On Error Resume Next
			IDField = me_ADOSet.Fields("SAFIndex").Name
			If Err.Number = 0 Then
				TableFields = "SAFINDEX, ID"
				SAFIndex = True
			Else
				GoTo ScanExit
			End If
			On Error GoTo ScanExit

		End If

		Dim tmpSAFObj As ISAFObject

		With me_ADOSet
			.MoveFirst()
			Do Until .EOF
				If UseGUID Then
					Codes = Codes & "'" & Replace(Convert.ToString(.Fields("DOCGUID").Value), "'", "''") & "',"
				Else
					' Under Option Compare Text this also matches "GRFILTER". The N prefix marks
					' the names as Unicode literals.
					If SAFType = "GRFilter" Then
						Codes = Codes & "N'" & Replace(Convert.ToString(.Fields("Name").Value), "'", "''") & "',"
					ElseIf SAFType = "SAFShortcut" Or SAFType = "SAFTree" Or SAFType = "SAFOptionList" Or SAFIndex Then
						' In SAFShortcut mode, the REALSAFIndex value is both sent to the server
						' and searched for with Find below.
						If Mode = "SAFShortcut" And SAFType = "SAFShortcut" Then
							Codes = Codes & "N'" & Replace(Convert.ToString(.Fields("REALSAFIndex").Value), "'", "''") & "',"
						Else
							Codes = Codes & "N'" & Replace(Convert.ToString(.Fields("SAFIndex").Value), "'", "''") & "',"
						End If
					ElseIf bGRArtCompletion Or bMRBOM Then
						Codes = Codes & "N'" & Replace(Convert.ToString(.Fields("DXCGRArticle").Value), "'", "''") & "',"
					Else
						Codes = Codes & "N'" & Replace(Convert.ToString(.Fields("DXCode").Value), "'", "''") & "',"
					End If
				End If
				' Zeroing _ID first means rows that have no server match end with 0 instead of an
				' ID left from an earlier scan.
				If (FillWithZeros) Then .Fields("_ID").Value = 0

				.MoveNext()
				If (Len(Codes) > 30000 Or .EOF) Then
					If .EOF Then
						Completed = True
					Else
						vBookMark = .Bookmark
					End If
					' Leaving here still returns True.
					If Len(Codes) = 0 Then Exit Do
					Codes = Left(Codes, Len(Codes) - 1)
					' Results are ordered by ID. The nolock hint reads the table without waiting
					' on locks.
					tmpSAFObj = g_SAFServer.InitObject("SELECT " & TableFields & " FROM " & SAFType & " with (nolock) WHERE " & IDField & " IN(" & Codes & ") ORDER BY ID", "", "", "", SAFRecordSetType.SAFRecordSetTypeSQL)
					If tmpSAFObj Is Nothing Then GoTo ScanExit
					With tmpSAFObj
						Do Until .EOF
							DXCode = Convert.ToString(.Field(IDField))
							me_ADOSet.MoveFirst()
							If bGRArtCompletion Or bMRBOM Then
								me_ADOSet.Find("DXCGRArticle='" & Replace(DXCode, "'", "''") & "'")
							Else

								If Mode = "SAFShortcut" Then
									me_ADOSet.Find("REALSAFINDEX=" & If(UseGUID, DXCode, "'" & Replace(DXCode, "'", "''") & "'"))
								Else
									me_ADOSet.Find(IDField & "=" & If(UseGUID, DXCode, "'" & Replace(DXCode, "'", "''") & "'"))
								End If
							End If
							If Not me_ADOSet.EOF Then
								me_ADOSet.Fields("_ID").Value = .Field("ID")
							End If
							.NextRec()
						Loop
					End With
					If Completed Then Exit Do
					.MoveFirst()
					.Bookmark = vBookMark
					Codes = ""
				End If
			Loop
		End With
		ScanExisting = True

' Errors and early exits also reach this point, so the function returns False unless the scan
' completed.
ScanExit:
		If bGRArtCompletion Then
			SAFType = "GRArtCompletion"
		ElseIf bMRBOM Then
			SAFType = "MRBOM"
		End If
	End Function


End Class
