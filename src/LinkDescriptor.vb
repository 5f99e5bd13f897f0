' Turns one SAF field description into the SAF and ADO column names that carry a link value, so
' the caller can read and write it by name. ParseLink fills the public fields in place and returns
' True only when it finishes the mapping. It first takes the link kind from the field's
' attributes. It then picks ADO column names in two passes, and the second pass can override the
' first. It reads g_SAFServer and the reverse-export flags from mdlGlobal. Option Compare Text
' makes every string test here case-insensitive, which is why "SAFTREE" matches "SAFTree".
Option Compare Text

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions
''
''** Class:         LinkDescriptor
''
''** Description:   Provides needed information
''
''' <summary>
''' Describes how one SAF field maps onto source and target ADO columns, so link values can be
''' written and read by column name.
''' </summary>
Class LinkDescriptor

    ' name of the field where link is represented
    Public FieldName As String

    ' field name where the link target value is placed
    Public SAFSrcFName As String
    ''' <summary>
    ''' The recordset column holding the source value; ParseLink may replace it with the column name
    ''' the recordset itself reports.
    ''' </summary>
    Public ADOSrcFName As String

    ' data type of the source field
    Public ADOSrcFType As SAFDataType

    ' name of the SAF index field of the target object
    Public TargetTable As String

    ' target name of the field which stores target object's index

    Public SAFTgtFName As String
    ''' <summary>
    ''' The column that holds the target's key, after the same prefix rules as the source column.
    ''' </summary>
    Public ADOTgtFName As String

    ''' <summary>
    ''' Set for relation links whose source is ID or IDREF and for parent connections; ParseLink
    ''' never clears it, so a reused instance keeps an earlier True.
    ''' </summary>
    Public BackLink As Boolean
    ''' <summary>
    ''' Set for every field that is not SAFT_BumID and, like BackLink, never reset.
    ''' </summary>
    Public NoLink As Boolean


    ''' <summary>
    ''' Result stays False unless execution reaches the final assignment. Early exits and errors
    ''' leave whatever fields were already assigned.
    ''' </summary>
    Public Function ParseLink(ByVal SourceTable As String, ByRef Field As ISAFField, Optional ByRef ADOSet As ADODB.Recordset = Nothing) As Boolean
        On Error GoTo ErrHandler

        With Field
            ' Non-BumID fields are plain values. They map to a column of the same name and succeed
            ' only when a recordset is supplied that contains that column.
            If .FType <> SAFDataType.SAFT_BumID Then
                NoLink = True

                If Not ADOSet Is Nothing Then
                    FieldName = Field.Name

                    SAFSrcFName = FieldName

                    On Error Resume Next
                    ' ADO raises an error for an unknown field name, so Err.Number afterwards
                    ' tells whether the column exists.
                    ADOSrcFName = ADOSet.Fields(FieldName).Name

                    If Err.Number = 0 Then
                        ParseLink = True
                    End If
                End If

                Exit Function
            End If

            ' Excluded fields return False with no fields set.
            If .Attributes(SAFFA_Exclusion) Then Exit Function

            ' Getting link information
            SAFSrcFName = .LinkProperty.Value
            ' The link property's value names the source field and its name names the target
            ' field.
            TargetTable = .LinkObject
            SAFTgtFName = .LinkProperty.Name

            ' Composition links need no extra handling. Relations and parent connections set
            ' BackLink. Any other connection link returns False here.
            If ((.LinkAttributes And SAFLA_Composition) = SAFLA_Composition) Then
                'get full set for composition

            ElseIf ((.LinkAttributes And SAFLA_Relation) = SAFLA_Relation) Then
                ' Calculating RefFName
                If SAFSrcFName = "ID" Or SAFSrcFName = "IDREF" Then
                    BackLink = True
                Else
                End If

            ElseIf ((.LinkAttributes And SAFLA_Connection) = SAFLA_Connection) Then
                If (.LinkAttributes And SAFCA_Parent) = SAFCA_Parent Then
                    BackLink = True
                Else
                    Exit Function
                End If
            End If

            ' Defining ADOTgtFName & ADOScrFName
            If TargetTable = "GDocRel" And isDocument(g_SAFServer.SAFConnect, Nothing, SourceTable) Then
                ADOSrcFName = "DocGUID"

                ADOTgtFName = "GU" & SAFTgtFName
                ADOSrcFType = SAFDataType.SAFT_Key
            ElseIf SourceTable = "SAFTree" And TargetTable = "SAFTREE" Then
                ' "ID" maps to SAFIndex; any other name loses its first two characters behind
                ' "DXC", e.g. "IDParent" gives "DXCParent".
                ADOSrcFName = If(SAFSrcFName = "ID", "SAFIndex", "DXC" & Mid(SAFSrcFName, 3))
                ADOTgtFName = If(SAFTgtFName = "ID", "SAFIndex", "DXC" & Mid(SAFTgtFName, 3))
                ADOSrcFType = SAFDataType.SAFT_Bum
            Else
                ADOSrcFName = SAFSrcFName
                ADOTgtFName = SAFTgtFName
                ADOSrcFType = SAFDataType.SAFT_String
            End If

            ' This pass may overwrite the names chosen above. Initial links and source names
            ' starting "I_" keep the first-pass result.
            If (.LinkAttributes And SAFLA_Initial) = SAFLA_Initial Then

            ElseIf Left(SAFSrcFName, 2) = "I_" Then

            ElseIf ((isDocument(g_SAFServer.SAFConnect, Nothing, TargetTable) Or TargetTable = "GDContract") And isDocument(g_SAFServer.SAFConnect, Nothing, SourceTable)) _
            Or (SourceTable = "VDVoucherRow" And .Name = "SourceDoc") _
            Or (SourceTable = "GDContractRecord" And TargetTable = "GDContract") Then
                ' Document-to-document links use GUID columns, e.g. "IDInvoice" becomes
                ' "GUIDInvoice", and a target of ID or IDREF becomes DOCGUID.
                ADOSrcFName = "GU" & SAFSrcFName


                ADOTgtFName = If(SAFTgtFName = "ID" Or SAFTgtFName = "IDREF", "DOCGUID", "GU" & SAFTgtFName)
                ADOSrcFType = SAFDataType.SAFT_Key
            ElseIf SourceTable = "GDocRel" And (isDocument(g_SAFServer.SAFConnect, Nothing, TargetTable) Or (TargetTable = "GDOCUMENT")) Then
                ADOSrcFName = "GU" & SAFSrcFName

                ADOTgtFName = If(SAFTgtFName = "ID" Or SAFTgtFName = "IDREF", "DOCGUID", "GU" & SAFTgtFName)
                ADOSrcFType = SAFDataType.SAFT_Key
            ElseIf (SourceTable = "SAFShortcut" And TargetTable = "SAFTree") Or (SourceTable = "SAFShortcut" And TargetTable = "GRFilter") Then
                ADOSrcFName = If(SAFSrcFName = "ID", "SAFIndex", "DXC" & Mid(SAFSrcFName, 3))

                ADOTgtFName = If(SAFTgtFName = "ID", "SAFIndex", "DXC" & Mid(SAFTgtFName, 3))
                ADOSrcFType = SAFDataType.SAFT_Bum
            ElseIf isRegister(g_SAFServer.SAFConnect, Nothing, TargetTable) _
            Or TargetTable = "DRSTOCKRESERVE" _
            Or TargetTable = "GRREPORT" _
            Or TargetTable = "WRPERSON" _
            Or (SourceTable = "BQBudget" And TargetTable = "BQSTATEMENT") _
            Or (SourceTable = "BQBudgetRow" And TargetTable = "BQStatementRow") _
            Or (SourceTable = "BQSTATEMENTROW" And TargetTable = "BQLIST") _
            Or (SourceTable = "BQSTATEMENTROW" And TargetTable = "BRPeriod") _
            Or (SourceTable = "WQSTATEMENTROW" And TargetTable = "WQLIST") _
            Or (SourceTable = "BQCLOSINGRELATIONROW" And TargetTable = "BQLIST") _
            Or (SourceTable = "BQCLOSINGRELATIONROW" And TargetTable = "BRPERIOD") _
            Or (SourceTable = "BRPERIOD" And TargetTable = "BRPERIODBEGINNING") _
            Or (SourceTable = "SAFShortcut" And TargetTable = "SAFForms") _
            Or (SourceTable = "GRReport" And TargetTable = "SAFScript") _
            Or (SourceTable = "GDContractRow" And TargetTable = "GRObjectCatRow") Then

                ' Register-style targets use DXCODE for ID, otherwise "DXC" plus the name from its
                ' third character.
                ADOSrcFName = If(SAFSrcFName = "ID", "DXCODE", "DXC" & Mid(SAFSrcFName, 3))

                ADOTgtFName = If(SAFTgtFName = "ID", "DXCODE", "DXC" & Mid(SAFTgtFName, 3))
                ADOSrcFType = SAFDataType.SAFT_Bum
            Else
                ' reversing
                If g_ReverseDocExport OrElse g_ReverseITExport Then
                    ' Under either reverse-export flag, an SDInvoiceRow-to-SDInvoice link other
                    ' than IDDoc is pointed at the purchase-side column; the next block mirrors
                    ' this for purchase rows.
                    If SourceTable = "SDInvoiceRow" AndAlso TargetTable = "SDInvoice" AndAlso ADOSrcFName <> "IDDoc" Then
                        ADOSrcFName = "IDPDInvoice"
                    End If
                End If
                If g_ReverseDocExport OrElse g_ReverseITExport Then
                    If SourceTable = "PDInvoiceRow" AndAlso TargetTable = "PDInvoice" AndAlso ADOSrcFName <> "IDDoc" Then
                        ADOSrcFName = "IDSDInvoice"
                    End If
                End If
            End If

            ' Runs after both passes, so an IDREF produced by either is stored as ID.
            If ADOSrcFName = "IDREF" Then ADOSrcFName = "ID"
            If ADOTgtFName = "IDREF" Then ADOTgtFName = "ID"

            ' keeping Field name only on success
            FieldName = .Name

            ' With a recordset, the source column must really exist; otherwise ParseLink returns
            ' False even though FieldName is already set.
            If Not ADOSet Is Nothing Then
                ' checking whether a field really exists there
                On Error Resume Next
                ADOSrcFName = ADOSet.Fields(ADOSrcFName).Name

                If Err.Number <> 0 Then Exit Function
            End If
        End With

        ParseLink = True

' Any runtime error under On Error GoTo lands here and leaves the result False.
ErrHandler:
    End Function

End Class
