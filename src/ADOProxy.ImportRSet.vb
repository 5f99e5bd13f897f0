' ImportRSet walks the rows of this proxy's ADO recordset and imports each one into the SAF store
' through ImportRecord, called either on this proxy or on the proxy that GetADOProxy returns for
' the row's type. A master proxy first scans the existing objects once and runs the import
' selection dialog, shown or confirmed silently. The import mode preselects the dialog's options,
' and its result sets the global flags. The rows are then filtered, either by _ImpMaster or by the
' caller's filter, and the caller's previous filter and bookmark are put back at the end. A failed
' record adds a line to g_ImpMessages and the loop goes on, while a runtime error makes the
' function return apeError. Option Compare Text makes string tests such as me_SAFType = "SAFTree"
' case-insensitive.
Option Compare Text
Option Explicit On

Imports ADODB
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports Mellaria.SAF.SAFCompNET
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions

Partial Friend Class ADOProxy

  ''' <summary>
  ''' The result is apeNoError unless the user aborts, the dialog reports a load error, or an error
  ''' is raised. When CreateNewSAFObject is True, it is passed on to GetSAFObject.
  ''' </summary>
  Function ImportRSet(Optional ByVal SAFType As String = "", Optional ByVal IMode As ImportModes = ImportModes.im_Missing, _
    Optional ByRef CallBack As ISAFCallback = Nothing, Optional ByVal ADOSetFilter As String = "", Optional ByVal VisualImport As Boolean = True, Optional ByVal NewRecord As Boolean = True, Optional ByVal NoDuplicates As Boolean = False, Optional ByVal ImportLinksOnly As Boolean = False, Optional ByVal Mode As String = "", Optional ByVal CreateNewSAFObject As Boolean = False) As ADOProxyErrors
    Dim LastBookMark As Object
    Dim TreeID As String
    Dim NewTreeID As String
    Dim LastBkmark As Object
    Dim LastTreeFilter As String
    Dim LastFilter As String
    Dim RecProxy As ADOProxy
    Dim ImpList As Mellaria.SAF.SAFImpExpNET.frmImpList
    Dim NewRec As Boolean
    Dim NoDups As Boolean
    Dim LastFil As String = ""
    Dim LastFilBookmark As Object = Nothing

    ' Early exits, such as a missing recordset or no rows left after filtering, keep this success
    ' value.
    ImportRSet = ADOProxyErrors.apeNoError

    On Error GoTo ErrHandler

    If me_ADOSet Is Nothing Then
      Exit Function
    End If

    ' If the SAF object can't be obtained, the handler runs and the result is apeError.
    If GetSAFObject(me_SAFType, , CreateNewSAFObject) = False Then
      GoTo ErrHandler
    End If

    If Master Then
      ' me_Scanned makes the scan and the dialog run only once per master proxy, even if
      ' ImportRSet is called again.
      If me_Scanned = False Then
        If me_SAFType = "SAFTree" Then
          ' The ID list starts with a comma so that each lookup can search for ",ID," and also
          ' match the first entry.
          mImportedSAFTreeIDs = ","
        End If
        ScanExisting(me_SAFType, , Mode)
        me_Scanned = True

        If isDocument(g_SAFServer.SAFConnect, , me_SAFType) = True OrElse me_SAFType = "GDocument" Then
          me_ADOSet.Sort = "RefType"
        End If

        ImpList = New frmImpList
        ImpList.ADORSet = me_ADOSet
        ImpList.SAFObject = me_SAFObject
        ImpList.Mode = Mode
        ImpList.Init()
        ' Each mode becomes dialog choices. For example, im_Newer selects the existing rows and
        ' clears Same and Older, so only newer existing rows stay checked. Any mode not listed
        ' selects all rows but clears Same and Older.
        If IMode = ImportModes.im_All Then
          ImpList.optSelAll.Checked = True
        ElseIf IMode = ImportModes.im_Existing Then
          ImpList.optSelExisting.Checked = True

        ElseIf IMode = ImportModes.im_Newer Then
          ImpList.optSelExisting.Checked = True
          ImpList.chkSame.Checked = False
          ImpList.chkOlder.Checked = False

        ElseIf IMode = ImportModes.im_Same Then
          ImpList.optSelExisting.Checked = True
          ImpList.chkNewer.Checked = False
          ImpList.chkOlder.Checked = False

        ElseIf IMode = ImportModes.im_Older Then
          ImpList.optSelExisting.Checked = True
          ImpList.chkNewer.Checked = False
          ImpList.chkSame.Checked = False

        ElseIf IMode = ImportModes.im_Missing Then
          ImpList.optSelMissing.Checked = True

        Else
          ImpList.optSelAll.Checked = True
          ImpList.chkSame.Checked = False
          ImpList.chkOlder.Checked = False
        End If

        If g_RunAfterUpdate Then
          ImpList.chkUpdateDoc.Checked = True
        End If

        ' With VisualImport False the dialog is never shown, and its OK action runs with the
        ' preset choices.
        If VisualImport Then
          ImpList.ShowDialog()
        Else
          ImpList.PerformOKClick()
        End If

        ' A cancel with no LoadError counts as a user abort. A cancel with a LoadError returns
        ' apeError and copies the text into g_ErrDescription.
        If ImpList.Canceled = True Then
          If ImpList.LoadError = "" Then
            ImportRSet = ADOProxyErrors.apeUserAbort
          Else
            g_ErrDescription = ImpList.LoadError
            ImportRSet = ADOProxyErrors.apeError
          End If
          ImpList.Close()
          ImpList = Nothing
          Exit Function
        End If
        ' The same checkbox sets g_ImportNewTree for shortcuts and trees, and g_RunAfterUpdate for
        ' all other types.
        If me_SAFType = "SAFShortCut" OrElse me_SAFType = "SAFTree" Then
          g_ImportNewTree = ImpList.chkUpdateDoc.Checked
        Else
          g_RunAfterUpdate = ImpList.chkUpdateDoc.Checked
        End If
        ImpList.Close()
        ImpList = Nothing
        ' Clears any filter the dialog left, so the filter below starts from the full set.
        me_ADOSet.Filter = ""

      End If
    End If

    With me_ADOSet
      ' With no caller filter, only rows with _ImpMaster not False are imported, with duplicates
      ' suppressed and no forced new record. The callback is told the row count plus one as the
      ' progress total.
      If ADOSetFilter = "" Then
        .Filter = "_ImpMaster <> False"
        NoDups = True
        NewRec = False
        If (Not CallBack Is Nothing) Then
          If Not (.RecordCount = 0) Then
            CallBack.Notify(124, enuSAFNotifies.sanWorking, , .RecordCount + 1)
          End If
        End If

      Else

        ' The current filter is kept only if it is longer than two characters, so short values
        ' such as a numeric no-filter constant are not saved. The caller's filter and bookmark are
        ' put back after the loop.
        If Len(CStr(.Filter)) > 2 Then
          LastFil = CStr(.Filter)
          LastFilBookmark = .Bookmark
        End If

        .Filter = ADOSetFilter
        NoDups = NoDuplicates
        NewRec = NewRecord

      End If
      ' If no rows match, the caller's filter and position are restored and the function returns
      ' apeNoError.
      If .RecordCount = 0 Then
        .Filter = LastFil
        If Not IsNothing(LastFilBookmark) Then
          .Bookmark = LastFilBookmark
        End If
        Exit Function
      End If
      .MoveFirst()

      Do Until .EOF
        ' The nested ImportRecord calls can change the shared recordset's filter and position, so
        ' they are saved here and restored before MoveNext.
        LastBookMark = .Bookmark
        LastFilter = CStr(.Filter)
        If (Not CallBack Is Nothing) Then
          If (CBool(GetADOField("_ImpMaster"))) Then
            If isDocument(g_SAFServer.SAFConnect, , me_SAFType) = True OrElse me_SAFType = "GDocument" Then
              gMasterInfo = CStr(.Fields("RefType").Value) & "  ID: " & CStr(.Fields("ID").Value)
            Else
              gMasterInfo = me_SAFType & "  : " & CStr(GetADOField(SeekField(me_SAFType, Mode)))
            End If
            ' The callback returning False stops the whole import as a user abort.
            If Not CallBack.Notify(124, enuSAFNotifies.sannEnteringMaster, gMasterInfo) Then
              ImportRSet = ADOProxyErrors.apeUserAbort
              Exit Function
            End If
          End If
        End If

        If isDocument(g_SAFServer.SAFConnect, , me_SAFType) = True OrElse me_SAFType = "GDocument" Then
          ' For document types, EXTERNAL rows are skipped, and so are master rows whose ID is
          ' already in g_ImportedDocIDs. The other rows are imported by DocGUID through the proxy
          ' for their RefType.
          If UCase(CStr(.Fields("RefType").Value)) <> "EXTERNAL" And Not (CBool(GetADOField("_ImpMaster")) And InStr(1, g_ImportedDocIDs, "," & CStr(GetADOField("ID")) & ",", CompareMethod.Text) <> 0) Then
            RecProxy = GetADOProxy(CStr(.Fields("RefType").Value))
            If RecProxy.ImportRecord("DocGUID='" & CStr(GetADOField("DocGUID")) & "'", NoDups, NewRec, , True) = False Then
              g_ImpMessages = g_ImpMessages & gImpRecError & " [" & me_SAFType & vbTab & CStr(GetADOField("RefType")) & ": " & CStr(GetADOField("SourceDocNo")) & "]" & vbCrLf
            End If
          End If
        Else
          If me_SAFType = "GDContract" Then
            RecProxy = GetADOProxy(me_SAFType)
            If RecProxy.ImportRecord("DOCGUID='" & CStr(GetADOField("DOCGUID")) & "'", NoDups, NewRec, , False, ImportLinksOnly, Mode) = False Then
              g_ImpMessages = g_ImpMessages & If(Trim(gImpRecError) = "", me_SAFType & vbTab & " ID: " & CStr(If(IsDBNull(.Fields("DOCGUID").Value), "NULL", .Fields("DOCGUID").Value)), gImpRecError) & vbCrLf
            End If
          Else
            ' If the seek field is empty, a row with no ID is imported from the current row, and a
            ' row with an ID is looked up by that ID.
            If CStr(GetADOField(SeekField(me_SAFType, Mode))) = "" Then
              If CStr(GetADOField("ID")) = "" Then
                If me_SAFType = "GRFilter" Or me_SAFType = "SAFShortcut" Or me_SAFType = "SAFTree" Then
                  ' A master SAFTree row whose ID is already in mImportedSAFTreeIDs is skipped by
                  ' the empty branch.
                  If me_SAFType = "SAFTree" And CBool(GetADOField("_ImpMaster")) And InStr(mImportedSAFTreeIDs, "," & CStr(.Fields("ID").Value) & ",", CompareMethod.Text) <> 0 Then

                  Else
                    ' For filters, shortcuts and trees, links-only import is always passed as
                    ' False, whatever the caller asked.
                    If ImportRecord(, NoDups, NewRec, , , False, Mode) = False Then
                      g_ImpMessages = g_ImpMessages & If(Trim(gImpRecError) = "", me_SAFType & vbTab & " ID: " & CStr(If(IsDBNull(.Fields("ID").Value), "NULL", .Fields("ID").Value)), gImpRecError) & vbCrLf
                    End If
                  End If
                Else
                  If ImportRecord(, NoDups, NewRec, , , ImportLinksOnly, Mode) = False Then
                    g_ImpMessages = g_ImpMessages & If(Trim(gImpRecError) = "", me_SAFType & vbTab & " ID: " & CStr(If(IsDBNull(.Fields("ID").Value), "NULL", .Fields("ID").Value)), gImpRecError) & vbCrLf
                  End If
                End If

              Else
                RecProxy = GetADOProxy(me_SAFType)
                If RecProxy.ImportRecord("ID=" & CStr(GetADOField("ID")), NoDups, NewRec, , False, ImportLinksOnly, Mode) = False Then
                  g_ImpMessages = g_ImpMessages & If(Trim(gImpRecError) = "", me_SAFType & vbTab & " ID: " & CStr(If(IsDBNull(.Fields("ID").Value), "NULL", .Fields("ID").Value)), gImpRecError) & vbCrLf
                End If
              End If

            Else
              RecProxy = GetADOProxy(me_SAFType)

              If me_SAFType = "GRFilter" OrElse me_SAFType = "SAFShortcut" OrElse me_SAFType = "SAFTree" Then
                If me_SAFType = "SAFTree" And CBool(GetADOField("_ImpMaster")) And InStr(mImportedSAFTreeIDs, "," & CStr(.Fields("ID").Value) & ",", CompareMethod.Text) <> 0 Then
                  'Skip
                Else

                  ' When a copy of the tree is imported, the row gets a fresh braced GUID as its
                  ' key and its _ID is reset to 0. Then every row, with the filter cleared, that
                  ' points to the old tree through DXCSAFTREE is repointed to the new key.
                  If me_SAFType = "SAFTree" And g_ImportNewTree = True Then
                    TreeID = CStr(me_ADOSet.Fields(SeekField(me_SAFType)).Value)
                    NewTreeID = System.Guid.NewGuid().ToString("B")
                    me_ADOSet.Fields(SeekField(me_SAFType)).Value = NewTreeID
                    me_ADOSet.Fields("_ID").Value = 0
                    me_ADOSet.Update()
                    LastBkmark = me_ADOSet.Bookmark
                    LastTreeFilter = CStr(me_ADOSet.Filter)
                    me_ADOSet.Filter = ""
                    me_ADOSet.MoveFirst()

                    Do While Not me_ADOSet.EOF

                      If Convert.ToString(me_ADOSet.Fields("DXCSAFTREE").Value) = TreeID Then
                        me_ADOSet.Fields("DXCSAFTREE").Value = NewTreeID
                        me_ADOSet.Update()
                      End If

                      me_ADOSet.MoveNext()

                    Loop
                    me_ADOSet.Filter = LastTreeFilter
                    me_ADOSet.Bookmark = LastBkmark

                    Dim SCProxy As ADOProxy
                    Dim SCSet As ADODB.Recordset

                    ' The shortcut proxy's recordset is repointed to the new tree in the same way.
                    SCProxy = GetADOProxy("SAFShortCut")

                    If Not (SCProxy Is Nothing) Then
                      SCSet = SCProxy.GetADOSet
                      If Not SCSet Is Nothing Then
                        LastBkmark = SCSet.Bookmark
                        SCSet.MoveFirst()

                        Do While Not SCSet.EOF

                          If Convert.ToString(SCSet.Fields("DXCSAFTREE").Value) = TreeID Then
                            SCSet.Fields("DXCSAFTREE").Value = NewTreeID
                          End If
                          ' Every shortcut row gets a new SAFIndex, not only the rows that pointed
                          ' to this tree.
                          SCSet.Fields("SAFIndex").Value = System.Guid.NewGuid().ToString("B")
                          SCSet.Update()
                          SCSet.MoveNext()

                        Loop
                        SCSet.Bookmark = LastBkmark
                      End If
                    End If

                  ElseIf me_SAFType = "SAFShortCut" And g_ImportNewTree = True And Master = True Then
                    TreeID = CStr(me_ADOSet.Fields(SeekField(me_SAFType)).Value)
                    NewTreeID = System.Guid.NewGuid().ToString("B")
                    me_ADOSet.Fields(SeekField(me_SAFType)).Value = NewTreeID
                    me_ADOSet.Fields("_ID").Value = 0
                    me_ADOSet.Update()
                    LastBkmark = me_ADOSet.Bookmark
                  End If

                  ' The key is quoted for the criteria, with single quotes doubled, so O'Neil
                  ' becomes SAFKey='O''Neil' (the field name depends on SeekField). Links-only is
                  ' left at its default here.
                  If RecProxy.ImportRecord(SeekField(me_SAFType) & "='" & Replace(CStr(GetADOField(SeekField(me_SAFType, Mode))), "'", "''") & "'", NoDups, NewRec, , False, , Mode) = False Then
                    g_ImpMessages = g_ImpMessages & gImpRecError & " [" & me_SAFType & vbTab & " " & SeekField(me_SAFType) & ": " & CStr(GetADOField(SeekField(me_SAFType, Mode))) & "]" & vbCrLf
                  End If

                End If

              Else

                If RecProxy.ImportRecord(SeekField(me_SAFType) & "='" & Replace(CStr(GetADOField(SeekField(me_SAFType, Mode))), "'", "''") & "'", NoDups, NewRec, , False, ImportLinksOnly, Mode) = False Then
                  g_ImpMessages = g_ImpMessages & gImpRecError & " [" & me_SAFType & vbTab & " " & SeekField(me_SAFType) & ": " & CStr(GetADOField(SeekField(me_SAFType, Mode))) & "]" & vbCrLf
                  ' mCancelImport is checked only after a failed record, and it ends the import
                  ' without restoring the filter.
                  If mCancelImport Then
                    Exit Function
                  End If
                End If

              End If

            End If

          End If
        End If

        ' Restoring the saved filter and bookmark makes MoveNext continue from the row just
        ' handled.
        .Filter = LastFilter
        .Bookmark = LastBookMark

        .MoveNext()
      Loop

      ' After the loop, the caller's filter and, if one was saved, its bookmark are put back.
      .Filter = LastFil
      If Not IsNothing(LastFilBookmark) Then
        .Bookmark = LastFilBookmark
      End If

    End With

    Exit Function

' Any runtime error jumps to ErrReturn, and the function returns apeError.
ErrHandler:
    GoTo ErrReturn
    Resume
ErrReturn:
    ImportRSet = ADOProxyErrors.apeError
  End Function

End Class
