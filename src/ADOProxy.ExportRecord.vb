' Copies one source object (me_SAFObject) into the ADO recordset me_ADOSet as a new row, then
' exports the records it links to through the ADOProxy of each target table. If a row with the
' same ID is already in the recordset, only the back-link column is filled and nothing else is
' done. A new row is filled column by column with type-specific blank checks and committed once,
' and later steps write link keys into that same current row with further Update calls. Nested
' exports report apeNeedRescan by setting me_Rescan rather than returning it, and apeUserAbort
' stops the whole chain. Option Compare Text makes every string comparison in the file
' case-insensitive, so "SAFSHORTCUT" matches "SAFShortcut" and "GDOCUMENT" matches "GDocument".
Option Compare Text

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.VB6Helper
Imports ADODB

Partial Friend Class ADOProxy

    ''' <summary>
    ''' Exports the current source object as one row. BackLink names the column in this recordset
    ''' that receives BackID, the key of the row whose export led here. LastTable is the caller's
    ''' table, and Mode "Numeric" names a report file by ID instead of DXCode. The result is
    ''' apeNoError, apeUserAbort or apeError. apeNoError is also returned when a blank key or a
    ''' missing store is only logged because g_SkipExpErrors is set.
    ''' </summary>
    Private Function ExportRecord(Optional ByVal BackLink As String = "", Optional ByVal BackID As Object = Nothing, Optional ByVal LastTable As String = "", Optional ByVal Mode As String = "") As ADOProxyErrors
        Dim RetVal As ADOProxyErrors
        Dim RelatedObject As ISAFObject
        Dim RowObject As ISAFObject
        Dim TreeObject As ISAFObject
        Dim UserDefaults As ISAFObject = Nothing
        Dim LineStart As Integer
        Dim Descriptor As LinkDescriptor
        Dim Cancel As Boolean
        Dim TargetID As Integer
        Dim BackValue As Object
        Dim LineEnd As Integer
        Dim TValue As Object = Nothing
        Dim CurField As ADODB.Field
        Dim Proxy As ADOProxy
        Dim IsNot1899 As Boolean
        Dim IsBlank As Boolean
        Dim NewMessage As String
        ' Keeps the SAFIndex read earlier in the column loop so that a blank REALSAFINDEX can
        ' reuse it. This only works when the SAFIndex column comes before REALSAFINDEX in the
        ' recordset.
        Dim LastSAFIndex As String
        Dim rsetmaster As ADODB.Recordset
        Dim LinkValue As Object = Nothing
        ' Holds the object's saboRestricted attribute while it is switched off for the link phase.
        Dim Restricted As Object

        ' Any runtime error jumps to Err_Export. There it becomes apeError, or me_Rescan for one
        ' specific error number.
        On Error GoTo Err_Export

        ExportRecord = ADOProxyErrors.apeNoError

        ' The SAFTree parent link at 95 is written from this copy.
        BackValue = BackID

        ' rsetmaster and me_ADOSet are the same recordset, so fields set through either name act
        ' on the same current row.
        rsetmaster = Me.me_ADOSet

        ' Find positions the recordset on an existing row with this ID, e.g. criterion "ID=57".
        ' The RecordCount check keeps MoveFirst from running on an empty recordset.
        TargetID = Me.me_SAFObject.Field("ID")
        If rsetmaster.RecordCount > 0 Then
            rsetmaster.MoveFirst()
            rsetmaster.Find("ID=" & Convert.ToString(TargetID), 0, SearchDirectionEnum.adSearchForward)
            ' A row with this ID already exists, so the record is not added twice. Only the link
            ' back to the calling row is written into it.
            If Not rsetmaster.EOF Then
                If Len(BackLink) > 0 Then
                    Me.me_ADOSet.Fields(BackLink).Value = BackID
                    Me.me_ADOSet.Update()
                End If
                Exit Function
            End If
        End If
        ' Gives these types a GUID key in the source before copying. Update saves it back to the
        ' source object, so a later export finds the same SAFIndex.
        If Me.me_SAFType = "GRFilter" OrElse Me.me_SAFType = "SAFShortcut" OrElse Me.me_SAFType = "SAFTree" Then
            If Convert.ToString(Me.me_SAFObject.Field("SAFIndex")) = "" Then
                Me.me_SAFObject.Field("SAFIndex") = System.Guid.NewGuid.ToString()
                Me.me_SAFObject.Update()
            End If
        ElseIf Me.me_SAFType = "SAFOptionList" Then
            If Convert.ToString(Me.me_SAFObject.Field("SAFIndex")) = "" Then
                ' Option lists are keyed by "_" plus Category plus Name, e.g. Category "Units" and
                ' Name "kg" give "_Unitskg".
                Me.me_SAFObject.Field("SAFIndex") = "_" & Convert.ToString(Me.me_SAFObject.Field("Category")) & Convert.ToString(Me.me_SAFObject.Field("Name"))
                Me.me_SAFObject.Update()
            End If
            If Convert.ToString(Me.me_SAFObject.Field("SAFIndex")) = "" Then
                Me.me_SAFObject.Field("SAFIndex") = System.Guid.NewGuid.ToString()
                Me.me_SAFObject.Update()
            End If
        ElseIf Me.me_SAFType = "GROBJECTCATROW" Then
            ' Category rows get a generated DXCode, stored back in the source like the SAFIndex
            ' keys above.
            If Convert.ToString(Me.me_SAFObject.Field("DXCode")) = "" Then
                Me.me_SAFObject.Field("DXCode") = System.Guid.NewGuid.ToString()
                Me.me_SAFObject.Update()
            End If
        End If
        ' Exports the article category first, so its DXCode exists in the target before the
        ' contract row refers to it at 175. A nonzero category ID converts to True, and 0 means
        ' there is no link.
        If Me.me_SAFType = "GDContractRow" Then
            'Nejprve export tovaru u kterých je podle kterého je vyfiltrováno
            If CInt(Me.me_SAFObject.Field("GRObjectCatRow.IDGRObjectCat")) Then
                ' Single quotes in the DXCode are doubled for the filter, e.g. O'Neil becomes
                ' 'O''Neil'.
                RelatedObject = g_SAFServer.InitObject("GRObjectCat", "", "DXCode='" + Replace(Convert.ToString(Me.me_SAFObject.Field("GRObjectCatRow.GRObjectCat.DXCode")), "'", "''") & "'", "*", SAFRecordSetType.srOpen)
                If Not RelatedObject.EOF Then
                    Proxy = GetADOProxy("GRObjectCat")
                    RetVal = Proxy.ExportRSet(RelatedObject, "", "GRObjectCat", "GDContractRow", "")

                    ' apeNeedRescan only raises the flag and the export continues. apeUserAbort is
                    ' passed up. Any other result is ignored here.
                    If RetVal = ADOProxyErrors.apeNeedRescan Then
                        Me.me_Rescan = True
                    ElseIf RetVal = ADOProxyErrors.apeUserAbort Then
                        ExportRecord = ADOProxyErrors.apeUserAbort
                        Exit Function
                    End If
                End If
                RelatedObject = Nothing

            End If
        End If

        ' Starts the new row. Columns are set in the loop below and committed by the Update at
        ' 309. A blank required key cancels the row with CancelUpdate instead.
        rsetmaster.AddNew()
        ' A tree node exported from its parent tree node gets the parent key before the loop,
        ' because mapped link columns are otherwise skipped in the loop.
        If Me.me_SAFType = "SAFTree" AndAlso LastTable = "SAFTree" AndAlso Len(BackLink) > 0 Then rsetmaster.Fields(BackLink).Value = BackValue
        LastSAFIndex = ""
        ' Columns listed in me_FieldMap are link columns and are handled by the descriptor loop
        ' after Update. Columns whose name starts with "_" are never filled.
        For Each CurField In rsetmaster.Fields
            ' #6941 - oprava exportu zaznamu (text v reporte je ulozen v array)
            If Me.me_SAFType = "GRReport" AndAlso CurField.Name = "RepDescription" Then Continue For
            ' Report descriptions and script text are not stored in the row. They are written to
            ' separate files after Update.
            If Me.me_SAFType = "SAFScript" AndAlso CurField.Name = "Script" Then Continue For

            If Not Me.me_FieldMap.ContainsKey(CurField.Name) Then
                If Left(CurField.Name, 1) <> "_" Then
                    ' For query rows, the Argument column gets the result of QueryIDToCode instead
                    ' of the raw value. QueryIDToCode receives the row's Field, Condition and
                    ' Argument together with a fresh BBookingRow or WDocumentRow object and the
                    ' list name "BQList" or "WQList".
                    If CurField.Name = "Argument" Then
                        If Me.me_SAFType = "BQListRow" Or Me.me_SAFType = "BQStatmCondition" Then
                            RowObject = g_SAFServer.NewObject("BBookingRow")
                            TValue = SAFServFunctions.QueryIDToCode(Convert.ToString(Me.me_SAFObject.Field("Field")), Convert.ToString(Me.me_SAFObject.Field("Condition")), Convert.ToString(Me.me_SAFObject.Field("Argument")), RowObject, "BQList")
                            RowObject = Nothing
                        ElseIf Me.me_SAFType = "WQListRow" Or Me.me_SAFType = "WQListRow2" Or Me.me_SAFType = "WQStatmCondition" Then
                            RowObject = g_SAFServer.NewObject("WDocumentRow")
                            TValue = SAFServFunctions.QueryIDToCode(Convert.ToString(Me.me_SAFObject.Field("Field")), Convert.ToString(Me.me_SAFObject.Field("Condition")), Convert.ToString(Me.me_SAFObject.Field("Argument")), RowObject, "WQList")
                            RowObject = Nothing
                        Else
                            TValue = Me.me_SAFObject.Field(CurField.Name)
                        End If
                    ElseIf Me.me_SAFType = "WDocument" AndAlso Right(CurField.Name, 3) = "IDs" Then
                        If Convert.ToString(Me.me_SAFObject.Field(CurField.Name)) <> "" Then
                            Proxy = GetADOProxy(Left(CurField.Name, Len(CurField.Name) - 3))
                            TValue = Proxy.ExportIDList(Convert.ToString(Me.me_SAFObject.Field(CurField.Name)))
                            Proxy = Nothing
                        Else
                            TValue = ""
                        End If
                    ElseIf CurField.Name = "Comments" AndAlso Me.me_SAFType = "SAFShortcut" Then
                        TValue = Me.me_SAFObject.Field(CurField.Name)
                        If InStr(1, Convert.ToString(TValue), "(filter)", CompareMethod.Text) > 0 Then
                            LineEnd = 0
                            LineStart = 1
                            ' Cuts out each line containing "(filter)" that follows a line
                            ' break; text before the first line break is never checked. Each
                            ' pass looks for the next line break after LineEnd, and the loop ends
                            ' when no "(filter)" follows LineEnd or no further line break is found.
                            Do Until InStr(LineEnd + 1, Convert.ToString(TValue), "(filter)", CompareMethod.Text) = 0 Or LineStart = 0
                                LineStart = InStr(LineEnd + 1, Convert.ToString(TValue), vbNewLine, CompareMethod.Text)
                                If LineStart > 0 Then
                                    LineEnd = InStr(LineStart + 1, Convert.ToString(TValue), vbNewLine, CompareMethod.Text)
                                    ' The last line has no line break after it; it runs to the end.
                                    If LineEnd = 0 Then LineEnd = Len(Convert.ToString(TValue)) + 1
                                    ' The slice starts one character after LineStart and runs to
                                    ' LineEnd, so any "(filter)" inside that line gives a position
                                    ' above 1.
                                    If InStr(1, Mid(Convert.ToString(TValue), LineStart + 1, LineEnd - LineStart), "(filter)", CompareMethod.Text) > 1 Then
                                        ' Keeps the text up to and including the character at
                                        ' LineStart and resumes two characters after LineEnd, past
                                        ' the line break that ended the cut line.
                                        TValue = Left(Convert.ToString(TValue), LineStart) + Mid(Convert.ToString(TValue), LineEnd + 2)
                                    End If
                                End If
                            Loop
                        End If
                    ElseIf CurField.Name = "SAFIndex" AndAlso (Me.me_SAFType = "SAFShortcut" OrElse Me.me_SAFType = "SAFTree") Then
                        TValue = Me.me_SAFObject.Field("SAFINDEX")
                        ' Saved for the REALSAFINDEX column handled below.
                        LastSAFIndex = Convert.ToString(TValue)
                    ElseIf Left(CurField.Name, 7) = "SAFOLC_" Then
                        ' "SAFOLC_" and "SAFOLN_" columns export an option-list link as its
                        ' Category and Name instead of its ID. The seven-character prefix is
                        ' dropped, so "SAFOLC_Unit" reads "Unit.Category" and "SAFOLN_Unit" reads
                        ' "Unit.Name".
                        TValue = Me.me_SAFObject.Field(Mid(CurField.Name, 8) & ".Category")
                    ElseIf Left(CurField.Name, 7) = "SAFOLN_" Then
                        TValue = Me.me_SAFObject.Field(Mid(CurField.Name, 8) & ".Name")
                    ElseIf CurField.Name = "REALSAFINDEX" AndAlso Me.me_SAFType = "SAFShortcut" Then
                        TValue = Me.me_SAFObject.Field("SAFINDEX")
                        If Convert.ToString(TValue) = "" Then
                            TValue = LastSAFIndex
                        End If
                    ElseIf CurField.Name = "SAFTREEINDEX" AndAlso Me.me_SAFType = "SAFSHORTCUT" Then
                        ' Looks up the tree node's SAFIndex directly by SQL. If the node has none,
                        ' a new GUID is written and committed to saftree at once, so the shortcut
                        ' and the tree node share one key.
                        TreeObject = g_SAFServer.InitObject("select safindex from saftree where id=" & Convert.ToString(Me.me_SAFObject.Field("idsaftree")), "", "", "", SAFRecordSetType.srDynaset)
                        If Not TreeObject.EOF Then
                            TValue = TreeObject.Field("safindex")
                            If Convert.ToString(TValue) = "" Then
                                TValue = System.Guid.NewGuid.ToString()
                                g_SAFServer.SAFConnect.ExecuteSQL("update saftree set safindex=N'" & Convert.ToString(TValue) & "' where ID=" & Convert.ToString(Me.me_SAFObject.Field("idsaftree")), SQLExecuteEnum.sqlxecCommitSQL)
                            End If
                        End If
                    ElseIf Left(CurField.Name, 3) = "UD_" AndAlso Me.me_SAFType = "SAFShortcut" Then
                        ' The current user's defaults for this shortcut are queried once per call
                        ' and reused for every "UD_" column. For example, "UD_Sort" reads the
                        ' field "Sort" from the first row.
                        If UserDefaults Is Nothing Then
                            Dim userdefaultQuery As String = "select * from safudefault where idsafuser=" & Convert.ToString(g_SAFServer.SAFConnect.UserID) & " and idsafshortcut=" & Convert.ToString(Me.me_SAFObject.Field("id"))
                            UserDefaults = g_SAFServer.InitObject(userdefaultQuery, "", "", "", SAFRecordSetType.srOpen)
                            UserDefaults.FirstRec()
                        End If
                        TValue = UserDefaults.Field(Mid(CurField.Name, 4))

                    ElseIf Me.me_SAFType = "GDContractRow" AndAlso CurField.Name = "DXCGRObjectCat" Then
                        ' Exports the category's DXCode, the same code used to export the category
                        ' at 77.
                        TValue = Me.me_SAFObject.Field("GRObjectCatRow.GRObjectCat.DXCode")
                    Else
                        TValue = Me.me_SAFObject.Field(CurField.Name)
                    End If

                    ' Nothing and DBNull count as blank, and the type checks below can also mark a
                    ' value blank.
                    If IsNothing(TValue) OrElse IsDBNull(TValue) Then
                        IsBlank = True
                    Else
                        IsBlank = False
                    End If

                    If Not IsBlank Then
                        ' Blank means False, the date 30 Dec 1899 at midnight, zero for money and
                        ' numbers, text that is empty after trimming, or any long binary value.
                        ' For example, 30 Dec 1899 08:15 is kept because its time is not 00:00:00.
                        Select Case CurField.Type
                            Case DataTypeEnum.adBoolean
                                IsBlank = Not CBool(TValue)
                            Case DataTypeEnum.adDate
                                IsNot1899 = (CDate(TValue).Date <> #12/30/1899#) OrElse (VB6Helper.VB6Helper.Vb6Format(TValue, "HH:NN:SS") <> "00:00:00")
                                IsBlank = Not IsNot1899
                            Case DataTypeEnum.adCurrency, DataTypeEnum.adDouble, DataTypeEnum.adInteger
                                IsBlank = (CDec(TValue) = 0)
                            Case DataTypeEnum.adVarWChar, DataTypeEnum.adLongVarWChar
                                IsBlank = (Trim(Convert.ToString(TValue)) = "")
                            Case DataTypeEnum.adLongVarBinary
                                IsBlank = True
                            Case DataTypeEnum.adGUID
                                ' In reverse export, a document gets a new braced GUID, which is
                                ' 38 characters long. Any other record takes the DocGUID of the
                                ' GDocument with its own ID.
                                If g_ReverseDocExport OrElse g_ReverseITExport Then
                                    If Me.me_SAFType = "GDocument" Then
                                        TValue = System.Guid.NewGuid.ToString("B")
                                    Else
                                        Proxy = GetADOProxy("GDocument")
                                        TValue = Proxy.GetADOField("DocGUID", CInt(Me.me_SAFObject.Field("ID")))
                                        Proxy = Nothing
                                    End If
                                ElseIf InStr(Convert.ToString(TValue), "guid") > 0 Then
                                    ' A value containing "guid" is cut to the 38 characters that
                                    ' start at position 7. Any result shorter than 10 characters
                                    ' is then treated as blank.
                                    TValue = Mid(Convert.ToString(TValue), 7, 38)
                                End If
                                If Len(Convert.ToString(TValue)) < 10 Then IsBlank = True
                        End Select
                    End If

                    If g_ReverseDocExport OrElse g_ReverseITExport Then
                        ' Reverse export of store movement rows swaps cost and amount columns by
                        ' document type. For example, an SDExpenseD row with Cost 120 gets 120 in
                        ' Amount and AmountBase. Continue For skips the general assignment and the
                        ' blank-key checks below.
                        If Me.me_SAFType = "DDStoreDRow" AndAlso
                           (CurField.Name = "Cost" OrElse _
                            CurField.Name = "CostRef" OrElse _
                            CurField.Name = "Amount" OrElse _
                            CurField.Name = "AmountBase" OrElse _
                            CurField.Name = "AmountRef") Then
                            'pokud hleadm na hlavicce (GDocument) dokumentu 
                            'Cost se jmenuje AmountBase
                            'v radkach se dodavky doklady jmenuji Amount a 
                            'stupor se jmenuje Amount a AmountBase
                            If Convert.ToString(Me.me_SAFObject.Field("GDocument.DocName")) = "SDExpenseD" Then
                                If (CurField.Name = "Amount" Or CurField.Name = "AmountBase") And CDbl(Me.me_SAFObject.Field("Cost")) <> 0 Then
                                    CurField.Value = Me.me_SAFObject.Field("Cost")
                                ElseIf CurField.Name = "AmountRef" And CDbl(Me.me_SAFObject.Field("CostRef")) <> 0 Then
                                    CurField.Value = Me.me_SAFObject.Field("CostRef")
                                ElseIf Not IsBlank Then
                                    CurField.Value = TValue
                                End If
                            ElseIf Convert.ToString(Me.me_SAFObject.Field("GDocument.RefType")) = "SDConsignmD" Then
                                If CurField.Name = "Cost" And CDbl(Me.me_SAFObject.Field("AmountBase")) <> 0 Then
                                    CurField.Value = Me.me_SAFObject.Field("AmountBase")
                                ElseIf CurField.Name = "CostRef" And CDbl(Me.me_SAFObject.Field("AmountRef")) <> 0 Then
                                    CurField.Value = Me.me_SAFObject.Field("AmountRef")
                                ElseIf Not IsBlank Then
                                    CurField.Value = TValue
                                End If
                            ElseIf Not IsBlank Then
                                CurField.Value = TValue
                            End If
                            Continue For
                        End If
                    End If

                    If g_ReverseDocExport OrElse g_ReverseITExport Then
                        ' In reverse export, DealState "R" is written as "". Any other DealState
                        ' is left unset, because Continue For skips the assignment.
                        If CurField.Name = "DealState" Then
                            ' exportovany dokument muze byt rezervace, v tom pripade se vymaze 
                            ' (aby prepocty reportu nebraly dokument jako rezervaci a nebo neprepocitaval celou databazi,
                            ' pokud je nastaveno prepocitavani reportu na editaci (jako napr. u demodat))
                            If CStr(Me.me_SAFObject.Field("DealState")) = "R" Then CurField.Value = ""
                            Continue For
                        End If
                    End If

                    ' Blank values are left unset in the new row. A blank DXCode, a blank
                    ' option-list SAFIndex or a blank DocGUID ends the export of this record
                    ' before Update and drops the new row, whether the message is only
                    ' collected or the export is cancelled.
                    If Not IsBlank Then
                        CurField.Value = TValue
                    ElseIf CurField.Name = "DXCode" And Me.me_SAFType <> "BQStatementRow" Then
                        ' Builds the message from the translated type and the Code, or '' with the
                        ' ID when Code is null, followed by the DXCode label and the
                        ' must-have-a-value text.
                        NewMessage = g_SAFServer.Translate(Me.me_SAFObject.SAFType, SAFLanguageEnum.safLngEnglish, SAFLanguageEnum.safLngUserInterface) & _
                        " - " & g_SAFServer.Translate("Code", SAFLanguageEnum.safLngEnglish, SAFLanguageEnum.safLngUserInterface) & ":" & _
                        Convert.ToString(If(IsDBNull(Me.me_SAFObject.Field("Code")), "'', ID:" & Convert.ToString(Me.me_SAFObject.Field("ID")), Me.me_SAFObject.Field("Code"))) & _
                        " - " & g_SAFServer.Translate("DXCode", SAFLanguageEnum.safLngEnglish, SAFLanguageEnum.safLngUserInterface) & _
                        g_SAFServer.Translate("Err_MustHaveaValue", SAFLanguageEnum.safLngEnglish, SAFLanguageEnum.safLngUserInterface)
                        Me.me_ADOSet.CancelUpdate()
                        ' With g_SkipExpErrors, the message is collected and the result stays
                        ' apeNoError, so the caller goes on with the next record. Without it,
                        ' Err.Description carries the message and apeUserAbort stops the export.
                        If g_SkipExpErrors Then
                            g_ExpMessages = g_ExpMessages & NewMessage & vbNewLine
                        Else
                            Err.Description = g_SAFServer.Translate("Mes_CancelExport", SAFLanguageEnum.safLngEnglish, SAFLanguageEnum.safLngUserInterface) & vbNewLine & NewMessage
                            ExportRecord = ADOProxyErrors.apeUserAbort
                        End If
                        Exit Function
                    ElseIf CurField.Name = "SAFIndex" And Me.me_SAFType = "SAFOptionList" Then
                        NewMessage = g_SAFServer.Translate(Me.me_SAFObject.SAFType, SAFLanguageEnum.safLngEnglish, SAFLanguageEnum.safLngUserInterface) & " - ID:" & _
                        Convert.ToString(Me.me_SAFObject.Field("ID")) & " - " & _
                        g_SAFServer.Translate("SAFIndex", SAFLanguageEnum.safLngEnglish, SAFLanguageEnum.safLngUserInterface) & _
                        g_SAFServer.Translate("Err_MustHaveaValue", SAFLanguageEnum.safLngEnglish, SAFLanguageEnum.safLngUserInterface)
                        Me.me_ADOSet.CancelUpdate()
                        If g_SkipExpErrors Then
                            g_ExpMessages = g_ExpMessages & NewMessage & vbNewLine
                        Else
                            Err.Description = g_SAFServer.Translate("Mes_CancelExport", SAFLanguageEnum.safLngEnglish, SAFLanguageEnum.safLngUserInterface) & vbNewLine & NewMessage
                            ExportRecord = ADOProxyErrors.apeUserAbort
                        End If
                        Exit Function
                    ElseIf CurField.Name = "DocGUID" Then
                        NewMessage = g_SAFServer.Translate(Me.me_SAFObject.SAFType, SAFLanguageEnum.safLngEnglish, SAFLanguageEnum.safLngUserInterface) & _
                        " ID: " & Convert.ToString(Me.me_SAFObject.Field("ID")) & " - " & _
                        g_SAFServer.Translate("DocGUID", SAFLanguageEnum.safLngEnglish, SAFLanguageEnum.safLngUserInterface) & _
                        g_SAFServer.Translate("Err_MustHaveaValue", SAFLanguageEnum.safLngEnglish, SAFLanguageEnum.safLngUserInterface)
                        Me.me_ADOSet.CancelUpdate()
                        If g_SkipExpErrors Then
                            g_ExpMessages = g_ExpMessages & NewMessage & vbNewLine
                        Else
                            Err.Description = g_SAFServer.Translate("Mes_CancelExport", SAFLanguageEnum.safLngEnglish, SAFLanguageEnum.safLngUserInterface) & vbNewLine & NewMessage
                            ExportRecord = ADOProxyErrors.apeUserAbort
                        End If
                        Exit Function
                    End If
                End If
            End If
        Next
        ' Commits the new row. Link columns set later are written into this same current row, each
        ' followed by its own Update.
        rsetmaster.Update()
        If Me.me_SAFType = "BQBudget" Then
            ' The budget's statement link is exported here, and the descriptor loop skips
            ' BQStatement for BQBudget, so it is not exported twice. The column gets the LinkValue
            ' left by ExportLink only when the result is apeNoError.
            If CInt(Me.me_SAFObject.Field("IDBQStatement")) Then
                Proxy = GetADOProxy("BQStatement")
                RetVal = Proxy.ExportLink(CType(Me.me_SAFObject.Field("BQStatement"), ISAFObject), "DXCode", LinkValue, Me.me_SAFObject.SAFType)
                If RetVal = ADOProxyErrors.apeNeedRescan Then
                    Me.me_Rescan = True
                ElseIf RetVal = ADOProxyErrors.apeUserAbort Then
                    ExportRecord = ADOProxyErrors.apeUserAbort
                    Exit Function
                ElseIf RetVal = ADOProxyErrors.apeNoError Then
                    Me.me_ADOSet.Fields("DXCBQStatement").Value = LinkValue
                    Me.me_ADOSet.Update()
                End If
            End If
        End If
        ' saboRestricted is turned off while linked objects are followed and the saved value is
        ' put back at 470.
        Restricted = Me.me_SAFObject.Attributes(ISAFObjectAttributeEnum.saboRestricted)
        Me.me_SAFObject.Attributes(ISAFObjectAttributeEnum.saboRestricted) = False
        If Me.DocMaster Then
            ' For a document master, RefType names the table holding the specific document. The
            ' record with the same ID there is exported through that table's proxy, unless RefType
            ' is "External".
            If Convert.ToString(rsetmaster.Fields("RefType").Value) <> "External" Then
                Proxy = GetADOProxy(Convert.ToString(rsetmaster.Fields("RefType").Value))
                RelatedObject = g_SAFServer.InitObject(Convert.ToString(rsetmaster.Fields("RefType").Value), "", "ID=" & Convert.ToString(rsetmaster.Fields("ID").Value), "*", SAFRecordSetType.srOpen)
                RetVal = Proxy.ExportRSet(RelatedObject, "", Nothing, "", "")
                If RetVal = ADOProxyErrors.apeNeedRescan Then
                    Me.me_Rescan = True
                ElseIf RetVal = ADOProxyErrors.apeUserAbort Then
                    ExportRecord = ADOProxyErrors.apeUserAbort
                    Exit Function
                End If
            End If
        ElseIf Convert.ToString(Me.me_SAFObject.Attributes(ISAFObjectAttributeEnum.saboIDTName)) = "SAFScript" Then
            'EXPORT SCRIPTU
            If Len(Me.me_SAFObject.Field("Script")) > 1 Then
                ' Script text longer than one character goes to a file named by the exported
                ' DXCode, e.g. "ABC" gives FilePath\ABC.script. Then the SAFMOption with Category
                ' SCRIPTS.Internal and the script's Name is exported. A failed save returns
                ' apeError.
                If SaveToFile(g_ADOMaster.FilePath & "\" & Convert.ToString(Me.me_ADOSet.Fields("DXCode").Value) & ".script", "Script", SAFServFunctions.ReadMode.apeNormalMode) = ADOProxyErrors.apeError Then
                    ExportRecord = ADOProxyErrors.apeError
                    Exit Function
                End If
                RelatedObject = g_SAFServer.InitObject("SAFMOption", "", "Category='SCRIPTS.Internal' AND Name='" & Replace(Convert.ToString(rsetmaster.Fields("Name").Value), "'", "''") & "'", "*", SAFRecordSetType.srOpen)
                If Not RelatedObject.EOF Then
                    Proxy = GetADOProxy("SAFMOption")
                    RetVal = Proxy.ExportRSet(RelatedObject, "", "SAFMOption", "SAFScript", "")
                    If RetVal = ADOProxyErrors.apeNeedRescan Then
                        Me.me_Rescan = True
                    ElseIf RetVal = ADOProxyErrors.apeUserAbort Then
                        ExportRecord = ADOProxyErrors.apeUserAbort
                        Exit Function
                    End If
                End If
                RelatedObject = Nothing
            End If
        ElseIf Convert.ToString(Me.me_SAFObject.Attributes(ISAFObjectAttributeEnum.saboIDTName)) = "SAFForms" Then

        Else
            ' Reached by every type except document masters, SAFScript and SAFForms. SAFForms
            ' follows no links at all. A report's binary description is saved to a .rpt file, e.g.
            ' ID 12 in Numeric mode gives 12.rpt.
            If Convert.ToString(Me.me_SAFObject.Attributes(ISAFObjectAttributeEnum.saboIDTName)) = "GRReport" Then
                'EXPORT REPORTU
                If CType(Me.me_SAFObject.Field("RepDescription"), Byte()).Length > 1 Then
                    If SaveToFile(g_ADOMaster.FilePath & "\" & If(Mode = "Numeric", Convert.ToString(Me.me_ADOSet.Fields("ID").Value), Convert.ToString(Me.me_ADOSet.Fields("DXCode").Value)) & ".rpt", "RepDescription", SAFServFunctions.ReadMode.apeReportMode) = ADOProxyErrors.apeError Then
                        ExportRecord = ADOProxyErrors.apeError
                        Exit Function
                    End If
                End If
            End If
            ' Follows each link descriptor of this table. The ElseIf branches with empty bodies
            ' list the type and table pairs whose links are not exported, e.g. a report follows
            ' only IDSAFSCRIPT, and DCurBalanceStore is never followed.
            For Each Descriptor In Me.me_FieldMap.Values()
                If Descriptor.TargetTable = "DRStockReserve" Then
                    If Me.me_SAFObject.SAFType = "GRArticle" OrElse Me.me_SAFObject.SAFType = "DRStore" Then
                        Continue For
                    End If
                End If
                If Me.me_SAFObject.SAFType = "BRAccountCat" AndAlso g_ExportOneLevel Then

                ElseIf Descriptor.TargetTable = "GRPriceListRel" AndAlso Me.me_SAFObject.SAFType = "GRPriceList" AndAlso Me.Master = False Then

                ElseIf Descriptor.TargetTable = "GRCPriceListRel" AndAlso Me.me_SAFObject.SAFType = "GRCPriceList" AndAlso Me.Master = False Then

                ElseIf Descriptor.TargetTable = "GRComment" AndAlso Me.me_SAFObject.SAFType = "GRCommentType" AndAlso Me.Master = False Then

                ElseIf Me.me_SAFObject.SAFType = "GRComment" AndAlso Descriptor.TargetTable <> "GRCommentType" Then

                ElseIf Descriptor.TargetTable = "BQStatement" AndAlso Me.me_SAFObject.SAFType = "BQBudget" Then

                ElseIf Descriptor.TargetTable = "DCurBalanceStore" Then

                ElseIf Descriptor.TargetTable = "SAFTree" AndAlso Me.me_SAFObject.SAFType = "SAFShortCut" AndAlso Me.Master Then

                ElseIf Me.me_SAFObject.SAFType = "GRReport" AndAlso Descriptor.SAFSrcFName <> "IDSAFSCRIPT" Then

                Else
                    If g_ReverseDocExport OrElse g_ReverseITExport Then
                        ' Reverse export does not follow document relations, or links from one
                        ' document record type to another.
                        If Descriptor.TargetTable = "GDocRel" OrElse (DocRecord(Descriptor.TargetTable) AndAlso DocRecord(Me.me_SAFObject.SAFType)) Then
                            Continue For
                        End If
                    End If
                    If g_ReverseDocExport OrElse g_ReverseITExport Then
                        'pokud docházka zakládá rezervaci, tak jí odstraňujeme zároveň s pohybem - u originolu
                        If Me.me_SAFObject.SAFType = "DDStoreDRow" AndAlso _
                           (Descriptor.TargetTable = "SDOrderRow" OrElse _
                            Descriptor.TargetTable = "PDOrderRow") Then
                            'i rezervace je v adresari s pohybem, takze se neexportuje
                            Continue For
                        End If
                    End If

                    ' The descriptor pointing back to the caller gets BackID written into its
                    ' column, so the parent is not exported again from here.
                    If Descriptor.ADOSrcFName = BackLink Then
                        Me.me_ADOSet.Fields(BackLink).Value = BackID
                        Me.me_ADOSet.Update()
                    ElseIf Descriptor.BackLink Then
                        ' Child collections are exported with this row's source field as their
                        ' back link. Option-list category and name links are skipped when the
                        ' caller's table is the target, except for SAFTree.
                        If (Me.me_SAFObject.Fields(Descriptor.FieldName).LinkAttributes = ISAFField2Attributes.safLACategory + ISAFField2Attributes.safLAOLC Or Me.me_SAFObject.Fields(Descriptor.FieldName).LinkAttributes = ISAFField2Attributes.safLANameField + ISAFField2Attributes.safLAOLC) And LastTable = Descriptor.TargetTable And LastTable <> "SAFTree" Then
                        Else
                            Proxy = GetADOProxy(Descriptor.TargetTable)
                            RetVal = Proxy.ExportRSet(CType(Me.me_SAFObject.Field(Descriptor.FieldName), ISAFObject), Descriptor.ADOTgtFName, Me.me_ADOSet.Fields(Descriptor.ADOSrcFName), Me.me_SAFObject.SAFType, "")
                            If RetVal = ADOProxyErrors.apeNeedRescan Then
                                Me.me_Rescan = True
                            ElseIf RetVal = ADOProxyErrors.apeUserAbort Then
                                ExportRecord = ADOProxyErrors.apeUserAbort
                                Exit Function
                            End If
                        End If
                    ElseIf Descriptor.TargetTable = "GDOCUMENT" And Me.me_SAFObject.SAFType = "VDVOUCHERROW" And Descriptor.SAFSrcFName = "IDSOURCEDOC" Then
                        ' A voucher row's source document is stored as its DocGUID. On SQL
                        ' databases it is cut to the 38-character braced GUID, and on other
                        ' database types the string is kept whole.
                        If g_SAFServer.SAFConnect.DBType = DBTypeEnum.dbtypeSQL Then
                            Me.me_ADOSet.Fields(Descriptor.ADOSrcFName).Value = Mid(Convert.ToString(Me.me_SAFObject.Field("SourceDoc.DocGUID")), 7, 38)
                        Else
                            Me.me_ADOSet.Fields(Descriptor.ADOSrcFName).Value = Convert.ToString(Me.me_SAFObject.Field("SourceDoc.DocGUID"))
                        End If
                        Me.me_ADOSet.Update()
                    Else
                        ' A nonzero link ID means the link is set. ExportLink exports the target,
                        ' and the LinkValue it leaves, after the same "guid" trimming as at 209,
                        ' is written into this row's link column.
                        If CInt(Me.me_SAFObject.Field(Descriptor.SAFSrcFName)) Then
                            Proxy = GetADOProxy(Descriptor.TargetTable)
                            RetVal = Proxy.ExportLink(CType(Me.me_SAFObject.Field(Descriptor.FieldName), ISAFObject), Descriptor.ADOTgtFName, LinkValue, Me.me_SAFObject.SAFType)
                            If RetVal = ADOProxyErrors.apeNeedRescan Then
                                Me.me_Rescan = True
                            ElseIf RetVal = ADOProxyErrors.apeUserAbort Then
                                ExportRecord = ADOProxyErrors.apeUserAbort
                                Exit Function
                            ElseIf RetVal = ADOProxyErrors.apeNoError Then
                                If InStr(Convert.ToString(LinkValue), "guid") > 0 Then
                                    LinkValue = Mid(Convert.ToString(LinkValue), 7, 38)
                                End If
                                Me.me_ADOSet.Fields(Descriptor.ADOSrcFName).Value = LinkValue
                                Me.me_ADOSet.Update()
                            End If
                        ElseIf g_ReverseITExport Then
                            ' In reverse IT export, a missing department or store on these
                            ' document rows is reported with the source document number. It then
                            ' follows the same skip-or-abort rule as a blank key.
                            If (Me.me_SAFObject.SAFType = "SDConsignmD" AndAlso (Descriptor.FieldName = "GRDepartment" OrElse Descriptor.FieldName = "DRStore")) OrElse _
                               (Me.me_SAFObject.SAFType = "DDStoreDRow" AndAlso (Descriptor.FieldName = "GRDepartment" OrElse Descriptor.FieldName = "SenderStore")) Then
                                If Me.me_SAFObject.SAFType = "SDConsignmD" Then
                                    NewMessage = UIStrings.SStr(UIStrings.safStrings.str_msgDepStoreMissing) & " " & Convert.ToString(Me.me_SAFObject.Field("SourceDocNo"))
                                Else
                                    NewMessage = UIStrings.SStr(UIStrings.safStrings.str_msgDepStoreMissing) & " " & Convert.ToString(Me.me_SAFObject.Field("GDocument.SourceDocNo"))
                                End If
                                If g_SkipExpErrors Then
                                    g_ExpMessages = g_ExpMessages & NewMessage & vbNewLine
                                Else
                                    Err.Description = g_SAFServer.Translate("Mes_CancelExport", SAFLanguageEnum.safLngEnglish, SAFLanguageEnum.safLngUserInterface) & vbNewLine & NewMessage
                                    ExportRecord = ADOProxyErrors.apeUserAbort
                                End If
                                Exit Function
                            End If
                        End If
                    End If
                End If
            Next
        End If
        ' Restores the attribute saved at 325.
        Me.me_SAFObject.Attributes(ISAFObjectAttributeEnum.saboRestricted) = Restricted

        rsetmaster = Nothing

        ' Only a master proxy raises Advance, once per record it exports itself.
        If Me.Master Then
            Cancel = False
            ' If Cancel comes back True, the whole export is aborted.
            RaiseEvent Advance(Cancel)
            If Cancel Then
                ExportRecord = ADOProxyErrors.apeUserAbort
                Exit Function
            End If
        End If

        Exit Function
Err_Export:
        GoTo Err_Handle
        Resume
Err_Handle:
        ' This one error number is not treated as a failure. It sets me_Rescan and returns the
        ' result already set, normally apeNoError.
        If Err.Number = -2147220892 Then
            Me.me_Rescan = True
            Exit Function
        End If
        ' Any other runtime error in the export ends with apeError.
        ExportRecord = ADOProxyErrors.apeError
    End Function
End Class
