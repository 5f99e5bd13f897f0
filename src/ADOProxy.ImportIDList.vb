Option Compare Text
Option Explicit On

Imports ADODB
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.VB6Helper

Partial Friend Class ADOProxy

	'================================================================================
	' Common Properties/Methods
	'================================================================================
	'
	Public Function ImportIDList(ByVal FieldName As String, ByVal FieldValue As String, Optional ByVal Mode As String = "") As String
		'==========================================================================================
		' Method Info (Function)
		'==========================================================================================
		' Used by SAFPUDoc to ImportLink a list of references separated by commas in a Text type field
		' for types possibly prefixed with notation "=#" or "=@" indicating a versioned reference
		'==========================================================================================
		' Parameters
		'==========================================================================================
		' FieldName		Fields short name (must contain suffix for reference types as per Core XML)
		' FieldValue	Fields value (in an Import record)
		' Mode			For optional Import Mode (used by sub objects)
		'==========================================================================================
		' History
		'==========================================================================================
		'030204 - Created
		'
		Dim CharPos As Integer
		Dim LinkIDList As String = ""
		Dim NextChar As String
		Dim QueryType As String
		Dim QualifiedLink As String

		'Reinit values
		QualifiedLink = ""
		' An empty FieldValue skips the loop and returns an empty string.
		ImportIDList = ""

		Dim lADOProxy As ADOProxy
		'------------------------------------------------------------------------------
		QueryType = Left(FieldName, Len(FieldName) - 3)
		' One handler for the reference type is fetched once and reused for every reference in
		' the value.
		lADOProxy = GetADOProxy(QueryType)
		For CharPos = 1 To Len(FieldValue)
			NextChar = Mid(FieldValue, CharPos, 1)
			If NextChar = "," And CharPos < Len(FieldValue) Then
				If Mid(FieldValue, CharPos + 1, 1) = "," Then
					QualifiedLink &= ","
					' Skips the second comma of a doubled pair so the loop does not read it
					' again, and clears NextChar so the pair does not end the reference.
					CharPos = CharPos + 1
					NextChar = ""
				End If
			Else
				QualifiedLink &= NextChar
			End If

			' Reaching the last character also ends a reference, so the final one is imported
			' without needing a trailing comma.
			If NextChar = "," Or CharPos = Len(FieldValue) Then
				LinkIDList = LinkIDList & "," & CStr(lADOProxy.ImportLink(me_SAFObject.SAFConnect, "", QualifiedLink, me_SAFType, "", 0, Mode))
				QualifiedLink = ""
			End If
		Next
		' Each ID was added with a leading comma, so the first character is dropped. For
		' example, IDs 12 and 15 build ",12,15" and return "12,15".
		If LinkIDList <> "" Then ImportIDList = Mid(LinkIDList, 2)
		lADOProxy = Nothing
	End Function

	Public Enum ADOProxyErrors As Integer
		apeNoError = 0
		apeNeedRescan = 1
		apeUserAbort = 2
		apeLinkError = 3
		apeError = 4
	End Enum

	Public Delegate Sub AdvanceEventHandler(ByRef Cancel As Boolean)

	Public Enum ImportModes As Integer
		im_All = 0
		im_Existing = 1
		im_Missing = 2
		im_MissingNewer = 3
		im_Newer = 4
		im_Same = 5
		im_Older = 6
		saoImportVirtual = 7
	End Enum

End Class
