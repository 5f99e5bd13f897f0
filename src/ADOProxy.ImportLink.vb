Option Compare Text

Imports ADODB

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions

Partial Friend Class ADOProxy
	
    ''' <summary>
    ''' Resolves one reference value to the ID of a record of type me_SAFType, working in three
    ''' tiers. It first checks the proxy's own recordset, whose _ID column caches earlier results.
    ''' If that finds nothing, it queries the database. If the database has no match either, it
    ''' imports or inserts the record and queries again. The result is 0 when nothing resolves. Any
    ''' runtime error jumps to ExitFunc, which restores the cursor and returns whatever ID had been
    ''' reached.
    ''' </summary>
    Public Function ImportLink(ByRef mSAFConnect As Mellaria.SAF.SAFTypeLibNET.ISAFConnect, FName As String, FValue As String, ParentName As String, LinkName As String, Optional ByVal DocID As Integer = 0, Optional ByVal Mode As String = "") As Integer

        Dim i As Integer
        Dim SavedBookmark As Object

        Dim NoDuplicates As Boolean
        Dim sFilter As String
        Dim SQLStr As String
        Dim ColName As String

        Dim ReserveCode As String

        Dim TempProxy As ADOProxy

        Dim OSAFRec As ISAFObject
        Dim TmpSAFRec As ISAFObject

        Dim FExist As Boolean
        On Error GoTo ExitFunc

        ' Passed to ImportRecord, and also forces the import branch below even when the SQL query
        ' already finds a row.
        If ParentName = "GRReport" AndAlso FName = "IDSAFSCRIPT" Then NoDuplicates = True
        ' An ExportID is matched only among rows whose document is the previous document of DocID
        ' in GDocRel. An empty value returns 0 at once without touching the cache.
        If FName = "ExportID" Then
            If FValue = "" Then
                GoTo ExitFunc
            Else
                SQLStr = "SELECT R.ID" & vbNewLine & "FROM " & me_SAFType & " R with (nolock) INNER JOIN GDocRel REL with (nolock) ON R.IDDoc=REL.IDPrevDoc" & vbNewLine & "WHERE REL.IDNextDoc=" & Convert.ToString(DocID) & " AND R.ExportID=N'" & Replace(FValue, "'", "''") & "'"
                sFilter = "ID=" & FValue
                ColName = "ID"
            End If
        ElseIf ((ParentName = "GDocRel") AndAlso ((FName = "IDPREVDOC") OrElse (FName = "IDNEXTDOC"))) OrElse (LinkName = "IDREF") OrElse (FName = "IDSOURCEDOC") Then
            SQLStr = "SELECT ID FROM GDocument with (nolock) WHERE DocGUID='" & Replace(FValue, "'", "''") & "'"
            sFilter = "DocGUID='" & FValue & "'"
            ColName = "DocGUID"

            'ПРоверяем8Х-я ВидОперации есть в GDocument ?
            If (ParentName = "SDConsignmD" Or ParentName = "PDReceiptD") And me_SAFType Like "?DOrder" Then
                TempProxy = mdlGlobal.GetADOProxy("GDocument")
                If TempProxy.Is_ImpMaster("DocGUID='" & FValue & "'") Then
                    ' The order's own row, found by its GUID, gives the ID that
                    ' g_ImportedDocIDs holds once the order was imported.
                    me_ADOSet.MoveFirst()
                    me_ADOSet.Find(sFilter, , SearchDirectionEnum.adSearchForward)
                    ' The ID is wrapped in commas so that it matches only as a whole entry. For
                    ' example, 12 is found in ",5,12," but not in ",112,". The order is imported
                    ' only when its ID is not yet in the list.
                    If InStr(1, mdlGlobal.g_ImportedDocIDs, "," & Convert.ToString(GetADOField("ID")) & ",", CompareMethod.Text) = 0 Then
                        TempProxy = mdlGlobal.GetADOProxy(me_SAFType)
                        If Not TempProxy.ImportRecord("DocGUID='" & FValue & "'", False, False, ParentName, False, False, Mode) Then
                            mdlGlobal.g_ImpMessages = mdlGlobal.g_ImpMessages & me_SAFType & vbTab & " GUID: " & FValue & mdlGlobal.gImpRecError & vbNewLine
                        End If
                    End If
                End If
                TempProxy = Nothing
            End If

        ElseIf ParentName = "GDContractRecord" AndAlso FName = "IDGDContract" Then
            SQLStr = "SELECT ID FROM GDContract with (nolock) WHERE DocGUID='" & Replace(FValue, "'", "''") & "'"
            sFilter = "DocGUID='" & FValue & "'"
            ColName = "DocGUID"
        ElseIf me_SAFType = "SAFOptionList" AndAlso ParentName = "BRAccInf" Then
            SQLStr = "SELECT ID FROM " & "SAFOptionList" & " with (nolock) WHERE " & LinkName
            sFilter = "ID='" & FValue & "'"
            ColName = "ID"
        ElseIf me_SAFType = "SAFTree" OrElse me_SAFType = "GRFilter" Then
            SQLStr = "SELECT ID FROM " & me_SAFType & " with (nolock) WHERE SAFIndex=N'" & Replace(FValue, "'", "''") & "'"
            sFilter = "SAFIndex='" & Replace(FValue, "'", "''") & "'"
            ColName = "SAFIndex"
        Else
            ' While a new lot is being imported under PDReceiptD, the value is first mapped
            ' through g_DictDRStockReserve, falling back to the value itself. The database is
            ' queried with the mapped code, but the cache filter keeps the original value, so
            ' cache rows stay keyed by what the import file holds.
            If g_NewLotRecord AndAlso me_SAFType = "DRStockReserve" And Left(mdlGlobal.gMasterInfo, 10) = "PDReceiptD" Then
                ReserveCode = ""
                If Not g_DictDRStockReserve.TryGetValue(FValue, ReserveCode) Then ReserveCode = FValue
                SQLStr = "SELECT ID FROM " & me_SAFType & " with (nolock) WHERE DXCode=N'" & Replace(ReserveCode, "'", "''") & "'"
                sFilter = "DXCode='" & Replace(FValue, "'", "''") & "'"
                ColName = "DXCode"
            Else
                SQLStr = "SELECT ID FROM " & me_SAFType & " with (nolock) WHERE DXCode=N'" & Replace(FValue, "'", "''") & "'"
                sFilter = "DXCode='" & Replace(FValue, "'", "''") & "'"
                ColName = "DXCode"
            End If

        End If

        If Not me_ADOSet Is Nothing Then
            With me_ADOSet
                ' The lookup runs only when the recordset has rows. The bookmark is saved only
                ' when the cursor sits on a real row, since at BOF or EOF there is nothing to
                ' restore.
                If Not .EOF OrElse Not .BOF Then
                    If (Not .EOF AndAlso Not .BOF) Then SavedBookmark = .Bookmark
                    .MoveFirst()
                    .Find(sFilter, , SearchDirectionEnum.adSearchForward)
                    If Not .EOF Then
                        i = GetADOField("_ID")
                    End If
                    ' In fast import, a value missing from a non-empty cache that did not come
                    ' from XML may be created directly by the INSERT below instead of through
                    ' ImportRecord.
                    If g_FastImport AndAlso (i = 0) AndAlso ImportedFromXML = False Then
                        FExist = True
                    End If
                End If
            End With
        End If

        ' The database is queried only when the cache gave no ID.
        If i = 0 Then
            OSAFRec = mSAFConnect.Parent.InitObject(SQLStr, "", "", "", SAFRecordSetType.SQL_RECORD)
            If Not OSAFRec Is Nothing Then
                ' The import or insert path runs when the query returns no row, except for
                ' VDVoucherRow source documents, GRBankAccount and ExportID. Those cases go
                ' straight to reading the query result. GRReport script links always take the
                ' import path.
                If (OSAFRec.EOF AndAlso ((ParentName <> "VDVoucherRow" OrElse FName <> "IDSOURCEDOC") AndAlso me_SAFType <> "GRBankAccount" AndAlso FName <> "ExportID")) OrElse (ParentName = "GRReport" AndAlso FName = "IDSAFSCRIPT") Then
                    me_InLink = FName

                    ' Option list entries are imported by ID and then re-read through the same
                    ' query at SelNewRec.
                    If me_SAFType = "SAFOptionList" Then
                        If Not ImportRecord("ID='" & FValue & "'", False, False, ParentName, False, False, Mode) Then
                            mdlGlobal.g_ImpMessages = mdlGlobal.g_ImpMessages & me_SAFType & vbTab & " ID: " & FValue & mdlGlobal.gImpRecError & vbNewLine
                        End If

                        GoTo SelNewRec
                    End If

                    ' A bare row is inserted when FExist is set or when the proxy has no records
                    ' to import from. Code, DXCode and, if the type has one, Name are all set to
                    ' the value. TS is today's date plus the current time, joined through their
                    ' OLE Automation day values.
                    If FExist = True OrElse RecCount() = 0 Then
                        If Not (LinkName = "IDREF") Then
                            TmpSAFRec = mSAFConnect.Parent.NewObject(me_SAFType)
                            ' The new object is created only to test whether the type has a Name
                            ' field, which decides which INSERT column list is used.
                            If mdlGlobal.HasField(TmpSAFRec, "Name") Then
                                mSAFConnect.ExecuteSQL("INSERT INTO " & me_SAFType & "(Code, Name, DXCode, TS)" & vbNewLine & "VALUES (N'" & Replace(FValue, "'", "''") & "', N'" & Replace(FValue, "'", "''") & "', N'" & Replace(FValue, "'", "''") & "'" & vbNewLine & "   , " & SAFServFunctions.SQLDate(System.DateTime.FromOADate(Today.ToOADate + TimeOfDay.ToOADate), True, True) & ")", SQLExecuteEnum.SQL_EXECUTE)
                            Else
                                mSAFConnect.ExecuteSQL("INSERT INTO " & me_SAFType & "(Code, DXCode, TS)" & vbNewLine & "VALUES (N'" & Replace(FValue, "'", "''") & "', N'" & Replace(FValue, "'", "''") & "', " & SAFServFunctions.SQLDate(System.DateTime.FromOADate(Today.ToOADate + TimeOfDay.ToOADate), True, True) & ")", SQLExecuteEnum.SQL_EXECUTE_NORECORDS)
                            End If

                            TmpSAFRec = Nothing
                            GoTo SelNewRec
                        End If
                    End If

                    ' Document references are imported only when GDocument marks that GUID as a
                    ' master record of the import, and then through the proxy for the target type.
                    If LinkName = "IDREF" Then
                        TempProxy = mdlGlobal.GetADOProxy("GDocument")
                        If TempProxy.Is_ImpMaster("DocGUID='" & FValue & "'") Then
                            TempProxy = mdlGlobal.GetADOProxy(me_SAFType)

                            If Not TempProxy.ImportRecord("DocGUID='" & FValue & "'", False, False, ParentName, False, False, Mode) Then
                                mdlGlobal.g_ImpMessages = mdlGlobal.g_ImpMessages & me_SAFType & vbTab & " GUID: " & FValue & mdlGlobal.gImpRecError & vbNewLine
                            End If
                        End If
                        TempProxy = Nothing
                    ElseIf me_SAFType = "GRFilter" Then
                        ' Filters are imported by SAFIndex and always with an empty Mode.
                        If Not ImportRecord("SAFIndex='" & Replace(FValue, "'", "''") & "'", NoDuplicates, False, ParentName, False, False, "") Then
                            mdlGlobal.g_ImpMessages = mdlGlobal.g_ImpMessages & mdlGlobal.gImpRecError & " [" & me_SAFType & vbTab & " SAFIndex: " & FValue & "]" & vbNewLine
                        End If
                    Else
                        ' SeekField supplies the key field that the import filter matches on.
                        If Not ImportRecord(SeekField(me_SAFType, "") & "='" & Replace(FValue, "'", "''") & "'", NoDuplicates, False, ParentName, False, False, Mode) Then
                            mdlGlobal.g_ImpMessages = mdlGlobal.g_ImpMessages & mdlGlobal.gImpRecError & " [" & me_SAFType & vbTab & " " & SeekField(me_SAFType, "") & ": " & FValue & "]" & vbNewLine
                        End If
                    End If

' The original query is run again to pick up the ID of the row just imported or inserted. If the
' row is still missing, the result stays 0.
SelNewRec:
                    OSAFRec = mSAFConnect.Parent.InitObject(SQLStr, "", "", "", SAFRecordSetType.SQL_RECORD)
                    If Not OSAFRec.EOF Then
                        i = OSAFRec.Field("ID")
                    End If
                Else
                    i = OSAFRec.Field("ID")
                End If

                ' IDs for bank accounts and option lists are not written back to the cache.
                If me_SAFType = "GRBankAccount" OrElse me_SAFType = "SAFOptionList" Then

                Else
                    If Not me_ADOSet Is Nothing Then
                        ' The cursor is off EOF only when the Find above landed on a row whose _ID
                        ' was 0. That row receives the resolved ID.
                        If Not me_ADOSet.EOF Then
                            me_ADOSet.Fields("_ID").Value = i
                            me_ADOSet.Update()
                        ElseIf g_FastImport Then
                            me_ADOSet.AddNew()
                            me_ADOSet.Fields("_ID").Value = i
                            me_ADOSet.Fields(ColName).Value = FValue
                            me_ADOSet.Update()
                        End If
                    ElseIf g_FastImport Then
                        ' In fast import with no recordset yet, a client-side cache is built with
                        ' only _ID and the key column. Clearing me_ADOFields makes GetADOField
                        ' rebuild its field list for the new set.
                        me_ADOSet = New ADODB.Recordset
                        me_ADOFields = Nothing

                        With me_ADOSet
                            .CursorLocation = ADODB.CursorLocationEnum.adUseClient
                            .Fields.Append("_ID", DataTypeEnum.adInteger)
                            .Fields.Append(ColName, DataTypeEnum.adVarWChar, 127)
                            .Open()

                            ' The ADO Optimize property indexes the key column, so later Find
                            ' calls on it are faster.
                            .Fields(ColName).Properties("Optimize").Value = True

                            .AddNew()
                            .Fields("_ID").Value = i
                            .Fields(ColName).Value = FValue
                            .Update()
                        End With
                    End If
                End If
            End If
        End If

ExitFunc:
        ' Runs on both normal and error exits. It returns the caller's cursor to the row it was on
        ' before the searches above moved it.
        If IsNothing(SavedBookmark) = False Then
            me_ADOSet.Bookmark = SavedBookmark
        End If

        TmpSAFRec = Nothing
        OSAFRec = Nothing

        ImportLink = i

    End Function
	
	Public Function GetADOSet() As ADODB.Recordset
        On Error Resume Next
        GetADOSet = me_ADOSet
	End Function
	
	
	''' <summary>
	''' Fills the set of upper-cased field names that GetADOField uses for case-insensitive
	''' existence checks. The set must be cleared whenever me_ADOSet is replaced, so that it is
	''' rebuilt.
	''' </summary>
	Private Sub FillADOFieldsList()
		me_ADOFields = New HashSet(Of String)
		For Each oadoField As ADODB.Field In me_ADOSet.Fields
			me_ADOFields.Add(oadoField.Name.ToUpper)
		Next
    End Sub
	
    ''' <summary>
    ''' Returns Nothing for a field the recordset lacks. A nonzero RecID moves the cursor to the row
    ''' with that ID and leaves it there. If no such row exists, the result is Nothing and the
    ''' cursor stays at EOF.
    ''' </summary>
    Public Function GetADOField(FieldName As String, Optional ByVal RecID As Integer = 0) As Object

        Dim TmpResult As Object = Nothing

        'Получаем значение указанного поля
        If me_ADOFields Is Nothing Then FillADOFieldsList()

        If me_ADOFields.Contains(FieldName.ToUpper) = False Then Return Nothing

        If RecID = 0 Then
            'Получаем значение указанного поля из текущей записи
            TmpResult = me_ADOSet.Fields(FieldName).Value
        ElseIf RecID <> 0 Then
            'Получаем значение указанного поля из записи RecID
            me_ADOSet.MoveFirst()
            me_ADOSet.Find("ID" & "=" & Convert.ToString(RecID), , SearchDirectionEnum.adSearchForward)
            If Not me_ADOSet.EOF Then
                TmpResult = me_ADOSet.Fields(FieldName).Value
            End If
        End If

        ' Option Compare Text makes these name tests case-insensitive. A Null value becomes a type
        ' default instead: DOCGUID gives "", booleans give False, and dates give OLE Automation
        ' day 0.
        If (IsDBNull(TmpResult)) AndAlso FieldName = "DOCGUID" Then
            TmpResult = ""
        ElseIf IsDBNull(TmpResult) Then
            Select Case me_ADOSet.Fields(FieldName).Type
                Case DataTypeEnum.adBoolean
                    TmpResult = False
                Case DataTypeEnum.adDate
                    TmpResult = System.DateTime.FromOADate(0)
                Case DataTypeEnum.adCurrency, DataTypeEnum.adDouble, DataTypeEnum.adInteger
                    ' A Null numeric field whose name starts with ID stays Nothing, so a missing
                    ' reference is distinct from 0. For example, a Null IDDoc gives Nothing while
                    ' a Null IdentityCode gives 0.
                    If Left(FieldName, 2) = "ID" AndAlso FieldName <> "IDENTITYCODE" Then
                        TmpResult = Nothing
                    Else
                        TmpResult = 0
                    End If
                Case DataTypeEnum.adVarWChar, DataTypeEnum.adLongVarWChar
                    TmpResult = ""
                Case Else
                    TmpResult = Nothing
            End Select
        End If
        GetADOField = TmpResult

    End Function
	
    ''' <summary>
    ''' Finds the first row matching FindOption and returns its _ImpMaster flag. An empty filter, no
    ''' match or an error all give False, and the saved cursor position is restored.
    ''' </summary>
    Public Function Is_ImpMaster(ByVal FindOption As String) As Boolean
        'Проверяем наличие мастер записи в таблице

        On Error GoTo ErrHandle
        Dim A_Bookmark As Object

        If FindOption <> "" Then

            ' At EOF or in an empty set there is no bookmark to read or restore.
            If Not me_ADOSet.EOF And Not me_ADOSet.BOF Then A_Bookmark = me_ADOSet.Bookmark

            With me_ADOSet

                .MoveFirst()
                .Find(FindOption, , SearchDirectionEnum.adSearchForward)

                If Not .EOF Then
                    If .Fields("_ImpMaster").Value Then
                        Is_ImpMaster = True
                    End If
                End If

            End With

            If Not IsNothing(A_Bookmark) Then me_ADOSet.Bookmark = A_Bookmark

        End If

        Exit Function

ErrHandle:

        ' CInt of Nothing is 0, so no restore is attempted when no bookmark was saved.
        If CInt(A_Bookmark) > 0 Then me_ADOSet.Bookmark = A_Bookmark

    End Function

    ''' <summary>
    ''' Returns the cached _ID of the first row matching FindOption. An empty filter, no match or a
    ''' Null _ID gives 0. The Null case jumps to ErrHandle, which performs the bookmark restore that
    ''' the jump skips.
    ''' </summary>
    Public Function GetSAFID(ByVal FindOption As String) As Integer

        'получаем ID импортируемой записи, или 0, если запись отсутствует
        On Error GoTo ErrHandle
        Dim oRecID As Object = Nothing
        Dim A_Bookmark As Object = Nothing

        If FindOption <> "" Then

            With me_ADOSet
                If Not .EOF And Not .BOF Then A_Bookmark = me_ADOSet.Bookmark
                .MoveFirst()
                .Find(FindOption, , SearchDirectionEnum.adSearchForward)

                If Not .EOF Then
                    oRecID = .Fields("_ID").Value
                    If IsDBNull(oRecID) Then GoTo ErrHandle Else GetSAFID = oRecID

                End If
                If Not IsNothing(A_Bookmark) Then .Bookmark = A_Bookmark

            End With

        End If

        Exit Function

ErrHandle:

        If Not IsNothing(A_Bookmark) Then me_ADOSet.Bookmark = A_Bookmark

    End Function

End Class
