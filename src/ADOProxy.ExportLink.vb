Option Compare Text
Imports Mellaria.SAF.SAFTypeLibNET
Partial Friend Class ADOProxy

    ''--------------------------------------------------------------------------------
    ''this is here so it can be called from the scripts.
    ''--------------------------------------------------------------------------------
    Public Function ExportLink(ByRef SAFObject As ISAFObject, LinkFName As String, ByRef LinkValue As Object, Optional ByRef LastTable As String = "") As ADOProxyErrors
        If SAFObject.EOF Then
            ExportLink = ADOProxyErrors.apeLinkError
            Exit Function
        End If

	    ''get the object
	    If Not (PushState()) Then
	        ' Returned before the handler is set, so no PopState is attempted.
	        ExportLink = ADOProxyErrors.apeNeedRescan
	        Exit Function
	    End If

	    ExportLink = ADOProxyErrors.apeNoError
        ' The handler is set only after PushState succeeded, so every jump to ExportLinkError has
        ' a state to pop.
        On Error GoTo ExportLinkError

	    ''if for Doc Reverse the see if we need to export the LinkValue
	    If g_ReverseDocExport Or g_ReverseITExport Then
	        If DocRecord(LastTable) Then
	            If me_SAFType = "GRDocType" Or me_SAFType = "GRDocSeries" Then
	                ''see if this record was saved as commodity, item, table, etc...
	                Dim hID As Integer = g_SAFServer.SAFConnect.GetUserOption(0, ReverseField(LastTable), me_SAFType, 0, False)
	                ' The stored user option gives the ID of the record the document type or
	                ' series was saved as. 0 is passed as its default.
	                If Not Me.SetSAFObject(g_SAFServer.InitObject(me_SAFType, "", "ID=" & Convert.ToString(hID), "*", SAFRecordSetType.rsReadOnly)) Then
	                    GoTo ExportLinkError
	                End If
	                ' Jump past SetSAFObject(SAFObject) so the record looked up by the stored ID
	                ' stays the current object instead of being replaced by the caller's record.
	                GoTo SkipSetCurs
	            End If
	        End If
	    End If

	    If Not (Me.SetSAFObject(SAFObject)) Then
	        GoTo ExportLinkError
	    End If

	    ''------------------- Please note
	    ''Shouldn't send the Link Value of the record here
	    ''This method should be eliminated and used for backwards capability only !!!
	    ''The SAF core should be responsible to store the proper values in the database and those
	    ''values should be accessed directy via the SQL
	    ''-------------------

SkipSetCurs:
	    ''ok, now start exporting the link
	    If (g_ExportOneLevel) Then
	        ''get the link value
	        LinkValue = me_SAFObject.Field(LinkFName)
	    Else

	        ''ok, export one record, use the link updated field, do not save the record
	        ExportLink = Me.ExportRecord("", Nothing, LastTable, "")

	        If ADOProxyErrors.apeNoError = ExportLink Then
	            ''retrieve the LinkFName Field Value
	            LinkValue = Me.me_ADOSet.Fields(LinkFName).Value
	        ElseIf ADOProxyErrors.apeUserAbort = ExportLink Then
	            Call PopStateAfterAbort()
	            Exit Function
	        End If
	    End If

	    ' A failed pop turns the result into apeError even though LinkValue was already set.
	    If Not (PopState()) Then
	        ExportLink = ADOProxyErrors.apeError
	    End If

	    Exit Function

ExportLinkError:
	    ' The PopState result is ignored here; the outcome is always apeError.
	    Call PopState()
	    ExportLink = ADOProxyErrors.apeError
    End Function
'--------------------------------------------------------------------------------    
End Class
