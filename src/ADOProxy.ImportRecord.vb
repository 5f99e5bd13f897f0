Option Compare Text

Imports Mellaria.SAF.ScriptProxy
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions.SAFServFunctions
Imports ADODB

Partial Friend Class ADOProxy
#Region "Methods"
	'M:Import current record
	Public Function ImportRecord(Optional FindOption As String = "", Optional NoDuplicates As Boolean = False, Optional NewRecord As Boolean = False, Optional LastTable As String = "",
	 Optional DMaster As Boolean = False, Optional ImportLinksOnly As Boolean = False, Optional Mode As String = "") As Boolean
		Dim i As Integer, n As Integer, x As Integer, cl As Integer
		Dim ls As ISAFConnect
		Dim ss As String, sf As String
		Dim s As String
		Dim ov As Object = Nothing
		Dim xobj As ISAFObject
		Dim sn As String
		Dim ox As ISAFObject
		Dim ps As ADOProxy
		Dim f As ISAFField
		Dim fs As ISAFFields
		Dim xpar As ISAFParams
		Dim ds As ISAFObject
		Dim newr As Boolean, chk As Boolean
		Dim fupd As Boolean
		Dim cinv As Boolean
		Dim lInit As Boolean, lByCode As Boolean
		Dim lLinkName As String = ""
		Dim lParentName As String = ""

		On Error GoTo Errors
		' Cleared on entry so that ImportRSet, which appends gImpRecError to g_ImpMessages when
		' this returns False, sees only this call's message.
		gImpRecError = ""

		' With NewRecord the object is loaded with an empty find, so no existing record is
		' matched. Otherwise FindOption both selects the target record and positions the source
		' set below.
		If NewRecord Then
			If Not GetSAFObject(me_SAFType, "", False) Then GoTo Errors
		Else
			If Not GetSAFObject(me_SAFType, FindOption, False) Then GoTo Errors

		End If
		ls = me_SAFObject.SAFConnect
		fs = me_SAFObject.Fields

		' The source set is searched from its first row. In shortcut mode the key column is
		' renamed before the search, so "SAFINDEX='x'" becomes "REALSAFINDEX='x'". The replace
		' ignores case.
		If FindOption <> "" Then
			me_ADOSet.MoveFirst()
			If Mode = "SAFShortcut" Then
				me_ADOSet.Find(Replace(FindOption, "SAFINDEX=", "REALSAFINDEX=", 1, -1, CompareMethod.Text), 0, ADODB.SearchDirectionEnum.adSearchForward)
			Else
				me_ADOSet.Find(FindOption, 0, ADODB.SearchDirectionEnum.adSearchForward)
			End If
		End If
		' No source row matched. chk is set to True, so the call reports success without importing
		' anything.
		If me_ADOSet.EOF Then
			chk = True
			GoTo Errors
		End If
		' A WRPersonWork row read under a WRPerson parent is skipped as done when its IDFirst is
		' nonzero. CInt is used as a truth value here, so any nonzero ID counts.
		If me_SAFType = "WRPersonWork" And ParentName = "WRPerson" Then
			If CInt(GetADOField("IDFirst", 0)) Then
				chk = True
				GoTo Errors
			End If
		End If

		' In the duplicate-checking path, a DocGUID criterion is handled apart from other
		' criteria. An equal DocGUID on the loaded target means the document already exists. A
		' differing one means a new row is added.
		If NoDuplicates Then
			If InStr(1, UCase(FindOption), "DOCGUID", CompareMethod.Text) > 0 Then
				sn = Convert.ToString(me_ADOSet.Fields("DOCGUID").Value)
				If Convert.ToString(me_SAFObject.Field("DOCGUID")) = sn Then
					' An existing document is updated only by a master call, or when the type is
					' GRReport. Any other case leaves through Errors with chk still False, so the
					' call returns False and the message is built from Err.Description.
					If Not (me_SAFType = "GRReport") And Not (Master Or DMaster) Then
						GoTo Errors
					End If
					' Option Compare Text makes this comparison, and the other type-name
					' comparisons in this method, case-insensitive. Because of that, "GDCONTRACT"
					' also matches "GDContract".
					If me_SAFType <> "GDCONTRACT" Then
						' A certified target document is not overwritten. chk is set to True, so
						' the skip counts as success.
						If CInt(me_SAFObject.Field("IsCertified")) Then
							chk = True
							GoTo Errors
						End If
					End If
					' For these two receipt types, the query looks for other GDocRel rows that
					' lead to the same next document, which is a combined invoice. An import is
					' allowed only if both totals equal the source. cinv then keeps the invoice
					' link fields and the GDocRel links untouched further down.
					If Convert.ToString(GetADOField("RefType", 0)) = "SDConsignmD" OrElse Convert.ToString(GetADOField("RefType", 0)) = "PDReceiptD" Then
						ox = me_SAFObject.SAFConnect.Parent.InitObject("SELECT A.ID FROM GDocRel A, GDocRel B WHERE A.IDNextDoc=B.IDNextDoc AND A.ID<>B.ID AND B.IDPrevDoc=" & Convert.ToString(me_SAFObject.Field("ID")), "", "", "", SAFRecordSetType.saoStatic)
						If Not ox.EOF Then
							If CDbl(me_SAFObject.Field("TotalAmount")) = CDbl(GetADOField("TotalAmount", 0)) AndAlso CDbl(me_SAFObject.Field("TotalAmountBase")) = CDbl(GetADOField("TotalAmountBase", 0)) Then
								cinv = True
							Else
								Err.Description = UIStrings.SStr(UIStrings.safStrings.str_msgCombinedInvoice)
								GoTo Errors
							End If
						End If
						ox = Nothing
					End If
				Else
					me_SAFObject.AddNew()
					newr = True
				End If
			Else
				' When GetSAFObject returned exactly one record it is used as it stands. Otherwise
				' the criteria are searched for, and a new record is added if nothing is found.
				If Not NewRecord AndAlso me_SAFObject.Count = 1 Then
					'GetSAFObject searches in this Case
				ElseIf Not me_SAFObject.Find(FindOption, SAFFindDirectionEnum.saoFindForward) Then
					me_SAFObject.AddNew()
					newr = True
				End If
			End If
		ElseIf me_SAFType = "GDocRel" Then
			' A document relation needs both document GUIDs. Without them the row is skipped as
			' success.
			If Trim(Convert.ToString(GetADOField("GUIDPrevDoc", 0))) = "" OrElse Trim(Convert.ToString(GetADOField("GUIDNextDoc", 0))) = "" Then
				chk = True
				GoTo Errors
			End If
			With ls.Parent
				' The query returns up to two rows, one per matching document. Fewer than two
				' means one side is not yet in the database, and the relation is skipped as
				' success.
				ox = .InitObject("SELECT ID FROM GDocument with (nolock) WHERE DocGUID='" & Replace(Convert.ToString(GetADOField("GUIDPrevDoc", 0)), "'", "''") & "' OR DocGUID='" & Replace(Convert.ToString(GetADOField("GUIDNextDoc", 0)), "'", "''") & "'", "", "", "", SAFRecordSetType.saoReadOnly)
			End With
			If ox.EOF Then
				chk = True
				GoTo Errors
			ElseIf ox.Count < 2 Then
				chk = True
				GoTo Errors
			Else
				me_SAFObject.AddNew()
				newr = True
			End If
		Else
			' Without duplicate checking, every type except GDocRel always gets a new record.
			me_SAFObject.AddNew()
			newr = True
		End If

		' Re-importing an existing document fails when any of its store rows already has a stock
		' reserve relation. In that case the message text is placed in Err.Description.
		If g_NewLotRecord AndAlso DocRecord(me_SAFType) Then
			If Not newr Then
				ox = ls.Parent.InitObject("select count(*) as C from DDStoreDRow A with (nolock) inner join DRStockReserveRel B with (nolock) on A.ID=B.IDDDStoreDRow where A.IDDoc=" & CStr(me_SAFObject.Field("ID")), "", "", "", SAFRecordSetType.saoReadOnly)
				If CInt(ox.Field("C")) > 0 Then
					Err.Description = "Sissetulekut ei saa üle importida, samal dokumendil partii olemas!"
					GoTo Errors
				End If
				ox = Nothing
			End If
		End If

		' The field copy runs unless only links are wanted and the record already existed. A
		' record that was just added always gets its fields.
		If Not ImportLinksOnly OrElse newr Then
			xobj = me_SAFObject
			' The first pass copies plain fields. The record's own keys, fields starting with
			' "ID", OrderRowID, ISCERTIFIED and fields starting with "I_" are left out. The ID
			' fields are resolved as links in the second pass. IDENTITYCODE and the two
			' IDepreciatedCost fields start with "ID" but are plain values, so they are copied
			' here.
			For Each f In fs
				s = f.Name
				' ov is reset for each field, so any branch that leaves it as Nothing makes the
				' code at End_if1 write nothing.
				ov = Nothing
				Select Case f.FType
					Case SAFDataType.DT_LINK
					Case Else
						If s <> "ID" AndAlso s <> "IDREF" AndAlso s <> "IDPRIMARYKEY" AndAlso s <> "SYS_FLAGS" Then
							If Left(s, 2) = "ID" AndAlso s <> "IDENTITYCODE" AndAlso s <> "IDepreciatedCost" AndAlso s <> "IDepreciatedCostRef" Then
							Else
								If s <> "OrderRowID" AndAlso s <> "ISCERTIFIED" AndAlso Left(s, 2) <> "I_" Then
									If s = "Argument" Then
										' For query list rows, QueryCodeToID turns the Field,
										' Condition and Argument codes into target IDs. It is
										' given a fresh row object of the matching kind and the
										' list type.
										If me_SAFType = "BQListRow" OrElse me_SAFType = "BQStatmCondition" Then
											ox = g_SAFServer.NewObject("BBookingRow")
											ov = QueryCodeToID(Convert.ToString(GetADOField("Field", 0)), Convert.ToString(GetADOField("Condition", 0)), Convert.ToString(GetADOField("Argument", 0)), ox, "BQList")
											ox = Nothing
										ElseIf me_SAFType = "WQListRow" Or me_SAFType = "WQListRow2" Or me_SAFType = "WQStatmCondition" Then
											ox = g_SAFServer.NewObject("WDocumentRow")
											ov = QueryCodeToID(Convert.ToString(GetADOField("Field", 0)), Convert.ToString(GetADOField("Condition", 0)), Convert.ToString(GetADOField("Argument", 0)), ox, "WQList")
											ox = Nothing
										Else
											' Other types with an Argument field keep the target's
											' current value, because it is written back unchanged.
											ov = me_SAFObject.Field(s)
										End If
									ElseIf me_SAFType = "WDocument" AndAlso Right(s, 3) = "IDs" Then
										ov = GetADOField(s, 0)
										If Convert.ToString(ov) <> "" Then
											ov = ImportIDList(s, Convert.ToString(ov), Mode)
										End If
									ElseIf me_SAFType = "GRReport" AndAlso s = "RepDescription" Then
										' The report body is read from "<DXCode>.rpt" in the
										' import folder, then from "<ID>.rpt". If neither opens, a
										' message goes to g_ImpMessages and Cleanup returns False
										' with gImpRecError still empty.
										ov = File2Bin(g_ADOMaster.FilePath & "\" & Convert.ToString(GetADOField("DXCode", 0)) & ".rpt", ReadMode.ReadBinaryMode)
										If IsNothing(ov) Then
											ov = File2Bin(g_ADOMaster.FilePath & "\" & Convert.ToString(GetADOField("ID", 0)) & ".rpt", ReadMode.ReadBinaryMode)
											If IsNothing(ov) Then
												g_ImpMessages = g_ImpMessages & UIStrings.SStr(UIStrings.safStrings.msg_ImpCannotOpen, Convert.ToString(GetADOField("DXCode", 0)) & ".rpt", Convert.ToString(GetADOField("ID", 0)) & ".rpt") & vbCrLf
												GoTo Cleanup
											End If
										End If
									ElseIf me_SAFType = "SAFScript" AndAlso s = "Script" Then
										ps = GetADOProxy("SAFMOption")
										' A script's internal option is imported before its text.
										' If that import fails, the whole record fails.
										If ps.ImportSAFMOption("Category='SCRIPTS.Internal' AND Name='" & Replace(Convert.ToString(GetADOField("Name", 0)), "'", "''") & "'") <> ADOProxyErrors.apeNoError Then GoTo Errors
										ps = Nothing
										ov = File2Bin(g_ADOMaster.FilePath & "\" & Convert.ToString(GetADOField("DXCode", 0)) & ".script", ReadMode.ReadTextMode)
									ElseIf g_NewLotRecord AndAlso me_SAFType = "DRStockReserve" AndAlso s = "DXCode" AndAlso Left(gMasterInfo, 10) = "PDReceiptD" Then
										ov = GetADOField(s, 0)
										ss = ""
										' A fresh upper-case GUID value is made for each new stock
										' reserve DXCode while receipts are imported as new lots.
										' g_DictDRStockReserve holds it, so a code seen again
										' reuses the same value. The relation rows below read the
										' same dictionary.
										If Not g_DictDRStockReserve.TryGetValue(CStr(ov), ss) Then
											ss = Guid.NewGuid.ToString()
											ss = UCase(ss)
											ss = Mid(ss, 2, Len(ss) - 2)
											g_DictDRStockReserve.Add(CStr(ov), ss)
										End If
										ov = ss
									Else
										If s = "BOOKSTATE" Then
											' BOOKSTATE is left as ov Nothing, so the target keeps
											' its own value.
											ov = Nothing
										Else
											' These report settings jump to End_if1 with ov still
											' Nothing, so the values already in the target stay.
											If me_SAFType = "GRReport" Then If s = "Copies" OrElse s = "Picture" OrElse s = "DefaultPrinter" OrElse s = "DontShow" Then GoTo End_If1

											If s = "ExportID" Then
												' ExportID is filled with the source row's ID, not
												' with a field of the same name.
												ov = GetADOField("ID", 0)
											Else
												' In reverse document import, the price list, price
												' cut and document number stay as they are in the
												' target.
												If g_ReverseDocImport AndAlso isDocument(g_SAFServer.SAFConnect, Nothing, me_SAFType) AndAlso (s = "PriceList" OrElse s = "PriceCut" OrElse s = "DocNo") Then
													GoTo End_if1
												End If
												If Mode = "SAFShortcut" AndAlso s = "SAFINDEX" Then
													' In shortcut mode SAFINDEX takes its value from the
													' REALSAFINDEX column, the same column used by the
													' Find above.
													ov = GetADOField("REALSAFINDEX", 0)
												Else
													ov = GetADOField(s, 0)
												End If
											End If
										End If
									End If
End_if1:
									' Missing and DBNull source values never overwrite the target.
									' SAVEDATE is also kept in ss for the SQL update after the
									' final Update.
									If Not IsNothing(ov) AndAlso Not IsDBNull(ov) Then
										xobj.Field(s) = ov
										If s = "SAVEDATE" Then ss = Convert.ToString(ov)
									End If
								End If
							End If
						End If
				End Select
			Next f


			If isDocument(g_SAFServer.SAFConnect, Nothing, me_SAFType) Then
				' GetADOField's result is used as a truth value. A certified source sets fupd,
				' which marks the document certified by SQL at the end instead of running
				' AfterUpdate.
				If GetADOField("IsCertified", 0) Then fupd = True
				' A document whose TS is the OLE Automation zero date gets the current time.
				If CDate(xobj.Field("TS")) = #12/30/1899# Then
					xobj.Field("TS") = Now()
				End If
			End If

			' For the types not excluded here, an early Update gives a new record its ID. The
			' child links imported below need that ID as their parent key.
			If me_SAFType <> "GRReport" AndAlso me_SAFType <> "SAFForms" AndAlso me_SAFType <> "SAFScript" AndAlso me_SAFType <> "GRDocSeries" AndAlso me_SAFType <> "GRDocType" AndAlso Not isDocument(g_SAFServer.SAFConnect, Nothing, me_SAFType) AndAlso me_SAFType <> "GRArtCompletion" AndAlso me_SAFType <> "MRBOM" Then

				xobj.Update()
				If me_SAFType = "GDCONTRACTDEVICE" Then
					' The new contract device ID is written into the source row's _ID.
					' GDContractRow later maps its IDGDContractDevice through that column.
					me_ADOSet.Fields("_ID").Value = xobj.Field("ID")
					me_ADOSet.Update()
				End If

				If Not xobj.IsValid Then
					If me_SAFType = "GRArticle" Then GoTo Errors
					' InStr's position is used as a truth value. Only a uniqueness error stops the
					' import. Any other validation error falls through, and the final Update is
					' still tried.
					If InStr(1, Convert.ToString(xobj.Attributes(ISAFObjectAttributeEnum.saoaErrorString)), ls.Parent.Translate("Err_MustBeUnique", SAFLanguageEnum.salUser, SAFLanguageEnum.salDefault), CompareMethod.Text) Then
						' When register XML updates are allowed and the source Code differs from
						' its DXCode, the uniqueness clash sets mCancelImport. The method then
						' returns False with a full message. ImportRSet reads the flag and stops
						' its loop after logging.
						If (isRegister(g_SAFServer.SAFConnect, Nothing, me_SAFType)) And CBool(ls.GetUserOption(0, "GDocument", "UpdateRegisterXML", 0, False)) Then
							If Convert.ToString(GetADOField("Code", 0)) <> Convert.ToString(GetADOField("DXCode", 0)) Then
								mCancelImport = True
								gImpRecError = ls.Parent.Translate("Err_XMLImportCodeDXCode", SAFLanguageEnum.salUser, SAFLanguageEnum.salDefault) & vbCrLf & ls.Parent.Translate(me_SAFType, SAFLanguageEnum.salUser, SAFLanguageEnum.salDefault) & " - " & Convert.ToString(xobj.Attributes(ISAFObjectAttributeEnum.saoaErrorString)) & " ID:" & Convert.ToString(If(IsDBNull(me_ADOSet.Fields("ID").Value), "NULL", me_ADOSet.Fields("ID").Value)) & vbTab & "(Master: " & gMasterInfo & ")"
								Return chk
							Else
								Err.Description = Convert.ToString(xobj.Attributes(ISAFObjectAttributeEnum.saoaErrorString))
							End If
						Else
							Err.Description = Convert.ToString(xobj.Attributes(ISAFObjectAttributeEnum.saoaErrorString))
						End If
						GoTo Errors
					End If
				End If
			End If

			' In shortcut mode the shortcut's window layout is stored per user. The SAFUDefault
			' row for this shortcut and user is reused, or added when none exists.
			If Mode = "SAFShortcut" AndAlso me_SAFObject.SAFType = "SAFShortcut" Then
				Dim sqlShortcutStr As String = "IDSAFShortcut=" & Convert.ToString(xobj.Field("ID")) & " and IDSAFUser=" & Convert.ToString(ls.UserID)

				Dim ou As ISAFObject = g_SAFServer.InitObject("SAFUDefault", "", "", "", SAFRecordSetType.saoSAFUser)
				If ou.Find(sqlShortcutStr, SAFFindDirectionEnum.saoFindForward) Then
				Else
					ou.AddNew()
					ou.Field("IDSAFSHORTCUT") = me_SAFObject.Field("ID")
					ou.Field("IDSAFUSER") = ls.UserID
				End If

				ou.Field("XLEFT") = GetADOField("UD_XLEFT", 0)
				ou.Field("XTop") = GetADOField("UD_XTop", 0)
				ou.Field("Width") = GetADOField("UD_WIDTH", 0)
				ou.Field("Height") = GetADOField("UD_HEIGHT", 0)
				ou.Field("Comments") = GetADOField("UD_Comments", 0)
				ou.Field("LayOut") = GetADOField("UD_Layout", 0)
				ou.Update()
				ou = Nothing

			End If

			' The second pass resolves fields starting with "ID", and OrderRowID, into target IDs.
			' For "IDxxx" the link definition is the field "xxx". For example, IDGRCompany uses
			' fs("GRCompany").LinkObject and LinkProperty.
			For Each f In fs
				s = f.Name
				Select Case f.FType
					Case SAFDataType.DT_LINK
					Case Else
						If s = "SYS_FLAGS" OrElse s = "IDPRIMARYKEY" Then
						Else
							If Left(s, 2) = "ID" OrElse s = "OrderRowID" Then
								If s <> "ID" And s <> "IDREF" And s <> "IDENTITYCODE" And s <> "IDepreciatedCost" And s <> "IDepreciatedCostRef" Then
									If s = "IDDDSTOREDROW" And me_SAFType = "DRSTOCKRESERVE" Then
									Else
										' Report statement links jump to End_For2 and stay
										' unchanged.
										If (s = "IDBQSTATEMENT" OrElse s = "IDWQSTATEMENT") AndAlso me_SAFType = "GRREPORT" Then GoTo End_For2

										If Left(s, 2) = "ID" Then
											ov = GetADOField(s, 0)
											lLinkName = Mid(s, 3)
										Else
											ov = Nothing
											lLinkName = "Link_" & s
										End If
										' For a contract row, the object category is imported by
										' its DXCode first. ov is then read again from the source
										' ID field.
										If s = "IDGRObjectCatRow" AndAlso me_SAFType = "GDContractRow" Then
											ov = GetADOField("DXCGRObjectCat", 0)
											If Not IsNothing(ov) Then
												If Convert.ToString(ov) <> "" Then
													ps = GetADOProxy("GRObjectCat")
													ps.ImportLink(ls, "IDGRObjectCat", Convert.ToString(ov), me_SAFType, "DXCode", 0, "")
													ps = Nothing
													ov = GetADOField(s, 0)
												End If
											End If
										End If

										If cinv Then
											If s = "IDSDInvoice" OrElse s = "IDPDInvoice" Then GoTo End_If2
										End If

										' A master tree or shortcut is placed under g_SAFTreeID.
										' For a top-level SAFTree the query first checks whether
										' that target tree, its parent or its grandparent already
										' has the same SAFIndex. If one does, the field is left as
										' it is.
										If s = "IDSAFTree" Then
											If me_SAFType = "SAFTree" OrElse me_SAFType = "SAFShortCut" Then
												If Master Then
													If ParentName = "" Then
														If me_SAFType = "SAFTree" Then
															With ls.Parent
																ox = .InitObject("select A.SAFIndex" & vbCrLf & _
																							"from SAFTree A with (nolock)" & vbCrLf & _
																							"where A.ID=" & Convert.ToString(g_SAFTreeID) & " AND (A.SAFIndex=N'" & Replace(Convert.ToString(GetADOField("SAFIndex", 0)), "'", "''") & "'" & vbCrLf & _
																							"   or EXISTS(SELECT * FROM SAFTree X with (nolock) WHERE X.ID=A.IDSAFTree AND X.SAFIndex=N'" & Replace(Convert.ToString(GetADOField("SAFIndex", 0)), "'", "''") & "')" & vbCrLf & _
																							"   or EXISTS(SELECT * FROM SAFTree X with (nolock) INNER JOIN SAFTree Y with (nolock) ON X.ID=Y.IDSAFTree WHERE Y.ID=A.IDSAFTree AND X.SAFIndex=N'" & Replace(Convert.ToString(GetADOField("SAFIndex", 0)), "'", "''") & "'))", "", "", "", SAFRecordSetType.saoStatic)
															End With
															If Not ox.EOF Then
															Else
																xobj.Field(s) = g_SAFTreeID
															End If
														Else
															' In shortcut mode the parent tree is looked up by
															' SAFTREEINDEX. Outside shortcut mode, a g_SAFTreeID
															' of 0 or -1 leaves the field unset.
															If Mode = "SAFShortcut" Then
																ox = ls.Parent.InitObject("SELECT ID FROM SAFTree with (nolock) WHERE SAFIndex=N'" & Replace(Convert.ToString(GetADOField("SAFTREEINDEX", 0)), "'", "''") & "'", "", "", "", SAFRecordSetType.saoStatic)
																If Not ox.EOF Then
																	xobj.Field(s) = ox.Field("ID")
																End If
																ox = Nothing
															ElseIf g_SAFTreeID = 0 OrElse g_SAFTreeID = -1 Then
															Else
																xobj.Field(s) = g_SAFTreeID
															End If
														End If
													Else
														' A tree imported under another tree finds its
														' parent by the DXCSAFTree code, as long as a parent
														' ID was set by the caller.
														If ParentName = "SAFTree" And ParentID <> 0 Then
															ox = ls.Parent.InitObject("SELECT ID FROM SAFTree with (nolock) WHERE SAFIndex=N'" & Replace(Convert.ToString(GetADOField("DXCSAFTree", 0)), "'", "''") & "'", "", "", "", SAFRecordSetType.saoStatic)
															If Not ox.EOF Then
																xobj.Field(s) = ox.Field("ID")
															End If
															ox = Nothing
														End If
													End If
													' Master trees and shortcuts skip the general link
													' lookup below.
													GoTo End_If2
												End If
											End If
										End If

										If s = "OrderRowID" Then

											' The owning document's RefType picks the order row
											' proxy from its first two letters. For example,
											' "SDInvoice" gives "SDOrderRow". x is that document's
											' _ID. s is reused for the RefType, so it is set back
											' to "OrderRowID" afterwards.
											ov = GetADOField(s, 0)
											ps = GetADOProxy("GDocument")
											s = Convert.ToString(ps.GetADOField("RefType", CInt(GetADOField("IDDoc", 0))))
											x = CInt(ps.GetADOField("_ID", CInt(GetADOField("IDDoc", 0))))
											ps = Nothing
											ps = GetADOProxy(Left(s, 2) & "OrderRow")
											xobj.Field("OrderRowID") = ps.ImportLink(ls, "ExportID", Convert.ToString(ov), me_SAFType, "OrderRowID", x, Mode)
											ps = Nothing
											s = "OrderRowID"
										ElseIf s = "IDGDContractDevice" AndAlso me_SAFType = "GDContractRow" Then
											' The source device ID is mapped to the target ID that
											' the device import stored in _ID.
											ov = GetADOField(s, 0)
											If Not IsNothing(ov) Then
												ps = GetADOProxy("GDCONTRACTDEVICE")
												x = CInt(ps.GetADOField("_ID", CInt(GetADOField(s, 0))))
												xobj.Field(s) = x
												ps = Nothing
											End If
										Else
											' Relation rows of new-lot receipts point to the
											' reserve through the same generated value that
											' g_DictDRStockReserve gave the reserve's DXCode.
											If g_NewLotRecord AndAlso me_SAFType = "DRStockReserveRel" AndAlso s = "IDDRStockReserve" And Left(gMasterInfo, 10) = "PDReceiptD" Then
												ov = GetADOField("DXCDRStockReserve", 0)
												ss = ""
												If Not g_DictDRStockReserve.TryGetValue(CStr(ov), ss) Then
													ss = Guid.NewGuid.ToString()
													ss = UCase(ss)
													ss = Mid(ss, 2, Len(ss) - 2)
													g_DictDRStockReserve.Add(CStr(ov), ss)
												End If
												ps = GetADOProxy("DRStockReserve")
												xobj.Field(s) = ps.ImportLink(ls, s, CStr(ov), me_SAFType, fs(lLinkName).LinkProperty.Name, 0, Mode)
												ps = Nothing
											Else
												' In reverse import, only store, sales invoice and
												' purchase invoice rows copy IDGRCompany, and they
												' take it from the parent document. Other types jump
												' to End_if3 and carry on with the general lookup.
												If g_ReverseDocImport AndAlso s = "IDGRCompany" Then
													If me_SAFType <> "DDStoreDRow" AndAlso me_SAFType <> "SDInvoiceRow" AndAlso me_SAFType <> "PDInvoiceRow" Then GoTo End_if3
													ds = me_SAFObject.SAFConnect.Parent.InitObject("select IDGRCompany from GDocument with (nolock) where ID=" & CStr(ParentID), "", "", "", SAFRecordSetType.saoDynamic)
													If Not ds.EOF Then
														xobj.Field(s) = ds.Field("IDGRCompany")
													End If
													ds = Nothing
													GoTo End_If2
End_if3:
												End If
												' Without a source ID, the link is found by code. It
												' uses "GUID"+rest for IDRef links, IDSourceDoc,
												' GDocRel's previous and next documents and a
												' contract record's contract. It uses "DXC"+rest
												' otherwise. For example, IDGRCompany reads
												' DXCGRCompany and IDPrevDoc reads GUIDPrevDoc.
												If IsNothing(ov) Then
													' IDFIRST of row types is skipped here. The First
													' object link sets it.
													If Not (s = "IDFIRST" And Right(me_SAFType, 3) = "Row") Then
														If me_SAFType = "GDocRel" Then
															If s = "IDPREVDOC" Then
																GoTo Find_By_GUID
															ElseIf s = "IDNEXTDOC" Then
																GoTo Find_By_GUID
															End If
														End If
														If fs(lLinkName).LinkProperty.Name = "IDRef" Then
															GoTo Find_By_GUID
														ElseIf s = "IDSourceDoc" Then
															GoTo Find_By_GUID
														ElseIf me_SAFType = "GDContractRecord" AndAlso s = "IDGDContract" Then
Find_By_GUID:
															ov = GetADOField("GUID" & Mid(s, 3), 0)
														Else
															ov = GetADOField("DXC" & Mid(s, 3), 0)
														End If
														' An empty code clears the link to 0. Otherwise the
														' linked type's proxy imports or finds the record,
														' and returns its target ID.
														If IsNothing(ov) OrElse IsDBNull(ov) OrElse Convert.ToString(ov) = "" Then
															xobj.Field(s) = 0
														Else
															ps = GetADOProxy(fs(lLinkName).LinkObject)
															xobj.Field(s) = ps.ImportLink(ls, s, Convert.ToString(ov), me_SAFType, fs(lLinkName).LinkProperty.Name, 0, Mode)
															ps = Nothing
														End If
													End If
												Else
													' BRAccInf links other than IDGRDocType are option
													' list entries. They are matched by the category and
													' name held in the SAFOLC_ and SAFOLN_ columns.
													If me_SAFType = "BRAccInf" And s <> "IDGRDocType" Then
														ps = GetADOProxy("SAFOptionList")
														xobj.Field(s) = ps.ImportLink(ls, s, Convert.ToString(ov), me_SAFType, "(Category='" & Replace(Convert.ToString(GetADOField("SAFOLC_" & Mid(s, 3), 0)), "'", "''") & "' AND Name='" & Replace(Convert.ToString(GetADOField("SAFOLN_" & Mid(s, 3), 0)), "'", "''") & "')", 0, Mode)
														ps = Nothing
													ElseIf g_ReverseDocImport And isDocument(g_SAFServer.SAFConnect, Nothing, me_SAFType) And (s = "IDGRPriceList" Or s = "IDGRCompContPerson") Then
													Else
														If Not IsDBNull(ov) And Not IsNothing(ov) Then
															' When the parent is FIRST, IDDOC comes from the
															' First object. DDStoreDRow uses IDGDocument. Other
															' types use "ID" plus the type name without "Row",
															' so SDInvoiceRow reads IDSDInvoice.
															If s = "IDDOC" And ParentName = "FIRST" Then
																If me_SAFType = "DDStoreDRow" Then
																	If CInt(CType(xobj.Field("First"), ISAFObject).Field("ID")) Then
																		xobj.Field(s) = CType(xobj.Field("First"), ISAFObject).Field("IDGDocument")
																	End If
																Else
																	If CInt(CType(xobj.Field("First"), ISAFObject).Field("ID" & Left(me_SAFType, Len(me_SAFType) - 3))) Then
																		xobj.Field(s) = CType(xobj.Field("First"), ISAFObject).Field("ID" & Left(me_SAFType, Len(me_SAFType) - 3))
																	End If
																End If
															ElseIf s = "ID" & ParentName Or (s = "IDDOC" And CInt(GetADOField("IDDOC", 0)) = CInt(GetADOField("ID" & ParentName, 0))) Then
																xobj.Field(s) = ParentID
															Else
																' Any other ID is copied unchanged from the source.
																xobj.Field(s) = ov
															End If
														End If
													End If
												End If
											End If
										End If
End_If2:
									End If
								End If
							End If
						End If

				End Select
End_For2:
			Next f

			' This repeats the First-based IDDoc fill for records whose IDDoc field is still 0
			' after the loop.
			If HasField(me_SAFObject, "IDDoc") AndAlso ParentName = "FIRST" Then
				If CInt(xobj.Field("IDDoc")) = 0 Then
					If me_SAFType = "DDStoreDRow" Then
						If CInt(CType(xobj.Field("First"), ISAFObject).Field("ID")) Then
							xobj.Field("IDDoc") = CType(xobj.Field("First"), ISAFObject).Field("IDGDocument")
						End If
					Else
						If CInt(CType(xobj.Field("First"), ISAFObject).Field("ID" & Left(me_SAFType, Len(me_SAFType) - 3))) Then
							xobj.Field("IDDoc") = CType(xobj.Field("First"), ISAFObject).Field("ID" & Left(me_SAFType, Len(me_SAFType) - 3))
						End If
					End If
				End If
			End If
			' In reverse import, SortNo 1 is the partner (DXCPartner) and SortNo 2 is the company
			' (DXCGRCompany). The company's contact is its default person, or else the first
			' person shown in reports.
			If g_ReverseDocImport AndAlso isDocument(g_SAFServer.SAFConnect, Nothing, me_SAFType) Then
				With ls.Parent
					ox = .InitObject("SELECT 1 AS SortNo, C.Name, C.LocationAddr, 0 AS DefaultPersonID, 0 AS ActivePersonID" & vbCrLf & "FROM GRCompany C with (nolock)" & vbCrLf & "WHERE C.DXCode=N'" & Replace(Convert.ToString(GetADOField("DXCPartner", 0)), "'", "''") & "'" & vbCrLf & "UNION ALL SELECT 2 AS SortNo, C.Name, C.LocationAddr" & vbCrLf & _
																"   , (SELECT MIN(X.ID) FROM GRCompContPerson X with (nolock) WHERE X.IsDefault=1 AND C.ID=X.IDGRCompany) as DefaultPersonID" & vbCrLf & _
																"   , (SELECT MIN(X.ID) FROM GRCompContPerson X with (nolock) WHERE X.ShowInReport=1 AND C.ID=X.IDGRCompany) as ActivePersonID" & vbCrLf & _
																"FROM GRCompany C with (nolock)" & vbCrLf & "WHERE C.DXCode=N'" & Replace(Convert.ToString(GetADOField("DXCGRCompany", 0)), "'", "''") & "'", "", "", "", SAFRecordSetType.saoDynamic)
					Do Until ox.EOF
						If CInt(ox.Field("SortNo")) = 1 Then
							xobj.Field("PartnerName") = ox.Field("Name")
							xobj.Field("PartnerAddr") = ox.Field("LocationAddr")
						Else
							xobj.Field("CompanyName") = ox.Field("Name")
							xobj.Field("CompanyAddr") = ox.Field("LocationAddr")
							If CInt(ox.Field("DefaultPersonID")) Then
								xobj.Field("IDGRCompContPerson") = ox.Field("DefaultPersonID")
							ElseIf CInt(ox.Field("ActivePersonID")) Then
								xobj.Field("IDGRCompContPerson") = ox.Field("ActivePersonID")
							End If
						End If
						ox.NextRec()
					Loop
					ox = Nothing
				End With
			End If

			' This Update saves the resolved links. It is the only save for the types skipped by
			' the early Update.
			xobj.Update()

			If me_SAFType = "GRREPORT" AndAlso (ss <> "") Then
				'Due to import xml problem, the SaveDate must be set when import has end
				cl = CInt(xobj.Field("ID"))
				Call xobj.SAFConnect.ExecuteSQL("update GRReport set SaveDate=" & SQLDate(ss, True, True) & " where ID=" & Convert.ToString(cl), SQLExecuteEnum.saoSQLBatch)
				ss = ""
			End If

			If me_SAFType = "SAFScript" Then
				If SBE IsNot Nothing Then
					SBE.CmdExecute("cmd_ReloadScript", xobj.Field("ID"), False)
				End If
			End If
			If me_SAFType = "SAFMacro" Then
				If SBE IsNot Nothing Then
					SBE.CmdExecute("cmd_ReloadMacro", xobj.Field("ID"), False)
				End If
			End If

			' A record with a SAFIndex field is accepted even when it is invalid.
			If Not xobj.IsValid Then
				If Not HasField(me_SAFObject, "SAFIndex") Then
					Err.Description = Convert.ToString(xobj.Attributes(ISAFObjectAttributeEnum.saoaErrorString))
					GoTo Errors
				End If
			End If

			xobj = Nothing
		End If

		'IMPORT ALL LINKS
		For Each f In fs
			s = UCase(f.Name)
			Select Case f.FType
				Case SAFDataType.DT_LINK
					Select Case f.LinkAttributes
						Case SLinkAttributeEnum.salPropertyFromObject, SLinkAttributeEnum.salPropertyFromList, SLinkAttributeEnum.salPropertyFromListRec
							' When only links are imported for an existing record, every link
							' except WRPayHoldbackRel of WRPayHoldback is skipped.
							If ImportLinksOnly AndAlso Not newr Then
								If me_SAFType <> "WRPayHoldback" OrElse s <> "WRPayHoldbackRel" Then GoTo End_for7
							End If
							If me_SAFType = "WRPersonWork" And s = "Next" And ParentName = "First" Then

							ElseIf me_SAFType = "WRPayHoldback" AndAlso s = "NotCount" Then

							ElseIf cinv AndAlso (fs(s).LinkObject = "GDocRel") Then

							ElseIf me_SAFType = "WRPayAccount" AndAlso (fs(s).LinkObject = "WRPayAccountRel") Then

							ElseIf (me_SAFType = "BQStatement" AndAlso s = "BPStatement") _
							 OrElse (me_SAFType = "BQStatementRow" AndAlso s = "BQBudgetRow") Then

							Else
								' A link whose object equals LastTable is not followed.
								If LastTable <> fs(s).LinkObject Then
									lInit = True
									lByCode = False

									' The child proxy's current parent ID and name are saved in x
									' and lParentName. They are put back at Restore_Parent so
									' outer imports through the same proxy keep their parent.
									ps = GetADOProxy(fs(s).LinkObject)
									' The restore below puts back an empty parent as it was.
									x = 0
									lParentName = ""
									If ps.ParentID <> 0 Then
										x = ps.ParentID
									End If
									If ps.ParentName <> "" Then
										lParentName = ps.ParentName
									End If

									ps.ParentID = CInt(me_SAFObject.Field("ID"))
									' The parent name comes from the link query. For example,
									' "IDSDInvoice=<?>" becomes "SDINVOICE", after "=<?>" is
									' dropped, the text is upper-cased and the first two
									' characters are cut. The child's key columns are built as
									' "ID", "GUID" or "DXC" plus this name.
									ps.ParentName = Mid(UCase(Trim(Replace(f.LinkQuery, "=<?>", "", 1, -1, CompareMethod.Text))), 3)
									' An empty object of the child type, with criteria "0=1", is
									' loaded only so its fields can be checked for DXCode.
									ds = ls.Parent.InitObject(fs(s).LinkObject, "", "0=1", "", SAFRecordSetType.saoSAFUser)

									' Document children are found in the source by the parent's
									' source ID, or by DocGUID for GDocRel. The target's existing
									' children are deleted first, and lInit True makes every child
									' a new record.
									If DocRecord(me_SAFType) Then
										ps.ADOSetID = CInt(me_ADOSet.Fields("ID").Value)
										If fs(s).LinkObject = "GDOCREL" Then
											sf = "GUID" & ps.ParentName & "='" & Replace(Convert.ToString(GetADOField("DocGUID", 0)), "'", "''") & "'"
										Else
											sf = "ID" & ps.ParentName & "=" & CStr(ps.ADOSetID)
										End If
										If g_FastImport Then
											' With fast import, the document ID comes from the
											' GDocument proxy. A nonzero ID deletes children
											' directly. Otherwise the delete finds the document by
											' DocGUID in SQL.
											i = GetADOProxy("GDocument").GetSAFID("DocGUID=" & Convert.ToString(GetADOField("DocGUID", 0)))
											If i Then
												ls.ExecuteSQL("DELETE FROM " & fs(s).LinkObject & " WHERE ID" & ps.ParentName & "=" & Convert.ToString(i), SQLExecuteEnum.saoSQLDirect)
											Else
												ls.ExecuteSQL("DELETE FROM " & fs(s).LinkObject & vbCrLf & _
																							"WHERE ID" & ps.ParentName & " IN " & vbCrLf & _
																							"       (SELECT ID FROM GDocument with (nolock) WHERE DocGUID='" & Replace(Convert.ToString(GetADOField("DocGUID", 0)), "'", "''") & "')", SQLExecuteEnum.saoSQLBatch)
											End If
										Else
											ls.ExecuteSQL("DELETE FROM " & fs(s).LinkObject & vbCrLf & _
																			"WHERE ID" & ps.ParentName & "=" & vbCrLf & _
																			"       (SELECT MAX(ID) FROM GDocument with (nolock) WHERE DocGUID='" & Replace(Convert.ToString(GetADOField("DocGUID", 0)), "'", "''") & "')", SQLExecuteEnum.saoSQLBatch)
										End If
									ElseIf s = "NEXT" AndAlso Right(me_SAFType, 3) = "Row" Then
										If IsNothing(GetADOField("ID", 0)) Then
											GoTo Restore_Parent
										End If
										ps.ADOSetID = CInt(me_ADOSet.Fields("ID").Value)
										sf = "ID" & ps.ParentName & "=" & CStr(ps.ADOSetID)
										ls.ExecuteSQL("DELETE FROM " & fs(s).LinkObject & vbCrLf & "WHERE ID" & ps.ParentName & "=" & Convert.ToString(me_SAFObject.Field("ID")), SQLExecuteEnum.saoSQLBatch)
									ElseIf s = "NEXT" AndAlso fs(s).LinkObject = "WRPersonWork" Then
										If IsNothing(GetADOField("ID", 0)) Then
											GoTo Restore_Parent
										End If
										ps.ADOSetID = CInt(me_ADOSet.Fields("ID").Value)
										sf = "ID" & ps.ParentName & "=" & CStr(ps.ADOSetID)
										ls.ExecuteSQL("DELETE FROM " & fs(s).LinkObject & vbCrLf & "WHERE ID" & ps.ParentName & "=" & Convert.ToString(me_SAFObject.Field("ID")), SQLExecuteEnum.saoSQLBatch)
									ElseIf me_SAFType = "SAFTree" Then
										sf = "DXC" & ps.ParentName & "='" & Replace(Convert.ToString(GetADOField("SAFIndex", 0)), "'", "''") & "'"
										lInit = False
										lByCode = True
									Else
										' These types, and types without DXCode, link their
										' children by ID. The target's children of the new parent
										' are deleted, and they are recreated from the source rows
										' that carry this record's source ID.
										If Not HasField(me_SAFObject, "DXCode") _
										 OrElse (me_SAFType = "BQStatement" AndAlso fs(s).LinkObject = "BQStatementRow") _
										 OrElse (me_SAFType = "BQStatementRow" AndAlso fs(s).LinkObject = "BQStatmCondition") _
										 OrElse (me_SAFType = "WQStatement" AndAlso fs(s).LinkObject = "WQStatementRow") _
										 OrElse (me_SAFType = "BQBudget" AndAlso fs(s).LinkObject = "BQBudgetRow") _
										 OrElse (me_SAFType = "BQList" AndAlso fs(s).LinkObject = "BQListRow") _
										 OrElse (me_SAFType = "BQList" AndAlso fs(s).LinkObject = "BQListView") _
										 OrElse (me_SAFType = "BQClosingRelation" AndAlso fs(s).LinkObject = "BQClosingRelationRow") _
										 OrElse (me_SAFType = "WQList" AndAlso fs(s).LinkObject = "WQListRow") _
										 OrElse (me_SAFType = "WQList" AndAlso fs(s).LinkObject = "WQListRow2") _
										 OrElse (me_SAFType = "WQList" AndAlso fs(s).LinkObject = "WQListView") _
										 OrElse (me_SAFType = "GRArtCompletion" AndAlso s = "GRArtCompletionRow") _
										 OrElse (me_SAFType = "MRBom" AndAlso s = "MRBOMRow") _
										 OrElse (me_SAFType = "SAFMacro" AndAlso s = "SAFMacroRow") _
										 OrElse (me_SAFType = "GRObjectCatRow" AndAlso s = "GRObjectCatRecord") Then
											If IsNothing(GetADOField("ID", 0)) OrElse (me_SAFType = "BQStatementRow" AndAlso fs(s).LinkObject = "BQBudgetRow") Then
												GoTo Restore_Parent
											End If
											ps.ADOSetID = CInt(me_ADOSet.Fields("ID").Value)
											sf = "ID" & ps.ParentName & "=" & CStr(ps.ADOSetID)
											ls.ExecuteSQL("DELETE FROM " & fs(s).LinkObject & vbCrLf & "WHERE ID" & ps.ParentName & "=" & Convert.ToString(ps.ParentID), SQLExecuteEnum.saoSQLBatch)
										ElseIf HasField(ds, "DXCode") AndAlso s <> "NEXT" Then
											sf = "DXC" & ps.ParentName & "='" & Replace(Convert.ToString(GetADOField("DXCode", 0)), "'", "''") & "'"
											lInit = False
											lByCode = True
										Else
											' A NEXT link whose first element is this very record
											' is not imported. Balance tables are also skipped
											' when BalanceMode is IndexedView.
											If s = "NEXT" AndAlso Convert.ToString(GetADOField("DXCFirst", 0)) = Convert.ToString(GetADOField("DXCode", 0)) Then
												GoTo Restore_Parent
											Else
												If (fs(s).LinkObject = "DCurBalanceStore" OrElse fs(s).LinkObject = "DCurDRStockReserve" OrElse fs(s).LinkObject = "DCurPosBalance") AndAlso CStr(ls.Execute("BalanceMode", Nothing)) = "IndexedView" Then
													GoTo Restore_Parent
												Else
													sf = "DXC" & ps.ParentName & "='" & Replace(Convert.ToString(GetADOField("DXCode", 0)), "'", "''") & "'"
													ls.ExecuteSQL("DELETE FROM " & fs(s).LinkObject & vbCrLf & "WHERE ID" & ps.ParentName & "=" & vbCrLf & _
																									"       (SELECT ID FROM " & me_SAFType & " WHERE DXCode=N'" & Replace(Convert.ToString(GetADOField("DXCode", 0)), "'", "''") & "')", SQLExecuteEnum.saoSQLBatch)
												End If
											End If
										End If
									End If


									' me_SAFObject is held in ox during the nested import and put
									' back afterwards. The rest of the loop and the steps after it
									' then work on this record.
									ox = me_SAFObject
									' The filter sf goes in as ADOSetFilter, so ImportRSet takes
									' NewRecord from lInit and NoDuplicates from lByCode instead
									' of forcing its top-level values.
									If ps.ImportRSet("", ImportModes.saoImportVirtual, Nothing, sf, True, lInit, lByCode, False, "", True) <> ADOProxyErrors.apeNoError Then GoTo Errors
									me_SAFObject = ox

Restore_Parent:
									ps.ParentID = x
									ps.ParentName = lParentName
									ds = Nothing
									ps = Nothing
								End If
							End If
					End Select
End_for7:
			End Select
		Next f

		' The source ID of each imported document other than GDocument is appended with a trailing
		' comma. ImportRSet skips later master rows whose ID it finds in this list as ",id,". A
		' logged update is written when the audit setting returns 8.
		If DocRecord(me_SAFType) Then
			If me_SAFType = "GDocument" Then
			Else
				g_ImportedDocIDs = g_ImportedDocIDs & Convert.ToString(me_ADOSet.Fields("ID").Value) & ","
				If ls.GetAudit(0, "Document", me_SAFType, 0, 8) = 8 Then ls.WriteLog(LogActionEnum.laUpdate, me_SAFType, CInt(me_SAFObject.Field("ID")), me_SAFType & " Imported/Updated", Convert.ToString(me_SAFObject.Field("SourceDocNo")), CInt(CDate(me_SAFObject.Field("DocDate")).ToOADate))
			End If
		End If

		' In reverse import, a reserve used only by this receipt's store rows takes its quantities
		' from the first relation row of each row and reserve pair.
		If g_ReverseDocImport AndAlso me_SAFType = "PDReceiptD" Then
			sn = "update S" & vbCrLf & _
									"set Quantity=REL.Quantity, AltQuantity=REL.AltQuantity" & vbCrLf & _
									"from DDStoreDRow R with (nolock)" & vbCrLf & _
									vbTab & "inner join (select IDDDStoreDRow, IDDRStockReserve, min(ID) as ID from DRStockReserveRel with (nolock) group by IDDDStoreDRow, IDDRStockReserve) REL1 on R.ID=REL1.IDDDStoreDRow" & vbCrLf & _
									vbTab & "inner join DRStockReserveRel REL with (nolock) on REL.ID=REL1.ID" & vbCrLf & _
									vbTab & "inner join DRStockReserve S with (nolock) on S.ID=REL.IDDRStockReserve" & vbCrLf & _
									"where R.IDDoc=" & CStr(me_SAFObject.Field("ID")) & vbCrLf & _
									vbTab & "and not exists (select * from DDStoreDRow X with (nolock) where X.ID=S.IDDDStoreDRow and X.ID<>R.ID)"
			ls.ExecuteSQL(sn, SQLExecuteEnum.saoSQLDirect)
		End If

		' Only one of these follow-up steps runs. A certified source is marked certified by SQL.
		' Otherwise AfterUpdate runs when requested, or always for GRDocType. Otherwise receipts
		' may recompute article costs.
		If fupd Then
			ls.ExecuteSQL("UPDATE GDocument SET IsCertified=1 WHERE ID=" & Convert.ToString(me_SAFObject.Field("ID")), SQLExecuteEnum.saoSQLDirect)
		ElseIf g_RunAfterUpdate AndAlso DocRecord(me_SAFType) AndAlso me_SAFType <> "GDocument" Then
			xpar = ls.Parent.newISAFParams()
			ParamsValue(xpar, "DocObj") = me_SAFObject
			ParamsValue(xpar, "ID", "1") = me_SAFObject.Field("ID")
			ParamsValue(xpar, "IsCreated") = True
			ParamsValue(xpar, "KeepTS") = True
			me_SAFObject.Execute("AfterUpdate", xpar, 0)
			xpar = Nothing
		ElseIf me_SAFType = "GRDocType" Then
			xpar = ls.Parent.newISAFParams()
			ParamsValue(xpar, "DocObj") = me_SAFObject
			ParamsValue(xpar, "ID", "1") = me_SAFObject.Field("ID")
			me_SAFObject.Execute("AfterUpdate", xpar, 0)
			xpar = Nothing
		ElseIf g_RunAfterUpdate = False AndAlso me_SAFType = "PDReceiptD" Then
			' The cost options are per-user numbers used as truth values. The distinct non-S
			' articles of the receipt are passed as parameters ID1, ID2 and so on.
			i = CInt(ls.GetUserOption(ls.UserID, "PDReceiptD", "CountCost", 0, False))
			n = CInt(ls.GetUserOption(ls.UserID, "PDReceiptD", "FindLastCost", 0, False))
			If i <> 0 Or n <> 0 Then
				ox = ls.Parent.InitObject("SELECT DISTINCT IDGRArticle FROM DDStoreDRow with (nolock) WHERE IDDoc=" & Convert.ToString(me_SAFObject.Field("ID")) & " AND ArticleType<>N'S'", "", "", "", SAFRecordSetType.saoReadOnly)
				xpar = ls.Parent.newISAFParams()
				x = 1
				Do Until ox.EOF
					ParamsValue(xpar, "ID", Convert.ToString(x)) = ox.Field("IDGRArticle")
					x = x + 1
					ox.NextRec()
				Loop
				ox = Nothing
				ox = ls.Parent.NewObject("GRArticle")
				If i Then ox.Execute("CountCost", xpar, 0)
				If n Then ox.Execute("FindLastCost", xpar, 0)
				ox = Nothing
				xpar = Nothing
			End If
		End If
		' A voucher row without a source document points to its own voucher, and only while the
		' column is NULL.
		If me_SAFType = "VDVoucherRow" Then
			If CInt(me_SAFObject.Field("IDSourceDoc")) = 0 Then
				ls.ExecuteSQL("UPDATE VDVoucherRow SET IDSourceDoc=IDVDVoucher WHERE ID=" & Convert.ToString(me_SAFObject.Field("ID")) & " AND IDSourceDoc IS NULL", SQLExecuteEnum.saoSQLDirect)
			End If
		End If

		' For an incoming store row (receiver set, no sender), each related reserve not already
		' tied to another store row is tied to this row.
		If UCase(me_SAFType) = "DDSTOREDROW" Then
			If CInt(me_SAFObject.Field("IDReceiverStore")) <> 0 And CInt(me_SAFObject.Field("IDSenderStore")) = 0 Then
				ss = "update S" & vbCrLf & _
										"set IDDDStoreDRow=REL.IDDDStoreDRow" & vbCrLf & _
										"from DRStockReserve S inner join DRStockReserveRel REL with (nolock) on S.ID=REL.IDDRStockReserve" & vbCrLf & _
										"where REL.IDDDStoreDRow=" & CStr(me_SAFObject.Field("ID")) & vbCrLf & _
										vbTab & "and not exists (select * from DDStoreDRow X with (nolock) where X.ID=S.IDDDStoreDRow and X.ID<>" & CStr(me_SAFObject.Field("ID")) & ")"
				ls.ExecuteSQL(ss, SQLExecuteEnum.saoSQLDirect)
			End If

		End If

		' The source tree ID goes into mImportedSAFTreeIDs, which ImportRSet checks to skip
		' repeats. The user's rights are copied from the parent tree's SAFUTrees row if the user
		' has one, and otherwise from g_SAFTreeID. An x of 0 matches a NULL tree. NOT EXISTS stops
		' a second copy.
		If me_SAFType = "SAFTree" Then
			mImportedSAFTreeIDs = mImportedSAFTreeIDs & Convert.ToString(GetADOField("ID", 0)) & ","
			If ParentName = "SAFTree" And ParentID <> 0 Then
				ox = ls.Parent.InitObject("SELECT COUNT(*) AS C FROM SAFUTrees with (nolock) WHERE IDSAFUser=" & Convert.ToString(ls.UserID) & " AND IDSAFTree=" & Convert.ToString(ParentID), "", "", "", SAFRecordSetType.saoStatic)
				If CInt(ox.Field("C")) = 0 Then
					x = g_SAFTreeID
				Else
					x = ParentID
				End If
				ox = Nothing
			Else
				x = g_SAFTreeID
			End If

			ls.ExecuteSQL("INSERT INTO SAFUTrees(IDSAFTree, IDSAFUser, MakeFolder, DelFolder, MakeShortC, DelShortC, SetPrperty)" & vbCrLf & _
										"SELECT " & Convert.ToString(me_SAFObject.Field("ID")) & ", " & Convert.ToString(ls.UserID) & ", MakeFolder, DelFolder, MakeShortC, DelShortC, SetPrperty" & vbCrLf & _
										"FROM SAFUTrees with (nolock)" & vbCrLf & _
										"WHERE IDSAFUser=" & Convert.ToString(ls.UserID) & vbCrLf & _
										"   AND " & If(x = 0, "IDSAFTree IS NULL", "IDSAFTree=" & Convert.ToString(x)) & vbCrLf & _
										"   AND NOT EXISTS(SELECT * FROM SAFUTrees with (nolock) WHERE IDSAFTree=" & Convert.ToString(me_SAFObject.Field("ID")) & " AND IDSAFUser=" & Convert.ToString(ls.UserID) & ")", SQLExecuteEnum.saoSQLDirect)
		End If

		' chk is set to True only after every step has run, or by the deliberate skips above.
		chk = True
' Errors goes straight on to Exit_Function, so error exits and skip exits share the message step.
Errors:
		GoTo Exit_Function
		Resume
Exit_Function:
		If chk = False Then
			gImpRecError = Err.Description
			If ls IsNot Nothing Then
				gImpRecError = ls.Parent.Translate(me_SAFType, SAFLanguageEnum.salUser, SAFLanguageEnum.salDefault) & " - " & gImpRecError & " ID:" & Convert.ToString(If(IsDBNull(me_ADOSet.Fields("ID").Value), "NULL", me_ADOSet.Fields("ID").Value)) & vbTab & "(Master: " & gMasterInfo & ")"
			End If
		End If
' Cleanup runs on every exit, including the missing-report exit that jumps here directly, and
' errors no longer stop it.
Cleanup:
		On Error Resume Next
		f = Nothing
		fs = Nothing
		ox = Nothing
		ds = Nothing
		ps = Nothing
		Return chk
	End Function
#End Region
End Class
