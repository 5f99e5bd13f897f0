' Holds the process-wide state shared by the SAF import/export code. This includes the server and
' ADO connection, a per-type cache of ADOProxy objects, message buffers, option flags and lookup
' dictionaries. It also has small helpers that classify or translate record names. The
' dictionaries must be assigned before use; GetADOProxy then quietly returns Nothing, while
' CheckADOProxy raises. Option Compare Text makes the Select Case helpers case-insensitive, e.g.
' DocRecord("sdinvoice") is True. Dictionary keys follow the dictionary's own comparer instead,
' which is case-sensitive when built with the default one.
Option Compare Text

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions

''
''** Module:            mdlGlobal
''
''** Description:       Holds utilities for SAF Import/Export
''
Module mdlGlobal

    Public g_SAFServer As ISAFServer

    Public g_ADOConn As ADODB.Connection

    ''' <summary>
    ''' One ADOProxy per SAF type name, filled lazily by GetADOProxy.
    ''' </summary>
    Public g_ADOProxies As Dictionary(Of String, ADOProxy)
    Public g_ADOMaster As ADOMaster

    Public g_ExpMessages As String
    Public g_ImpMessages As String

    ' error message to display
    Public g_ErrDescription As String

    ' master information
    Public gMasterInfo As String

    ''' <summary>
    ''' Option flags are read across the import/export code; LinkDescriptor.ParseLink reads the
    ''' reverse-export ones when choosing invoice columns.
    ''' </summary>
    Public g_Continuous As Boolean
    Public gImpRecError As String

    ''' <summary>
    ''' Names to skip; a HashSet gives constant-time membership tests.
    ''' </summary>
    Public g_Exclusions As HashSet(Of String)

    Public g_ExportOneLevel As Boolean
    Public g_RunAfterUpdate As Boolean
    Public g_ImportNewTree As Boolean
    Public g_ImportAll As Boolean
    Public g_ReverseDocExport As Boolean
    Public g_ReverseDocImport As Boolean
    Public g_ReverseITExport As Boolean
    Public g_SkipExpErrors As Boolean
    Public g_FastImport As Boolean
    Public g_FastExport As Boolean
    Public g_ImportExport As SAFPluginTypeEnum

    'create dictionary for gossip registers
    'this dictionaries is necessary for correct
    'linking between gossip registers
    Public g_DictGRArticle As Dictionary(Of String, String)
    Public g_DictGRCompany As Dictionary(Of String, String)

    Public g_SAFTreeID As Integer

    Public SQL_NOLOCK As String

    Public g_ImportedDocIDs As String

    Public SBE As ScriptProxy.SAFSBEproxy

    'Lot Management
    'change for Lot records. If user use "New" value and NewLOT=0 we will skip importing
    Public g_NewLotRecord As Boolean
    ''' <summary>
    ''' Per-register lookup tables, keyed and valued by strings.
    ''' </summary>
    Public g_DictDRStockReserve As Dictionary(Of String, String)

    ''' <summary>
    ''' Returns the cached proxy for SAFType, creating and registering one on first request. The
    ''' same instance is returned on every later call.
    ''' </summary>
    Public Function GetADOProxy(ByVal SAFType As String) As ADOProxy
        On Error GoTo ErrHandler

        If Not g_ADOProxies.ContainsKey(SAFType) Then
            GetADOProxy = New ADOProxy

            ' SAFType is assigned after Add, but the dictionary holds the same object, so the
            ' cached entry gets it too.
            g_ADOProxies.Add(SAFType, GetADOProxy)
            GetADOProxy.SAFType = SAFType
        Else
            GetADOProxy = g_ADOProxies(SAFType)
        End If

        Exit Function

ErrHandler:
    End Function

    ''' <summary>
    ''' Lets callers test for a proxy without creating one as GetADOProxy would.
    ''' </summary>
    Public Function CheckADOProxy(ByVal SAFType As String) As Boolean
        Return g_ADOProxies.ContainsKey(SAFType)
    End Function

    ''
    ''** Function:   DocRecord
    ''
    ''** Params:     RecName = document SAF record to check
    ''
    ''** Returns:    True if the record is a document one
    ''
    Public Function DocRecord(ByVal RecName As String) As Boolean
        ' Lists the record types treated as document headers; every other name, including row
        ' types such as SDInvoiceRow, returns False.
        Select Case RecName
            Case "SDOrder"
                Return True
            Case "SDConsignmD"
                Return True
            Case "SDInvoice"
                Return True
            Case "PDOrder", "DDOrder"
                Return True
            Case "PDInvoice"
                Return True
            Case "PDReceiptD"
                Return True
            Case "VDVoucher"
                Return True
            Case "VDBank"
                Return True
            Case "VDCash"
                Return True
            Case "VDBalanceDoc"
                Return True
            Case "DDMovement"
                Return True
            Case "DDProduction"
                Return True
            Case "DDCostInvD"
                Return True
            Case "SDExpenseD"
                Return True
            Case "BDBookingO"
                Return True
            Case "CDAmortizing"
                Return True
            Case "CDConsumption"
                Return True
            Case "CDMovement"
                Return True
            Case "CDRebuilding"
                Return True
            Case "CDReceipts"
                Return True
            Case "CADocument"
                Return True
            Case "WDocument"
                Return True
            Case "WDAccount"
                Return True
            Case "WDHoldback"
                Return True
            Case "WDPayout"
                Return True
            Case "GUDocument"
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''
    ''** Function:   HasField
    ''
    ''** Params:     ImpObject  ISAFObject of the imported object
    ''               FieldName  name of the field
    ''
    ''** Returns:    True if FieldName = "" or
    ''               FieldName != "" and the ImpObject has a field with such name.
    ''
    Function HasField(ByRef ImpObject As ISAFObject, ByRef FieldName As String) As Boolean
        On Error GoTo ErrHandler

        ' An empty name counts as present. Any error, such as ImpObject being Nothing, makes the
        ' result False.
        If FieldName <> "" Then
            If Not ImpObject.Fields.Exists(FieldName) Then Exit Function
        End If

        HasField = True
ErrHandler:
    End Function

    ''' <summary>
    ''' Swaps sales and purchase counterparts, e.g. SDConsignmD gives PDReceiptD and back. Unlisted
    ''' names, like DDStoreDRow, come back unchanged.
    ''' </summary>
    Public Function ReverseField(ByRef FName As String) As String
        Select Case FName
            Case "SDInvoice"
                Return "PDInvoice"
            Case "SDInvoiceRow"
                Return "PDInvoiceRow"
            Case "PDInvoice"
                Return "SDInvoice"
            Case "PDInvoiceRow"
                Return "SDInvoiceRow"
            Case "SDConsignmD"
                Return "PDReceiptD"
            Case "PDReceiptD"
                Return "SDConsignmD"
            Case "DDStoreDRow"
                Return "DDStoreDRow"
            Case Else
                Return FName
        End Select
    End Function

    ''' <summary>
    ''' Names the column used to look up an existing record of TableName. SAFShortcut uses
    ''' REALSAFIndex only when Mode is also "SAFShortcut"; the tree tables otherwise use SAFIndex.
    ''' Everything unlisted uses DXCode.
    ''' </summary>
    Function SeekField(ByVal TableName As String, Optional ByRef Mode As String = "") As String
        Select Case TableName
            Case "GRFilter"
                SeekField = "Name"

            Case "SAFShortcut", "SAFTree", "SAFOptionList"
                If Mode = "SAFShortcut" And TableName = "SAFShortcut" Then
                    SeekField = "REALSAFIndex"
                Else
                    SeekField = "SAFIndex"
                End If

            Case Else
                SeekField = "DXCode"
        End Select
    End Function

End Module
