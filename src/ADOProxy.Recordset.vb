' Builds a disconnected ADO recordset whose columns mirror a SAF object type, and moves rows
' between that recordset and SAF objects. ADOFabricate picks columns from the type's kind, its
' design fields and its proxy links, using Add2Rs to turn each SAF type into an ADO type and
' width. It also fills me_FieldMap with a LinkDescriptor for each link. PushState and PopState
' keep a stack of (SAF object, bookmark) pairs so a nested walk can restore the cursor.
' ImportSAFMOption upserts filtered rows into SAFMOption, and ExportIDList exports objects by ID
' and returns their codes. Option Compare Text makes every = and Select Case on strings here
' case-insensitive.
Option Compare Text

Imports ADODB
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions

Partial Friend Class ADOProxy

  ''' <summary>
  ''' Keys are ADO column names for forward links and SAF field names for back links, compared
  ''' case-insensitively; Dictionary.Add raises on a duplicate key, which in ADOFabricate jumps to
  ''' L3.
  ''' </summary>
  Private me_FieldMap As Dictionary(Of String, LinkDescriptor) = New Dictionary(Of String, LinkDescriptor)(System.StringComparer.OrdinalIgnoreCase)


  ''' <summary>
  ''' Returns Nothing when there is no SAF object, when no column could be appended, or on any
  ''' error, because the return value is set to Nothing first and L3 just exits; map entries added
  ''' before an error stay in me_FieldMap.
  ''' </summary>
  Private Function ADOFabricate() As Recordset

    ADOFabricate = Nothing

    If (me_SAFObject Is Nothing) Then Exit Function

    On Error GoTo L3

    Dim CurrField   As ISAFField
    Dim FDsc        As LinkDescriptor
    Dim rvRS        As New Recordset
    Dim RefSAFObj   As ISAFObject


    ' Document types and DocMaster proxies get the document system columns; DocMaster adds header
    ' columns and, further down, skips all object fields.
    If SAFServFunctions.isDocument(g_SAFServer.SAFConnect, Nothing, me_SAFType) _
    OrElse Me.DocMaster Then

      Me.Add2Rs(rvRS, "DOCGUID", SAFDataType.FTSAFGUID, 127)
      Me.Add2Rs(rvRS, "TS", SAFDataType.FTDateTime2, 127)
      Me.Add2Rs(rvRS, "REFTYPE", SAFDataType.FTString, 20)

      If Me.DocMaster Then

        Me.Add2Rs(rvRS, "DOCDATE", SAFDataType.FTDateTime2, 127)
        Me.Add2Rs(rvRS, "DOCNAME", SAFDataType.FTString, 20)
        Me.Add2Rs(rvRS, "SOURCEDOCNO", SAFDataType.FTString, 127)

      End If

    ElseIf SAFServFunctions.isRegister(g_SAFServer.SAFConnect, Nothing, me_SAFType) Then

      Me.Add2Rs(rvRS, "TS", SAFDataType.FTDateTime2, 127)

    Else

      ' Compared case-insensitively under Option Compare Text, so "gdcontract" also matches.
      Select Case me_SAFType

        Case "BQStatement", "WQStatement", "BQBudget", "SAFMacro", "SAFScript"

          Me.Add2Rs(rvRS, "TS", SAFDataType.FTDateTime2, 127)

        Case "GDContract"

          Me.Add2Rs(rvRS, "DOCGUID", SAFDataType.FTSAFGUID, 127)
          Me.Add2Rs(rvRS, "TS", SAFDataType.FTDateTime2, 127)

        Case "GDContractRow"

          Me.Add2Rs(rvRS, "DXCGRObjectCat", SAFDataType.FTString)

      End Select

    End If

    ' These three columns are appended for every type, after the type-specific columns.
    Me.Add2Rs(rvRS, "ID", SAFDataType.FTInteger, 127)

    Me.Add2Rs(rvRS, "_ID", SAFDataType.FTInteger, 127)

    Me.Add2Rs(rvRS, "_ImpMaster", SAFDataType.FTBoolean, 127)

    If Not Me.DocMaster Then

      For Each CurrField In me_SAFObject.Fields

        With CurrField

          ' A field is skipped when the exclusion list names it for all types ("*.Name") or for
          ' this type ("Type.Name").
          If (g_Exclusions.Contains("*." & CurrField.Name) OrElse _
              g_Exclusions.Contains(me_SAFType & "." & CurrField.Name)) = False Then

            ' And/Or do not short-circuit, so both attributes are read for every field; SAFINDEX
            ' and OrderRowID pass even when they are not design items.
            If (CurrField.FType <> SAFDataType.FTProxy And CBool(CurrField.Attributes(ISAFFieldAttributeEnum.FADesignItem)) And Not CBool(CurrField.Attributes(ISAFFieldAttributeEnum.FAIgnoreAttr))) _
            Or (UCase(CurrField.Name) = "SAFINDEX") Or (CurrField.Name = "OrderRowID") Then

              Me.Add2Rs(rvRS, CurrField.Name, CurrField.FType, CurrField.Size)

            End If

          End If

        End With

      Next

      If (me_SAFType = "SAFShortcut") Then

        Me.Add2Rs(rvRS, "REALSAFINDEX", SAFDataType.FTString)

        Me.Add2Rs(rvRS, "SAFTREEINDEX", SAFDataType.FTString)

        Me.Add2Rs(rvRS, "UD_XLEFT", SAFDataType.FTReal, 127)

        Me.Add2Rs(rvRS, "UD_XTOP", SAFDataType.FTReal, 127)

        Me.Add2Rs(rvRS, "UD_WIDTH", SAFDataType.FTReal, 127)

        Me.Add2Rs(rvRS, "UD_HEIGHT", SAFDataType.FTReal, 127)

        Me.Add2Rs(rvRS, "UD_COMMENTS", SAFDataType.FTText, 127)

        Me.Add2Rs(rvRS, "UD_LAYOUT", SAFDataType.FTText, 127)

      End If

      ' The second pass reads a fresh object of the same type and looks only at proxy fields,
      ' turning each parsable link into a column, a map entry, or both.
      RefSAFObj = g_SAFServer.NewObject(me_SAFType)

      For Each CurrField In RefSAFObj.Fields

        With CurrField

          If (g_Exclusions.Contains("*." & CurrField.Name) OrElse _
              g_Exclusions.Contains(me_SAFType & "." & CurrField.Name)) = False Then

            If CurrField.FType = SAFDataType.FTProxy Then

              FDsc = New LinkDescriptor()

              With FDsc

                If (.ParseLink(me_SAFType, CurrField, Nothing)) Then

                  If .BackLink = False Then

                    ' A forward link becomes a real column named and typed by its descriptor and
                    ' is mapped under that column name.
                    Call Me.Add2Rs(rvRS, .ADOSrcFName, .ADOSrcFType)

                    Me.me_FieldMap.Add(.ADOSrcFName, FDsc)

                    If (me_SAFType = "BRAccInf") AndAlso (.ADOSrcFName <> "DXCGRDocType") Then

                      ' Mid(...,3) drops the first two characters, so a source column "DXAcc" also
                      ' gets string columns "SAFOLC_Acc" and "SAFOLN_Acc".
                      Me.Add2Rs(rvRS, "SAFOLC_" & Mid(.ADOSrcFName, 3), SAFDataType.FTString)

                      Me.Add2Rs(rvRS, "SAFOLN_" & Mid(.ADOSrcFName, 3), SAFDataType.FTString)

                    End If

                  Else

                    ' A back link gets no column and is mapped by field name, except the tree's
                    ' link to itself, which is exposed as the string column DXCSAFTree.
                    If (me_SAFType = "SAFTree") AndAlso (.FieldName = "SAFTree") Then

                      Me.Add2Rs(rvRS, "DXCSAFTree", SAFDataType.FTString)

                      Me.me_FieldMap.Add("DXCSAFTree", FDsc)

                    Else

                      Me.me_FieldMap.Add(.FieldName, FDsc)

                    End If

                  End If

                End If ' If parselink

              End With

            End If ' If CurrField.FType = SAFDataType.FTProxy

          End If

        End With

      Next

      RefSAFObj = Nothing

    End If

    ' Add2Rs swallows append errors, so the count can still be zero here; a recordset with no
    ' columns is not opened or returned.
    If (rvRS.Fields.Count() = 0) Then Exit Function


    ' Fields can only be appended while the recordset is closed and unconnected, so Open comes
    ' after every Add2Rs call, and the Optimize index properties can only be set after Open.
    Call rvRS.Open()

    With rvRS.Fields

      .Item("ID").Properties("Optimize").Value = True

      If SAFServFunctions.isDocument(g_SAFServer.SAFConnect, Nothing, me_SAFType) Or Me.DocMaster Then
        .Item("DOCGUID").Properties("Optimize").Value = True
      End If

      ' DXCODE exists only if DXCode passed the design-field filter above; a missing column makes
      ' Item raise, and the whole call returns Nothing.
      If SAFServFunctions.isRegister(g_SAFServer.SAFConnect, Nothing, me_SAFType) And (HasField(me_SAFObject, "DXCode") = True) Then
        .Item("DXCODE").Properties("Optimize").Value = True
      End If

    End With

    ADOFabricate = rvRS

    Exit Function

L3:
    Exit Function
  End Function


  ''' <summary>
  ''' Maps a SAF type to an ADO type and width, and swallows any append error so the column is just
  ''' missing. Width 0 means 127. Strings over 255 become long text of width 256, so FTString 300
  ''' gives adLongVarWChar, 256. Fixed-size types use width 0, and unknown types become a 127-wide
  ''' adVarWChar.
  ''' </summary>
  Private Sub Add2Rs(ByVal Rs As Recordset, ByVal CName As String, ByRef FType As SAFDataType, Optional Width As Integer = 127)

    On Error GoTo L0

    Dim TMPType As DataTypeEnum

    If Width = 0 Then
      Width = 127
    End If

    Select Case FType
      ' Widths added
      Case SAFDataType.FTString
        If Width > 255 Then
          TMPType = DataTypeEnum.adLongVarWChar
          Width = 256
        Else
          TMPType = DataTypeEnum.adVarWChar
        End If
      Case SAFDataType.FTSelector : TMPType = DataTypeEnum.adWChar
      Case SAFDataType.FTInteger
        TMPType = DataTypeEnum.adInteger
        Width = 0
      Case SAFDataType.FTText
        TMPType = DataTypeEnum.adLongVarWChar
        Width = 256
      Case SAFDataType.FTFormattedMemo
        TMPType = DataTypeEnum.adLongVarBinary
        Width = 256

        ' No width
      Case SAFDataType.FTCurrency
        TMPType = DataTypeEnum.adCurrency
        Width = 0

      Case SAFDataType.FTFloat, SAFDataType.FTDateTime, SAFDataType.FTPrice, SAFDataType.FTAmount, SAFDataType.FTQty
        TMPType = DataTypeEnum.adDouble
        Width = 0

      Case SAFDataType.FTBoolean
        TMPType = DataTypeEnum.adBoolean
        Width = 0

        ' Special cases
      Case SAFDataType.FTDateTime2
        TMPType = DataTypeEnum.adDate
        Width = 0
      Case SAFDataType.FTSAFGUID
        TMPType = DataTypeEnum.adGUID
        Width = 0

      Case Else
        TMPType = DataTypeEnum.adVarWChar
        Width = 127
    End Select

    ' Every column is nullable, so empty SAF values can be stored as Null.
    Call Rs.Fields.Append(CName, TMPType, Width, FieldAttributeEnum.adFldIsNullable + FieldAttributeEnum.adFldMayBeNull)

    Exit Sub

L0:
    Exit Sub
  End Sub


  ''' <summary>
  ''' Returns True after pushing, or False on error. The bookmark is DBNull when there is no
  ''' recordset or it is at EOF, because ADO has no current record to bookmark there.
  ''' </summary>
  Private Function PushState() As Boolean

    On Error GoTo L0

    If (Me.me_StateStack Is Nothing) Then Me.me_StateStack = New Stack(Of Object())

    If (Me.me_ADOSet Is Nothing) Then

      Me.me_StateStack.Push(New Object() {Me.me_SAFObject, DBNull.Value})

    Else

      If (Me.me_ADOSet.EOF) Then

        Me.me_StateStack.Push(New Object() {Me.me_SAFObject, DBNull.Value})

      Else

        Me.me_StateStack.Push(New Object() {Me.me_SAFObject, Me.me_ADOSet.Bookmark})

      End If

    End If

    Return True

L0:
    Exit Function
  End Function


  ''' <summary>
  ''' Returns False when no state was ever pushed or on an error, such as popping an empty stack.
  ''' The SAF object is always restored, and the recordset position only when a bookmark was saved.
  ''' </summary>
  Private Function PopState() As Boolean

    On Error GoTo L0

    Dim mPop() As Object

    If (Me.me_StateStack Is Nothing) Then Exit Function

    With Me
      With .me_StateStack

        mPop = .Pop()

      End With

      .me_SAFObject = mPop(0)

      If (Not IsDBNull(mPop(1))) Then Me.me_ADOSet.Bookmark = mPop(1)

    End With

    Return True

L0:

    Exit Function
  End Function


  ' PopState for a user abort. PopState's On Error clears Err, whose Description carries the
  ' reason for the abort, so the reason is kept across the call; this Sub has no On Error itself.
  Private Sub PopStateAfterAbort()
    Dim AbortReason As String = Err.Description
    PopState()
    Err.Description = AbortReason
  End Sub


  Public Sub Destroy()

    If Not (Me.me_ADOSet Is Nothing) Then
      ' CancelUpdate is only called on a real current record with a pending edit, so Close does
      ' not meet an unsaved edit.
      If Not (Me.me_ADOSet.EOF) AndAlso Not (Me.me_ADOSet.BOF) AndAlso (Me.me_ADOSet.EditMode = EditModeEnum.adEditInProgress) Then me_ADOSet.CancelUpdate()
      Me.me_ADOSet.Close()
    End If

  End Sub


  Private Sub Class_Terminate()

    Me.me_FieldMap = Nothing

  End Sub


  ''' <summary>
  ''' Returns apeError when GetSAFObject fails, because the empty Then branch falls through to L0.
  ''' It returns apeNoError with nothing done when there is no recordset, the filter is empty or no
  ''' row matches. The filter stays applied afterwards.
  ''' </summary>
  Public Function ImportSAFMOption(ByVal ImportFilter As String) As ADOProxyErrors

    Dim OptionRow      As ISAFObject

    ImportSAFMOption = ADOProxyErrors.apeNoError

    On Error GoTo L0

    If Me.me_ADOSet Is Nothing Then Exit Function

    If (ImportFilter = "") Then Exit Function

    If Me.GetSAFObject(me_SAFType, "", False) = False Then
    Else

      With Me.me_ADOSet

        .Filter = ImportFilter

        If (.RecordCount = 0) Then Exit Function

        .MoveFirst()

        While (.EOF = False)

          ' A row with a SAFIndex is matched on it and may rewrite Category and Name. A row
          ' without one is matched on Category plus Name, and only OptValue can change.
          If Convert.ToString(Me.GetADOField("SAFIndex", 0)) <> "" Then

            OptionRow = g_SAFServer.InitObject("SELECT ID FROM SAFMOption with (nolock) WHERE SAFIndex=N'" & Replace(Convert.ToString(Me.GetADOField("SAFIndex", 0)), "'", "''") & "'", "", "", "", SAFRecordSetType.RSSAFObject)

            If OptionRow.EOF Then

              ' Single quotes are doubled and values written as N'...' literals; a missing
              ' OptValue is inserted as an empty string.
              Call Me.me_SAFObject.SAFConnect.ExecuteSQL("INSERT INTO SAFMOption(Category, Name, OptValue, SAFIndex)" & vbNewLine & _
              "VALUES (N'" & Replace(Convert.ToString(Me.GetADOField("Category", 0)), "'", "''") & "', N'" & Replace(Convert.ToString(Me.GetADOField("Name", 0)), "'", "''") & "'" & vbNewLine & _
              ", N" & If(IsNothing(Me.GetADOField("OptValue", 0)), "''", "'" & Replace(Convert.ToString(Me.GetADOField("OptValue", 0)), "'", "''") & "'") & vbNewLine & _
              ", N'" & Replace(Convert.ToString(Me.GetADOField("SAFIndex", 0)), "'", "''") & "')", SQLExecuteEnum.SQLExecNoRecords)

            Else

              ' OptValue is left unchanged when the row has none.
              Call Me.me_SAFObject.SAFConnect.ExecuteSQL("UPDATE SAFMOption" & vbNewLine & _
                "SET Category=N'" & Replace(Convert.ToString(Me.GetADOField("Category", 0)), "'", "''") & "', Name=N'" & Replace(Convert.ToString(Me.GetADOField("Name", 0)), "'", "''") & "'" _
                & If(IsNothing(Me.GetADOField("OptValue", 0)), "", ", OptValue=N'" & Replace(Convert.ToString(Me.GetADOField("OptValue", 0)), "'", "''") & "'") & vbNewLine & _
                "WHERE ID=" & Convert.ToString(OptionRow.Field("ID")), SQLExecuteEnum.SQLExecNoRecords)

            End If

            OptionRow = Nothing

          Else

            OptionRow = g_SAFServer.InitObject("SELECT ID FROM SAFMOption with (nolock) WHERE Category=N'" & Replace(Convert.ToString(Me.GetADOField("Category", 0)), "'", "''") & "' AND Name=N'" & Replace(Convert.ToString(Me.GetADOField("Name", 0)), "'", "''") & "'", "", "", "", SAFRecordSetType.RSSAFObject)

            If OptionRow.EOF Then

              Call Me.me_SAFObject.SAFConnect.ExecuteSQL("INSERT INTO SAFMOption(Category, Name, OptValue)" & vbNewLine & _
              "VALUES (N'" & Replace(Convert.ToString(Me.GetADOField("Category", 0)), "'", "''") & "', N'" & Replace(Convert.ToString(Me.GetADOField("Name", 0)), "'", "''") & "', N" & If(IsNothing(Me.GetADOField("OptValue", 0)), "''", "'" & Replace(Convert.ToString(Me.GetADOField("OptValue", 0)), "'", "''") & "'") & ")", SQLExecuteEnum.SQLExecNoRecords)

            Else

              If IsNothing(Me.GetADOField("OptValue", 0)) = False Then

                Call Me.me_SAFObject.SAFConnect.ExecuteSQL("UPDATE SAFMOption SET OptValue=N'" & Replace(Convert.ToString(Me.GetADOField("OptValue", 0)), "'", "''") & "' WHERE ID=" & Convert.ToString(OptionRow.Field("ID")), SQLExecuteEnum.SQLExecNoRecords)

              End If

            End If

            OptionRow = Nothing

          End If

          .MoveNext()

        End While

      End With

      OptionRow = Nothing

      Return ADOProxyErrors.apeNoError

    End If

L0:

    Return ADOProxyErrors.apeError
  End Function


  ''' <summary>
  ''' Returns the DXCode of each exported object, comma-joined, with commas inside a code doubled.
  ''' For example, codes "A,1" and "B" give "A,,1,B". Invalid IDs, a failed SetSAFObject, a failed
  ''' PushState or a failed PopState return an empty string.
  ''' </summary>
  Public Function ExportIDList(ByVal FieldValue As String) As String

    Dim Str2Add As String
    Dim StrTmp  As String
    Dim MasterD As ISAFObject

    ExportIDList = ""

    StrTmp = ""

    Str2Add = ""

    ' ToIDList reduces the input to plain integers so it can go straight into the IN clause.
    Dim IDList As String = ToIDList(FieldValue)

    If IDList = "" Then Exit Function

    MasterD = g_SAFServer.InitObject(me_SAFType, "", "ID IN(" & IDList & ")", "", SAFRecordSetType.RSSAFIndex)

    If Me.SetSAFObject(MasterD) = False Then Exit Function

    If Me.PushState() = False Then GoTo L1

    With Me.me_SAFObject

      Call .FirstRec()

      While (.EOF = False)

        StrTmp = StrTmp & "," & Replace(Convert.ToString(.Field("DXCode")), ",", ",,")

        ' apeError stops the loop but still restores state and returns the codes gathered so far.
        ' apeUserAbort restores state and returns an empty string, because Str2Add is only set
        ' after the loop.
        Select Case Me.ExportRecord("", Nothing, "", "")
          Case ADOProxyErrors.apeError
            Exit While
          Case ADOProxyErrors.apeNeedRescan : Me.me_Rescan = True
          Case ADOProxyErrors.apeUserAbort
            Call Me.PopStateAfterAbort()
            GoTo L2
        End Select

        Call .NextRec()

      End While

    End With

    If Me.PopState() = False Then GoTo L1

    ' Mid(...,2) strips the leading comma added before each code.
    If StrTmp <> "" Then Str2Add = Mid(StrTmp, 2)

L1:
    MasterD = Nothing

L2:
    Return Str2Add

  End Function


  ''' <summary>
  ''' Trims each comma-separated part and skips empty ones, so " 5, +7,,-3" gives "5,7,-3". Any part
  ''' that is not a whole Long, such as "1.5" or a value that overflows, makes the whole result
  ''' empty.
  ''' </summary>
  Private Function ToIDList(ByVal Value As String) As String

    Dim Parts As New List(Of String)
    Dim Num As Long

    For Each Part As String In Split(Value, ",")
      If Trim(Part) = "" Then Continue For
      If Not Long.TryParse(Trim(Part), System.Globalization.NumberStyles.AllowLeadingSign, System.Globalization.CultureInfo.InvariantCulture, Num) Then Return ""
      Parts.Add(Num.ToString(System.Globalization.CultureInfo.InvariantCulture))
    Next

    Return String.Join(",", Parts)

  End Function

End Class
