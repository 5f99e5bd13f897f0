' Wraps a SAF object together with an ADO recordset that carries its data for import and export.
' SetSAFObject binds the object, registers the first proxy of each type in g_ADOProxies, and
' builds a recordset only if none exists. XMLLoad replaces that recordset from a file. XMLSave
' persists it, after optional row rewriting for reverse exports, and registers the table with
' g_ADOMaster. ExportRSet walks the object's records through ExportRecord between PushState and
' PopState. Option Compare Text makes the type and field-name comparisons with =, <> and Select
' Case case-insensitive.
Option Compare Text

Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFTypeLibNET

Partial Friend Class ADOProxy

	Public Event Advance As AdvanceEventHandler

	' PROPERTY: OBJECT - Описание объекта, замещаемого прокси-объектом
	Private me_SAFObject As ISAFObject
	Private me_SAFType As String
	Private me_InLink As String

	Public Master As Boolean
	Public DocMaster As Boolean
	Public ParentID As Integer

	Public ADOSetID As Integer

	Public ParentName As String ' Имя родительского проксей (так, на всякий случай)

	Private mImportedSAFTreeIDs As String '! Дополнение к другим обьектам.
	''' <summary>
	''' Set only by a successful XMLLoad.
	''' </summary>
	Private ImportedFromXML As Boolean

	' Коллекция полей по имени, элемент - расположение физическое (объект + имя поля)
	Private me_ADOFields As HashSet(Of String)
	' Набор данных, используемый для передачи значений импортируемых данных
	Private me_ADOSet As ADODB.Recordset ' Источник - используется основное соединение
	''' <summary>
	''' Set when any row export asks for a rescan, and cleared only by Rescan.
	''' </summary>
	Private me_Rescan As Boolean ' Необходим пересчет 
	Private me_Scanned As Boolean '! Пересчет уже сделан.
	Private inAction As Boolean


	Private me_StateStack As Stack(Of Object())
	Private mCancelImport As Boolean

	Public Property SAFType() As String
		Get
			SAFType = me_SAFType
		End Get
		Set(ByVal Value As String)
			me_SAFType = Value
		End Set
	End Property

	Public Property InLink() As String
		Get
			InLink = me_InLink
		End Get
		Set(ByVal Value As String)
			me_InLink = Value
		End Set
	End Property

	Public ReadOnly Property NeedRescan() As Boolean
		Get
			NeedRescan = me_Rescan
		End Get
	End Property
	''' <summary>
	''' Only clears the rescan flag; it sets no return value.
	''' </summary>
	Public Function Rescan() As ADOProxyErrors
		me_Rescan = False
	End Function
	''' <summary>
	''' Returns False for Nothing or on any error. An existing recordset is kept, so rebinding
	''' reuses its rows, and the field set is reset only when a new recordset is built.
	''' </summary>
	Private Function SetSAFObject(ByVal SAFObject As ISAFObject) As Boolean
		On Error GoTo err_
		'- Привязка к объекту
		me_SAFObject = SAFObject
		If me_SAFObject Is Nothing Then
			me_SAFType = ""
		Else
			me_SAFType = me_SAFObject.SAFType
			If Not g_ADOProxies.ContainsKey(me_SAFType) Then
				g_ADOProxies.Add(me_SAFType, Me)
			End If
			If me_ADOSet Is Nothing Then
				me_ADOSet = ADOFabricate()
				me_ADOFields = Nothing
			End If
			SetSAFObject = True
		End If
err_:
	End Function
	''' <summary>
	''' With no FileName, the file is the type plus ".xml", so type SDInvoice and path "out" give
	''' "out\SDInvoice.xml".
	''' </summary>
	Public Function XMLSave(ByVal PathName As String, Optional ByVal FileName As String = "") As ADOProxyErrors
		Dim TableName As String
		If FileName = "" Then
			TableName = me_SAFType & ".xml"
		Else
			TableName = FileName
		End If
		Dim TableType As String = me_SAFType
		If g_ReverseDocExport OrElse g_ReverseITExport Then
			Select Case TableType
				' Document rows: DocName is blanked and RefType mapped. In IT mode, SDConsignmD
				' swaps department and store. Otherwise every type but GDocument moves the owner
				' into partner and company, then blanks owner and employee. Rows are updated in
				' place, so the recordset keeps the rewritten values after saving.
				Case "GDocument", "SDInvoice", "PDInvoice", "SDConsignmD", "PDReceiptD"
					With me_ADOSet
						If .RecordCount > 0 Then .MoveFirst()
						Do Until .EOF
							.Fields("DocName").Value = ""

							.Fields("RefType").Value = ReverseField(Convert.ToString(.Fields("RefType").Value))

							If g_ReverseITExport AndAlso TableType = "SDConsignmD" Then
								Dim v = .Fields("DXCGRDepartment").Value
								.Fields("DXCGRDepartment").Value = .Fields("DXCDRStore").Value
								.Fields("DXCDRStore").Value = v
							End If

							If Not g_ReverseITExport AndAlso TableType <> "GDocument" Then
								.Fields("DXCPartner").Value = .Fields("DXCOwner").Value
								.Fields("DXCGRCompany").Value = .Fields("DXCOwner").Value
								.Fields("DXCOwner").Value = ""
								.Fields("DXCEREmployee").Value = ""
							End If

							.Update()

							.MoveNext()
						Loop
					End With
				' In IT mode the department moves to receiver and the sender moves to department,
				' and the sender becomes null. Otherwise receiver and sender are swapped.
				Case "DDStoreDRow"
					With me_ADOSet
						If .RecordCount > 0 Then .MoveFirst()
						Do Until .EOF
							If g_ReverseITExport Then
								.Fields("DXCReceiverStore").Value = .Fields("DXCGRDepartment").Value
								.Fields("DXCGRDepartment").Value = .Fields("DXCSenderStore").Value
								.Fields("DXCSenderStore").Value = System.DBNull.Value
							Else

								Dim v = .Fields("DXCReceiverStore").Value
								.Fields("DXCReceiverStore").Value = .Fields("DXCSenderStore").Value
								.Fields("DXCSenderStore").Value = v
							End If


							.Update()
							.MoveNext()
						Loop
					End With
			End Select
			' The type is renamed in the file name too, including a caller-given name that
			' contains it.
			TableName = Replace(TableName, TableType, ReverseField(TableType))
			TableType = ReverseField(TableType)
		End If
		' A separator is added only when the path lacks a trailing backslash.
		If Right(PathName, 1) <> "\" Then
			TableName = PathName & "\" & TableName
		Else
			TableName = PathName & TableName
		End If
		' A failed save raises to the caller, as the edits above do, and registers nothing.
		me_ADOSet.Save(TableName, ADODB.PersistFormatEnum.adPersistXML)
		' The count is read after any reverse rewriting, which changes values but not the number
		' of rows.
		g_ADOMaster.RegisterTable(TableType, me_ADOSet.RecordCount, TableName, Master, DocMaster)
	End Function

	Public Function SaveToFile(ByVal FileName As String, ByVal FieldName As String, Optional ByVal WriteMode As SAFServFunctions.ReadMode = SAFServFunctions.ReadMode.apeNormalMode) As ADOProxyErrors
		SaveToFile = ADOProxyErrors.apeNoError

		On Error GoTo err_
		' Only both names being empty is refused; any failure in Bin2File also yields apeError.
		If FileName = "" AndAlso FieldName = "" Then GoTo err_
		SAFServFunctions.Bin2File(FileName, me_SAFObject.Field(FieldName), WriteMode)
		SaveToFile = ADOProxyErrors.apeNoError
		Exit Function
err_:
		On Error Resume Next
		SaveToFile = ADOProxyErrors.apeError
	End Function

	Public Function XMLLoad(ByVal FileName As String) As ADOProxyErrors
		On Error GoTo err_
		XMLLoad = ADOProxyErrors.apeNoError
		' Any previous recordset is dropped before the file is opened with a static optimistic
		' cursor.
		me_ADOSet = New ADODB.Recordset()
		me_ADOSet.Open(FileName, g_ADOConn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic, ADODB.CommandTypeEnum.adCmdFile)
		me_ADOFields = Nothing

		' Marks the key column for optimized lookup: DocGUID for document types, DXCode for
		' registers.
		If DocRecord(me_SAFType) Then
			me_ADOSet.Fields("DocGUID").Properties("Optimize").Value = True
		ElseIf SAFServFunctions.isRegister(g_SAFServer.SAFConnect, Nothing, me_SAFType) Then
			me_ADOSet.Fields("DXCode").Properties("Optimize").Value = True
		End If

		ImportedFromXML = True
		Exit Function
err_:
		' On failure the proxy is left without a recordset, and a translated message naming the
		' file is appended to g_ImpMessages.
		me_ADOSet = Nothing
		me_ADOFields = Nothing
		g_ImpMessages = g_ImpMessages & vbCrLf & g_SAFServer.Translate("Err_XMLFileOpen", SAFLanguageEnum.safLngEnglish, SAFLanguageEnum.safLngUserInterface) & vbCrLf & vbTab & " - " & FileName & vbCrLf
	End Function
	''' <summary>
	''' Gives 0 when there is no recordset or reading the count fails.
	''' </summary>
	Public Function RecCount() As Integer
		' Количество записей в проксируемом наборе
		On Error Resume Next
		If Not me_ADOSet Is Nothing Then
			RecCount = me_ADOSet.RecordCount
		End If
	End Function

	'! На вход SAFMedia
	Public Function ExportRSet(ByRef SAFObject As ISAFObject, Optional ByVal BackLink As String = "", Optional ByVal BackID As Object = Nothing, Optional ByVal LastTable As String = "", Optional ByVal Mode As String = "") As ADOProxyErrors
		Dim SAF_BackID As Object

		' A Field passed as BackID contributes its value; anything else is used as is.
		SAF_BackID = If(TypeOf BackID Is ADODB.Field, CType(BackID, ADODB.Field).Value, BackID)
		' Emptiness is tested before PushState, so an empty source returns apeNoError without
		' touching the state stack.
		SAFObject.FirstRec()

		If SAFObject.EOF Then
			ExportRSet = ADOProxyErrors.apeNoError
			Exit Function
		End If

		If Not PushState() Then
			ExportRSet = ADOProxyErrors.apeNeedRescan
			Exit Function
		End If

		ExportRSet = ADOProxyErrors.apeNoError

		On Error GoTo err_

		If Not SetSAFObject(SAFObject) Then
			GoTo err_
		Else
			With me_SAFObject
				' Records are walked only when the type differs from LastTable or BackLink is one
				' of the two special links.
				If (.SAFType <> LastTable) OrElse (BackLink = "IDFIRST") OrElse (BackLink = "DXCSAFTree") Then
					.FirstRec()
					Do Until .EOF
						' Только для обратного импорта
						If .SAFType = "SAFTree" AndAlso BackLink = "DXCSAFTree" Then
							ExportRSet = ExportRecord(BackLink, SAF_BackID, LastTable, Mode)
						Else
							ExportRSet = ExportRecord("", Nothing, LastTable, Mode)
						End If

						' apeError stops the walk but still pops state. A rescan request only sets
						' the flag, and the result is the last row's code. A user abort pops via
						' PopStateAfterAbort and returns at once.
						Select Case ExportRSet
							Case ADOProxyErrors.apeError
								Exit Do
							Case ADOProxyErrors.apeNeedRescan
								me_Rescan = True
							Case ADOProxyErrors.apeUserAbort
								PopStateAfterAbort()
								Exit Function
								' К несчастью, пришлось поступиться №156
							Case ADOProxyErrors.apeNoError
								'Pass
						End Select
						.NextRec()
					Loop
				End If
			End With
			If Not PopState() Then
				ExportRSet = ADOProxyErrors.apeError
			End If
		End If
		Exit Function
err_:
		PopState()
		ExportRSet = ADOProxyErrors.apeError
	End Function
End Class
