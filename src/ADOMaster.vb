' Keeps an in-memory ADO recordset that indexes exported tables, one row per table with its type,
' record count, path relative to MasterPath, master flags and source database name. RegisterTable
' adds rows, building the recordset on first use through CreateRSet, and XMLSave writes the index
' as an XML file. To import, XMLLoad reopens a saved index over the shared persistence connection,
' then LoadADOSet walks its rows and loads each listed table into the proxy for its type. In fast
' import it also fills the shared GRArticle and GRCompany dictionaries and prefetches IDs.
' MasterPath must be set before registering or loading.
Option Compare Text

Imports System.Collections.Generic
Imports ADODB
Friend Class ADOMaster

    ''' <summary>
    ''' Built empty by CreateRSet or replaced by XMLLoad; XMLSave and LoadADOSet use whichever is
    ''' current.
    ''' </summary>
    Private me_ADOSet As ADODB.Recordset

    ''' <summary>
    ''' Used as a plain string prefix: stripped from paths in RegisterTable and prepended to stored
    ''' paths in LoadADOSet, so both sides must use the same value.
    ''' </summary>
    Public MasterPath As String              'Path of the master file, including filename
    Private mDBase As String                 'This is the name of the database the export was performed from.
    Public FilePath As String
    
    '***************************************************************************************************************************
    Public Property DBase() As String
        Get
            Return mDBase
        End Get
        Set(ByVal value As String)
            mDBase = value
        End Set
    End Property

    '***************************************************************************************************************************
    Public Function RegisterTable(ByVal SAFType As String, _
                                  ByVal RCount As Integer, _
                                  ByVal Path As String, _
                                  ByVal Master As Boolean, _
                                  ByVal DocMaster As Boolean) As Boolean

        ' If the recordset cannot be built, the function returns its default False.
        If Not (CreateRSet()) Then Exit Function

        On Error GoTo L0

        Dim temppath As String

        ' Option Compare Text makes this prefix test case-insensitive; e.g. MasterPath "C:\exp\"
        ' and Path "c:\EXP\GRArticle.xml" store "GRArticle.xml", while a path outside the prefix
        ' is stored whole.
        If Left(Path, Len(MasterPath)) = MasterPath Then
            temppath = Right(Path, Len(Path) - Len(MasterPath))
        Else
            temppath = Path
        End If

        With me_ADOSet
            .AddNew()
            .Fields("SAFType").Value = SAFType
            .Fields("RCount").Value = RCount
            .Fields("Path").Value = temppath
            ' Master and DBase stay null unless the flag is set, and LoadADOSet skips null flags.
            If Master Then
                .Fields("Master").Value = True
                .Fields("DBase").Value = mDBase
            End If
            If DocMaster Then
                .Fields("DocMaster").Value = True
            End If
            .Update()
        End With
        RegisterTable = True

        Exit Function
' RegisterTable returns False on this path.
L0:
        ' The half-filled row is dropped, so a later AddNew or Save cannot commit it.
        On Error Resume Next
        me_ADOSet.CancelUpdate()
    End Function

    '***************************************************************************************************************************
    Public Function XMLSave(ByVal FileName As String) As Boolean

        ' ADO's Recordset.Save raises an error if the target file already exists, so any old file
        ' is removed first.
        If System.IO.File.Exists(FileName) Then
            System.IO.File.Delete(FileName)
        End If

        ' No error handler here: a failure in Delete or Save reaches the caller instead of
        ' returning False.
        me_ADOSet.Save(FileName, ADODB.PersistFormatEnum.adPersistXML)

        XMLSave = True

    End Function

    '***************************************************************************************************************************
    Public Function XMLLoad(ByVal FileName As String) As Boolean

        On Error GoTo L0

        ' One connection through the persistence provider is created on first load and reused by
        ' later calls.
        If (g_ADOConn Is Nothing) Then
            g_ADOConn = New ADODB.Connection
            g_ADOConn.Open("provider=mspersist;")
        End If

        me_ADOSet = New ADODB.Recordset
        me_ADOSet.Open(FileName, g_ADOConn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic, ADODB.CommandTypeEnum.adCmdFile)
        XMLLoad = True

        Exit Function
L0:
        ' Only this error code gets its description replaced with the localized message; any error
        ' leaves the result False.
        If Err.Number = -2147221162 Then
            Err.Description = UIStrings.SStr(UIStrings.safStrings.str_XMLParserMissing)
            Exit Function
        End If
    End Function

    '***************************************************************************************************************************
    Public Function LoadADOSet() As Boolean

        Dim tempAProxy As ADOProxy
        Dim ADOOK As Boolean
        Dim FoundGRArticle As Boolean
        Dim FoundGRCompany As Boolean
        Dim FoundRowTables As Boolean


        On Error GoTo L0

        ' With no loaded or registered index there is nothing to walk, so the result is False.
        If me_ADOSet Is Nothing Then GoTo L0

        Dim temp As String

        With me_ADOSet

            ' Reading each required field's name raises an error if the column is absent, which
            ' sends control to L1 and marks the file as an invalid master file.
            On Error GoTo L1
            temp = .Fields("SAFType").Name
            temp = .Fields("Master").Name
            temp = .Fields("DocMaster").Name
            temp = .Fields("Path").Name
            temp = ""

            On Error GoTo L0

            .MoveFirst()
            ADOOK = True
            Do While Not .EOF

                If Not ADOOK Then GoTo L0


                ' Records which kinds of table the index lists, to decide below whether the lookup
                ' dictionaries must be rebuilt from other tables.
                If g_FastImport Then
                    Select Case Convert.ToString(.Fields("SAFType").Value)
                        Case "GRArticle"
                            FoundGRArticle = True
                        Case "GRCompany"
                            FoundGRCompany = True
                        Case "DDStoreDRow", "SDInvoiceRow", "SDOrderRow", "PDOrderRow", "PDInvoiceRow"
                            FoundRowTables = True
                        Case Else
                    End Select
                End If

                Dim tablePath As String = MasterPath & Convert.ToString(.Fields("Path").Value)
                ' A stored path that resolves outside the master folder stops the whole load with
                ' False, before any proxy is touched.
                If Not IsInsideMasterPath(tablePath) Then GoTo L0

                tempAProxy = GetADOProxy(Convert.ToString(.Fields("SAFType").Value))
                tempAProxy.XMLLoad(tablePath)
                ' A null flag leaves the proxy's own value unchanged.
                If Not (IsDBNull(.Fields("Master").Value)) Then tempAProxy.Master = CBool(.Fields("Master").Value)
                If Not (IsDBNull(.Fields("DocMaster").Value)) Then tempAProxy.DocMaster = CBool(.Fields("DocMaster").Value)

                .MoveNext()
            Loop

            If g_FastImport Then
                ' From here any failure while filling dictionaries or prefetching is ignored, and
                ' the load still returns True.
                On Error Resume Next
                If Not FoundGRArticle Then
                    ' Without a GRArticle table, but with row tables, the article dictionary is
                    ' made fresh and filled by each row table's proxy that exists.
                    If FoundRowTables Then
                        g_DictGRArticle = New System.Collections.Generic.Dictionary(Of String, String)
                        If CheckADOProxy("DDStoreDRow") Then GetADOProxy("DDStoreDRow").Imp_FillDictionary("GRArticle", "DXCGRArticle")
                        If CheckADOProxy("SDInvoiceRow") Then GetADOProxy("SDInvoiceRow").Imp_FillDictionary("GRArticle", "DXCGRArticle")
                        If CheckADOProxy("SDOrderRow") Then GetADOProxy("SDOrderRow").Imp_FillDictionary("GRArticle", "DXCGRArticle")
                        If CheckADOProxy("PDOrderRow") Then GetADOProxy("PDOrderRow").Imp_FillDictionary("GRArticle", "DXCGRArticle")
                        If CheckADOProxy("PDInvoiceRow") Then GetADOProxy("PDInvoiceRow").Imp_FillDictionary("GRArticle", "DXCGRArticle")
                        ' Setting the flag lets the prefetch below run on the rebuilt dictionary.
                        FoundGRArticle = True
                    End If
                End If
                ' The same for companies, except each header table's proxy fills it from two
                ' columns, DXCGRCompany and DXCPartner.
                If Not FoundGRCompany Then
                    If FoundRowTables Then
                        g_DictGRCompany = New System.Collections.Generic.Dictionary(Of String, String)
                        If CheckADOProxy("SDOrder") Then
                            GetADOProxy("SDOrder").Imp_FillDictionary("GRCompany", "DXCGRCompany")
                            GetADOProxy("SDOrder").Imp_FillDictionary("GRCompany", "DXCPartner")
                        End If
                        If CheckADOProxy("PDOrder") Then
                            GetADOProxy("PDOrder").Imp_FillDictionary("GRCompany", "DXCGRCompany")
                            GetADOProxy("PDOrder").Imp_FillDictionary("GRCompany", "DXCPartner")
                        End If
                        If CheckADOProxy("SDConsignmD") Then
                            GetADOProxy("SDConsignmD").Imp_FillDictionary("GRCompany", "DXCGRCompany")
                            GetADOProxy("SDConsignmD").Imp_FillDictionary("GRCompany", "DXCPartner")
                        End If
                        If CheckADOProxy("PDReceiptD") Then
                            GetADOProxy("PDReceiptD").Imp_FillDictionary("GRCompany", "DXCGRCompany")
                            GetADOProxy("PDReceiptD").Imp_FillDictionary("GRCompany", "DXCPartner")
                        End If
                        If CheckADOProxy("SDInvoice") Then
                            GetADOProxy("SDInvoice").Imp_FillDictionary("GRCompany", "DXCGRCompany")
                            GetADOProxy("SDInvoice").Imp_FillDictionary("GRCompany", "DXCPartner")
                        End If
                        If CheckADOProxy("PDInvoice") Then
                            GetADOProxy("PDInvoice").Imp_FillDictionary("GRCompany", "DXCGRCompany")
                            GetADOProxy("PDInvoice").Imp_FillDictionary("GRCompany", "DXCPartner")
                        End If
                        FoundGRCompany = True
                    End If
                End If
                ' Prefetch runs only when the table was listed or its dictionary was rebuilt.
                If FoundGRArticle Then
                    GetADOProxy("GRArticle").Imp_PrefetchIDs()
                End If
                If FoundGRCompany Then
                    GetADOProxy("GRCompany").Imp_PrefetchIDs()
                End If
            End If
        End With

        LoadADOSet = True
' Success falls through here too, so the proxy reference is cleared on every exit path.
L0:
        tempAProxy = Nothing
        Exit Function
L1:
        g_ErrDescription = UIStrings.SStr(UIStrings.safStrings.msg_InvalidMasterFile)
        Resume L0
    End Function

    '***************************************************************************************************************************
    Private Function IsInsideMasterPath(ByVal tablePath As String) As Boolean
        ' Appending a character makes GetDirectoryName return the folder that MasterPath ends in:
        ' "C:\exp\" and "C:\exp\m" both give "C:\exp".
        Dim baseDir As String = System.IO.Path.GetDirectoryName(System.IO.Path.GetFullPath(MasterPath & "_"))
        If baseDir Is Nothing Then Return False
        ' The trailing separator stops a sibling folder such as "C:\exp2\t.xml" from matching the
        ' "C:\exp" prefix.
        baseDir = baseDir.TrimEnd(System.IO.Path.DirectorySeparatorChar, System.IO.Path.AltDirectorySeparatorChar) & System.IO.Path.DirectorySeparatorChar
        Dim fullPath As String = System.IO.Path.GetFullPath(tablePath)
        Return fullPath.StartsWith(baseDir, StringComparison.OrdinalIgnoreCase)
    End Function

    '***************************************************************************************************************************
    Private Function CreateRSet() As Boolean

        ' An existing recordset is kept, so rows from earlier calls build up in one index.
        If Not (me_ADOSet Is Nothing) Then
            CreateRSet = True : Exit Function
        End If

        On Error GoTo L0
        ' A recordset with no connection: its fields must be appended before Open.
        me_ADOSet = New Recordset
        With me_ADOSet.Fields
            .Append("SAFTYPE", ADODB.DataTypeEnum.adVarChar, 20)
            .Append("RCOUNT", ADODB.DataTypeEnum.adInteger)
            .Append("MASTER", ADODB.DataTypeEnum.adBoolean)
            .Append("DOCMASTER", ADODB.DataTypeEnum.adBoolean)
            .Append("DBASE", ADODB.DataTypeEnum.adVarWChar, 255)
            .Append("PATH", ADODB.DataTypeEnum.adVarWChar, 255)
        End With
        me_ADOSet.Open()
        CreateRSet = True
        Exit Function
L0:
        ' Clearing it on failure lets the next call try again instead of using a half-built
        ' recordset.
        me_ADOSet = Nothing
    End Function

End Class
