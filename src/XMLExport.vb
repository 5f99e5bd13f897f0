' Exports a chosen set of records to XML, and in "Packed" mode wraps the result in a zip file.
' ExportData works out the source records and filter, builds a query object and, unless a
' continuous run is in progress, sets up shared global state: the master writer, a dictionary of
' per-type proxies and an exclusion set. It then exports through a master ADOProxy, saves every
' proxy that holds records, optionally zips everything and finally tears the shared state down.
' While a proxy is exporting it is held in me_ADOProxy, so its Advance events reach the callback
' as progress and cancel requests. The Mode setter, SetOptions and Init each write the "Filemask"
' parameter according to Mode. Option Compare Text makes every string comparison here
' case-insensitive.
Option Compare Text

Imports Mellaria.SAF.ServFunctions.SAFServFunctions
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFPluginNET
Imports Mellaria.SAF.VB6Helper.VB6Helper
Imports System.Text
Imports System.IO
Imports Ionic.Zip
Imports System.Globalization

''' <summary>
''' Plugin object for the ISAFImportExportNET host; it only exports, and its import members return
''' nothing.
''' </summary>
Public Class XMLExport
    Implements ISAFImportExportNET
    ''' <summary>
    ''' Host callback for message boxes and progress notifications.
    ''' </summary>
    Private me_Callback As ISAFCallback
    Private me_Properties As ISAFParams
    ''' <summary>
    ''' Record set being exported, set by ExportData or SetOptions and released at the end of
    ''' ExportData.
    ''' </summary>
    Private me_SAFObject As ISAFObject
    ''' <summary>
    ''' True when the exported object is GDOCUMENT; ExportData then marks the master proxy as
    ''' DocMaster.
    ''' </summary>
    Private me_Generic As Boolean
    Private mMode As String
    ''' <summary>
    ''' Proxy currently exporting; declared WithEvents so its Advance event reaches
    ''' me_ADOProxy_Advance.
    ''' </summary>
    Private WithEvents me_ADOProxy As ADOProxy
    Private WithEvents mZip As ZipFile
    ''' <summary>
    ''' Type name and message of the last zip exception, filled by mZip_ZipError and read after
    ''' mZip.Save.
    ''' </summary>
    Dim mZipError As String

    ''' <summary>
    ''' The overwrite prompts and pack-error messages in ExportData call this callback without a
    ''' Nothing check, so it must be set before exporting to a path.
    ''' </summary>
    Private WriteOnly Property ISAFImportExportNET_Callback() As ISAFCallback Implements ISAFImportExportNET.Callback
        Set(ByVal value As ISAFCallback)
            me_Callback = value
        End Set
    End Property

    Private Property ISAFImportExportNET_Properties() As ISAFParams Implements ISAFImportExportNET.Properties
        Get
            Return me_Properties
        End Get
        Set(ByVal value As ISAFParams)
            me_Properties = value
        End Set
    End Property

    ''' <summary>
    ''' "Packed" selects the zip mask, "REV" the reverse mask and any other value the plain XML
    ''' mask; Init must already have created Properties.
    ''' </summary>
    Public Property Mode() As String Implements ISAFImportExportNET.Mode
        Get
            Return mMode
        End Get
        Set(ByVal Value As String)
            mMode = Value
            If mMode = "Packed" Then
                ParamsValue(me_Properties, "Filemask") = SStr(safStrings.strZipFileMask, "", "")
            ElseIf mMode = "REV" Then
                ParamsValue(me_Properties, "Filemask") = SStr(safStrings.strXMLFileMaskREV, "", "")
            Else
                ParamsValue(me_Properties, "Filemask") = SStr(safStrings.strXMLFileMask, "", "")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Sets up the query, shared state and output paths, exports through the master proxy, saves or
    ''' keeps the data, packs it and then cleans up on every path.
    ''' </summary>
    Private Function ISAFImportExportNET_ExportData(ByVal SAFObject As ISAFObject, ByVal Selection As Object, ByVal FileName As String) As Object Implements ISAFImportExportNET.ExportData
        '/////////////////////////////////////////////////////
        'Purpose: export format stream data to the file
        'Input: Selection( objList )
        '        FileName - file name
        '/////////////////////////////////////////////////////

        Dim i As Integer
        Dim saFilter As String = ""
        Dim saSelection As String = ""
        Dim saExtension As String
        Dim saRecType As String
        Dim saFileName As String = ""
        Dim saFileNamePacked As String
        Dim saFilePath As String
        Dim safConnect As ISAFConnect
        Dim saZipObj As ZipEntry
        Dim saTempDir As String = ""
        Dim saMsg As String
        Dim saRecSet As ISAFObject
        Dim saErrorFlag As ADOProxy.ADOProxyErrors
        Dim saParentRecSet As ISAFObject
        Dim saServer As ISAFServer
        Dim saErrResponse As String
        Dim saProxy As ADOProxy
        Dim saMasterProxy As ADOProxy
        Dim saErrDescription As String
        Dim saTextInfo As TextInfo

        ' The result is set to True up front, so every exit reports True, including the early exit
        ' when no record set could be built.
        ISAFImportExportNET_ExportData = True
        '/////////////////////////////////////////////////////
        'Process SAFObjCache typed Variable
        '/////////////////////////////////////////////////////
        If TypeName(SAFObject) = "SAFObjCache" Then
            saParentRecSet = SAFObject.Parent
            '/////////////////////////////////////////////////////
            'Get Filter from ParentRecSet
            '/////////////////////////////////////////////////////
            If Trim(SAFObject.Filter) <> "" Then
                saFilter = SAFObject.Filter
            End If
            If Trim(saParentRecSet.Filter) <> "" Then
                ' With cache filter "A=1" and parent filter "B=2" the result is "(A=1) and (B=2)";
                ' if the two are equal or the cache has none, the parent filter alone is used.
                If saFilter <> "" And saFilter <> saParentRecSet.Filter Then
                    saFilter = "(" & saFilter & ") and (" & saParentRecSet.Filter & ")"
                Else
                    saFilter = saParentRecSet.Filter
                End If
            End If
        Else
            '/////////////////////////////////////////////////////
            'Involve RecordSet itself in processing
            '/////////////////////////////////////////////////////
            saParentRecSet = SAFObject
            saFilter = saParentRecSet.Filter
        End If
        '/////////////////////////////////////////////////////
        'Create RecordSet
        '/////////////////////////////////////////////////////
        safConnect = saParentRecSet.SAFConnect
        ' The server reached through the connection builds every record set queried below.
        saServer = safConnect.Parent
        saRecType = saParentRecSet.SAFType

        '/////////////////////////////////////////////////////
        'Get Objects from the "Selection" Argument
        '/////////////////////////////////////////////////////
        If Not IsNothing(Selection) Then
            ' Array example: {5,7} builds ",5,7", Mid drops the leading comma and the result is
            ' "ID IN (5,7)".
            If IsArray(Selection) Then
                For i = LBound(Selection) To UBound(Selection)
                    saSelection = saSelection + "," + Convert.ToString(CType(Selection, Array).GetValue(i))
                Next i
                saSelection = "ID IN (" + Mid(saSelection, 2) + ")"
            ElseIf IsNumeric(Selection) Then
                ' A single numeric value such as 12 becomes "ID=12"; any other value is used as a
                ' filter expression as it stands.
                saSelection = "ID=" + Convert.ToString(Selection)
            Else
                saSelection = Convert.ToString(Selection)
            End If
        Else
            ' With no selection, the combined filter decides which records are exported.
            saSelection = saFilter
        End If
        If Not saParentRecSet Is Nothing Then
            ' Document-based record types other than GDocument are exported through GDocument
            ' records.
            If DocRecord(saRecType) AndAlso saRecType <> "GDocument" Then
                If saSelection <> "" Then
                    me_SAFObject = saServer.InitObject("GDocument", "", saSelection, "", SAFRecordSetType.safRecordsetPre)
                Else
                    If Convert.ToString(saParentRecSet.Field("DocName")) = "" Then
                        ' Quotes in RefType and DocName are doubled. Example: filter "X=1",
                        ' RefType "AB" and DocName "Inv" give "(X=1 AND RefType=N'AB' AND
                        ' DocName=N'Inv')"; without a DocName only RefType is matched.
                        saFilter = "(" + If(saFilter = "", "", saFilter + " AND ") + "RefType=N'" + Replace(Convert.ToString(saParentRecSet.Field("RefType")), "'", "''") + "')"
                    Else
                        saFilter = "(" + If(saFilter = "", "", saFilter + " AND ") + "RefType=N'" + Replace(Convert.ToString(saParentRecSet.Field("RefType")), "'", "''") + "' AND DocName=N'" + Replace(Convert.ToString(saParentRecSet.Field("DocName")), "'", "''") + "')"
                    End If
                    me_SAFObject = saServer.InitObject("GDocument", "", saFilter, "", SAFRecordSetType.safRecordsetPre)
                    ' Fallback: every parent record is walked from the first to EOF to collect its
                    ' ID into an "ID IN (...)" filter, which leaves the parent cursor at EOF.
                    If me_SAFObject Is Nothing Then
                        With saParentRecSet
                            saFilter = ""
                            .FirstRec()
                            While Not .EOF
                                saFilter = saFilter & "," & Convert.ToString(.Field("ID"))
                                .NextRec()
                            End While
                            saFilter = "ID IN (" + Mid(saFilter, 2) + ")"
                        End With
                        me_SAFObject = saServer.InitObject("GDocument", "", saFilter, "", SAFRecordSetType.safRecordsetPre)
                    End If
                End If
            Else
                ' Other record types are queried directly, keeping the parent's sort order.
                me_SAFObject = saServer.InitObject(saRecType, saParentRecSet.Order, saSelection, "", SAFRecordSetType.safRecordsetPre)
            End If
        End If
        ' Nothing to export: the function returns True without writing any file.
        If me_SAFObject Is Nothing Then
            Exit Function
        End If
        If Mode = "REV" Then
            g_ReverseDocExport = True
        Else
            g_ReverseDocExport = False
        End If

        ' GDOCUMENT matches GDocument as well, because comparisons are case-insensitive.
        me_Generic = (me_SAFObject.SafType = "GDOCUMENT")
        ' These export switches are read again from Properties on every call.
        g_SkipExpErrors = CBool(ParamsValue(me_Properties, "SkipExpErrors"))
        g_ExportOneLevel = CBool(ParamsValue(me_Properties, "ExportOneLevel"))
        g_FastExport = CBool(ParamsValue(me_Properties, "FastExport"))
        ' g_Continuous is True only after an earlier call with an empty FileName; the proxies,
        ' master and exclusions gathered then are reused instead of being rebuilt.
        If Not g_Continuous Then
            g_SAFServer = saServer
            SQL_NOLOCK = " WITH (NOLOCK) "
            g_ADOMaster = New ADOMaster
            g_ADOProxies = New Dictionary(Of String, ADOProxy)(StringComparer.OrdinalIgnoreCase)
            ' Entries have the form "Type.Related", or "*.Related" as the first part; the set
            ' compares them case-insensitively.
            g_Exclusions = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            g_Exclusions.Add("BRACCOUNT.BRACCOUNTTYPEREL")
            g_Exclusions.Add("BQSTATEMENTROW.BQBUDGETROW")
            g_Exclusions.Add("BQSTATEMENT.BPSTATEMENT")
            g_Exclusions.Add("WQSTATEMENT.WPSTATEMENT")
            g_Exclusions.Add("DRSTOCKRESERVE.DRSTOCKRESERVEREL")
            g_Exclusions.Add("EREmployee.WRPerson")
            g_Exclusions.Add("*.ERPerson")
            g_Exclusions.Add("*.ERPersonDisability")
            g_Exclusions.Add("*.ERPersonVacation")
            g_Exclusions.Add("*.ERPersonVBalance")
            g_Exclusions.Add("*.ERJob")
            g_Exclusions.Add("*.WRDivision")
            g_Exclusions.Add("*.WRPosition")
            g_Exclusions.Add("*.WRDivisionPos")
            g_Exclusions.Add("*.WREmploymentAct")
            g_Exclusions.Add("*.WREmplFreeze")
            'Do Not Skip Company and Article Cats depending on the Object exported
            If me_SAFObject.safType <> "GRCOMPANYCAT" Then g_Exclusions.Add("GRCOMPANYCAT.GRCOMPANYCATREL")
            If me_SAFObject.safType <> "GRARTICLECAT" Then g_Exclusions.Add("GRARTICLECAT.GRARTICLECATREL")

            g_Exclusions.Add("*.JOURNALENTRY")
            g_Exclusions.Add("*.TJOURNALENTRY")
            g_Exclusions.Add("*.SAFUSER")
            g_Exclusions.Add("*.DCURBALANCESTORE")
            g_Exclusions.Add("*.SAFUTrees")
            g_Exclusions.Add("WRPayAccount.NotCount")
            g_Exclusions.Add("WRPayHoldback.WRPayHoldbackRel")
            g_Exclusions.Add("GRArticle.DRPositionArtCat")
            g_Exclusions.Add("GRArticle.DCurPosBalance")
            g_Exclusions.Add("GRArticle.DRPackageArt")
            g_Exclusions.Add("SDInvoice.GDContract")
            ' Adds the names that users have flagged with OptValue 1 under the XMLExportExclusion
            ' category; HashSet.Add quietly ignores names that are already present.
            saRecSet = saServer.InitObject("SELECT DISTINCT Name FROM SAFUserOption with (nolock) where Category=N'XMLExportExclusion' AND OptValue=N'1'", "", "", "", SAFRecordSetType.safRecordsetMeta)
            While Not saRecSet.EOF
                g_Exclusions.Add(Trim(Convert.ToString(saRecSet.Field("Name"))))
                saRecSet.NextRec()
            End While
            saRecSet = Nothing
            g_Exclusions.Add("*.SAFFile")
        End If
        ' Read before error trapping starts; the error handling below chooses what to do based on
        ' it, and Init sets its default to "Ask".
        saErrResponse = Convert.ToString(ParamsValue(me_Properties, "ErrResponse"))
        On Error GoTo PROC_ERR
        ' g_ReverseITExport is not set here, so it keeps whatever value it already had.
        If g_ReverseDocExport OrElse g_ReverseITExport Then
            saExtension = ".rev.xml"
        Else
            saExtension = ".xml"
        End If

        ' FileName is run through the current culture's ANSI code page; characters that do not
        ' survive the round trip come out as "?", which is not allowed in Windows file names and
        ' is therefore replaced by "_".
        FileName = System.Text.Encoding.GetEncoding(System.Globalization.CultureInfo.CurrentCulture.TextInfo.ANSICodePage).GetString(System.Text.Encoding.Default.GetBytes(FileName))
        FileName = Replace(FileName, "?", "_")

        ' With a blank FileName no output paths are prepared; the data stays in memory for a later
        ' continuous call.
        If Trim(FileName) <> "" Then
            If InStr(FileName, "\") > 0 Then
                ' Example: "C:\Out\Data" gives the zip "C:\Out\Data.zip", while the XML is written
                ' to "<temp>ZipTmp<timestamp>\Data.xml"; for "C:\Out\Data.zip" the ".zip" is
                ' stripped to build the XML name.
                If Mode = "Packed" Then
                    saFilePath = Left(FileName, InStrRev(FileName, "\"))
                    saFileNamePacked = Right(FileName, Len(FileName) - Len(saFilePath))
                    saFileName = GetSAFTempPath()
                    saTempDir = saFileName + "ZipTmp" + Vb6Format(Now, "YYYYMMDDHHMMSS")
                    System.IO.Directory.CreateDirectory(saTempDir)
                    If Right(FileName, 4) <> ".zip" Then
                        saFileName = FileName + ".zip"
                        FileName = saTempDir + "\" + saFileNamePacked + saExtension
                    Else
                        saFileName = FileName
                        FileName = saTempDir + "\" + Left(saFileNamePacked, Len(saFileNamePacked) - 4) + saExtension
                    End If

                    ' An existing zip is deleted only when the user answers Yes; otherwise the
                    ' export ends without writing anything.
                    If System.IO.File.Exists(Trim(saFileName)) Then
                        If me_Callback.MsgBox(0, SStr(safStrings.msg_OverwriteFile), safQuestion + safYesNo, "", "", 0) = safYes Then
                            If System.IO.File.Exists(saFileName) Then System.IO.File.Delete(saFileName)
                        Else
                            GoTo PROC_MUSTEND
                        End If
                    End If
                Else
                    ' Example: "C:\Out\Data" becomes "C:\Out\Data.xml", or "C:\Out\Data.rev.xml"
                    ' for a reverse export.
                    If Right(FileName, Len(saExtension)) <> saExtension Then FileName = FileName + saExtension
                    If (System.IO.File.Exists(FileName)) Then
                        If me_Callback.MsgBox(0, SStr(safStrings.msg_OverwriteFile), safQuestion + safYesNo, "", "", 0) = safNo Then
                            GoTo PROC_MUSTEND
                        End If
                    End If
                End If
                ' MasterPath is the folder of the XML file, including its trailing backslash.
                g_ADOMaster.MasterPath = Left(FileName, InStrRev(FileName, "\"))
                g_ADOMaster.DBase = Convert.ToString(safConnect.Attributes(12))
            End If
            ' The per-type folder "<FileName>.files" is deleted and recreated, so no files from an
            ' earlier export are mixed in.
            g_ADOMaster.FilePath = FileName + ".files"
            If System.IO.Directory.Exists(g_ADOMaster.FilePath) Then System.IO.Directory.Delete(g_ADOMaster.FilePath, True)
            System.IO.Directory.CreateDirectory(FileName + ".files")
        End If


        On Error GoTo PROC_ERR
        ' Record types whose names start with "W" first export the whole of four WR tables, with
        ' no filter; the error flags they return are overwritten and not checked.
        If Left(saRecType, 1) = "W" Then
            '/////////////////////////////////////////////////////
            'Process WorkeR module Holidays - very tricky
            '/////////////////////////////////////////////////////
            saProxy = GetADOProxy("WRHoliday")
            me_ADOProxy = saProxy
            saRecSet = saServer.InitObject("WRHoliday", "", "", "", SAFRecordSetType.safRecordsetPre)
            saErrorFlag = saProxy.ExportRSet(saRecSet, "", Nothing, "", Mode)
            saRecSet = Nothing

            '/////////////////////////////////////////////////////
            'Workers Adjustment Module specials
            '/////////////////////////////////////////////////////
            saProxy = GetADOProxy("WRPayAccount")
            me_ADOProxy = saProxy
            saRecSet = saServer.InitObject("WRPayAccount", "", "", "", SAFRecordSetType.safRecordsetPre)
            saErrorFlag = saProxy.ExportRSet(saRecSet, "", Nothing, "", Mode)
            saRecSet = Nothing

            saProxy = GetADOProxy("WRPayHoldback")
            me_ADOProxy = saProxy
            saRecSet = saServer.InitObject("WRPayHoldback", "", "", "", SAFRecordSetType.safRecordsetPre)
            saErrorFlag = saProxy.ExportRSet(saRecSet, "", Nothing, "", Mode)
            saRecSet = Nothing

            saProxy = GetADOProxy("WRPayHoldbackRel")
            me_ADOProxy = saProxy
            saRecSet = saServer.InitObject("WRPayHoldbackRel", "", "", "", SAFRecordSetType.safRecordsetPre)
            saErrorFlag = saProxy.ExportRSet(saRecSet, "", Nothing, "", Mode)
            saRecSet = Nothing
        End If

        '/////////////////////////////////////////////////////
        'IMPORTANT! In order to preserver integrety of the Reports - Expore provides on level recursion for Account Hierarchy
        '/////////////////////////////////////////////////////
        If saRecType = "BQStatement" OrElse saRecType = "BQBudget" Then
            g_ExportOneLevel = True
            saProxy = GetADOProxy("BRAccountCat")
            me_ADOProxy = saProxy
            saRecSet = saServer.InitObject("BRAccountCat", "", "", "", SAFRecordSetType.safRecordsetPre)
            saErrorFlag = saProxy.ExportRSet(saRecSet, "", Nothing, "", Mode)
            saRecSet = Nothing
            g_ExportOneLevel = CBool(ParamsValue(me_Properties, "ExportOneLevel"))
        End If

        ' The proxy for the exported type is marked as master, and also as DocMaster for GDocument
        ' exports.
        saMasterProxy = GetADOProxy(me_SAFObject.SafType)
        If me_Generic Then
            saMasterProxy.DocMaster = True
        End If
        saMasterProxy.Master = True
        '/////////////////////////////////////////////////////
        'Export Code
        '/////////////////////////////////////////////////////

        If Not me_Callback Is Nothing Then
            me_Callback.Notify(123, enuSAFNotifies.safweight, "", 1)

            ' The progress range is the record count plus 2.
            me_Callback.Notify(123, enuSAFNotifies.safProgressMessage, "", me_SAFObject.Count + 2)
        End If

        ' Making the master the event source routes its Advance events into me_ADOProxy_Advance
        ' for progress and cancel.
        me_ADOProxy = saMasterProxy

        saErrorFlag = saMasterProxy.ExportRSet(me_SAFObject, "", Nothing, "", Mode)
        ' On a rescan request, every proxy that flags NeedRescan rescans; an error or a user abort
        ' goes to the error handling.
        If saErrorFlag = ADOProxy.ADOProxyErrors.apeNeedRescan Then
            For Each saProxy In g_ADOProxies.Values
                With saProxy
                    If .NeedRescan Then .Rescan()
                End With
            Next
            'Handles situation when user abort last document
        ElseIf saErrorFlag = ADOProxy.ADOProxyErrors.apeError Then
            GoTo PROC_ERR
        ElseIf saErrorFlag = ADOProxy.ADOProxyErrors.apeUserAbort Then
            GoTo PROC_ERR
        End If

        ' An empty FileName sets continuous mode, so the cleanup keeps all shared state for the
        ' next call.
        If FileName = "" Then
            g_Continuous = True
        Else
            g_Continuous = False
            ' Only proxies holding records write their XML into the ".files" folder; the master
            ' file is written last.
            For Each saProxy In g_ADOProxies.Values
                If saProxy.RecCount > 0 Then
                    saProxy.XMLSave(FileName + ".files", "")
                End If
            Next
            g_ADOMaster.XMLSave(FileName)
            '********************************************
            'Finish up package
            '********************************************
        End If
        ' A continuous call (empty FileName) has nothing to pack yet.
        If Mode = "Packed" And FileName <> "" Then
            ' From here on, zip problems are reported through mZip_ZipError and mZipError,
            ' not by jumping to PROC_ERR.
            On Error Resume Next
            saTextInfo = CultureInfo.CurrentCulture.TextInfo

            ' Entry names are encoded with the OEM code page, and that page number is stored in
            ' the zip comment as "cp:<n>".
            mZip = New ZipFile(Encoding.GetEncoding(saTextInfo.OEMCodePage))
            mZip.Comment = "cp:" & CStr(saTextInfo.OEMCodePage)

            ' With InvokeErrorEvent, save failures raise ZipError (handled by mZip_ZipError)
            ' instead of throwing.
            mZip.ZipErrorAction = ZipErrorAction.InvokeErrorEvent
            mZip.CompressionMethod = CompressionMethod.Deflate

            mZipError = ""
            Dim saObjDir As String = FileName & ".files"
            ' Example: "C:\T\Data.xml" gives "Data.xml", so the folder is stored at the zip root
            ' as "Data.xml.files", next to the XML file.
            Dim saBareFileName As String = Mid(FileName, InStrRev(FileName, "\") + 1)
            saZipObj = mZip.AddDirectory(saObjDir, saBareFileName & ".files")
            saZipObj.CompressionMethod = CompressionMethod.Deflate
            saZipObj = mZip.AddFile(FileName, "")
            saZipObj.CompressionMethod = CompressionMethod.Deflate
            ' The output is the zip path worked out earlier, beside the user's chosen file.
            mZip.Name = saFileName
            System.Windows.Forms.Application.DoEvents()

            mZip.Save()

            If mZipError <> "" Then
                saMsg = SStr(safStrings.str_bkpackerror) + vbCrLf + mZipError
                me_Callback.MsgBox(0, saMsg, safExclamation + safOKOnly, "", "", 0)
            Else
                ' A zip that was never created counts as a pack error even when no ZipError was
                ' raised.
                If Not File.Exists(mZip.Name) Then
                    saMsg = SStr(safStrings.str_bkpackerror)
                    me_Callback.MsgBox(0, saMsg, safExclamation + safOKOnly, "", "", 0)
                End If
            End If

            ' The temporary XML files and folders are removed whether or not packing succeeded.
            If Directory.Exists(saObjDir) Then System.IO.Directory.Delete(saObjDir, True)
            If File.Exists(FileName) Then File.Delete(FileName)
            If Directory.Exists(saTempDir) Then System.IO.Directory.Delete(saTempDir, True)
            mZip = Nothing
        End If

        ' No success is reported after a pack error (saMsg is set only then) or for a continuous
        ' call, which writes nothing.
        If Not me_Callback Is Nothing And saMsg = "" And FileName <> "" Then
            me_Callback.MsgBox(123, SStr(safStrings.msg_ExSuccess), safInformation + safOKOnly, "", "", 0)
        End If

        ISAFImportExportNET_ExportData = True
        GoTo PROC_MUSTEND

PROC_ERR:
        GoTo PROC_ERRMSG
        Resume
PROC_ERRMSG:
        ' An empty description is replaced by the generic export error text.
        saErrDescription = Err.Description
        If saErrDescription = "" Then saErrDescription = SStr(safStrings.msg_ExError)
        ' "Ignore" resumes after the failing statement; when no error number is set, as with an
        ' error or abort flag from the proxy, it goes straight to cleanup. "Abort" ends without a
        ' message; "Ask" and any other value fall through to show the message.
        Select Case saErrResponse
            Case "Ignore"
                If Err.Number <> 0 Then
                    Resume Next
                Else
                    GoTo PROC_MUSTEND
                End If
            Case "Ask"
            Case "Abort"
                GoTo PROC_MUSTEND
            Case Else
        End Select

        If Not me_Callback Is Nothing Then
            me_Callback.MsgBox(123, saErrDescription, safExclamation + safOKOnly, "", "", 0)
        End If

' Cleanup runs on every path, and errors here are ignored.
PROC_MUSTEND:
        On Error Resume Next

        If Not me_SAFObject Is Nothing Then
            ' The filter is written back only when the exported object is the caller's own object.
            If me_SAFObject Is SAFObject Then me_SAFObject.Filter = saFilter
            me_SAFObject = Nothing
        End If
        ' The export messages gathered during the run are appended to the log file under a
        ' timestamped header.
        If Convert.ToString(ParamsValue(me_Properties, "General", "LogFile")) <> "" Then
            If Trim(g_ExpMessages) <> "" Then
                Dim sw As New StreamWriter(Convert.ToString(ParamsValue(me_Properties, "General", "LogFile")), True)
                sw.Write(vbCrLf + "****** Errors " & CStr(Today) & " " & CStr(TimeOfDay) & " ******" + vbCrLf & g_ExpMessages)
                sw.Close()
            End If
        End If

        ' Outside continuous mode, every proxy is destroyed and the shared globals are released,
        ' so the next export starts fresh.
        If Not g_Continuous Then
            me_ADOProxy = Nothing
            g_SAFServer = Nothing
            g_ExpMessages = ""
            For Each saProxy In g_ADOProxies.Values
                saProxy.Destroy()
            Next
            g_ADOProxies.Clear()
            g_ADOProxies = Nothing
            g_ADOConn = Nothing
            g_Exclusions = Nothing
            g_ADOMaster = Nothing
        End If

        ' Clears any leftover error so the caller does not see it.
        Err.Clear()
        Exit Function
    End Function

    ''' <summary>
    ''' Chooses the object to export, sets me_Generic and writes a file mask with a type suffix; it
    ''' returns False when there is no object.
    ''' </summary>
    Private Function ISAFImportExportNET_SetOptions(ByVal SAFObject As ISAFObject, ByVal Selection As Object) As Boolean Implements ISAFImportExportNET.SetOptions
        '/////////////////////////////////////////////////////
        'Purpose: Set extension for selected object view
        'Input: safObject.Selection
        'Output: safObject.View
        '        safObject.Extension
        '/////////////////////////////////////////////////////
        If SAFObject Is Nothing = False Then
            If DocRecord(SAFObject.safType) And SAFObject.safType <> "GDocument" Then
                ' Document-based records are exported through the GDocument record in their
                ' "GDocument" field.
                me_SAFObject = SAFObject.Field("GDocument")
            Else
                me_SAFObject = SAFObject
            End If
        End If
        If me_SAFObject Is Nothing Then Exit Function
        Dim saSuffix As String
        Select Case me_SAFObject.safType
            Case "GDOCUMENT"
                me_Generic = True
                saSuffix = ".SAFDoc"
            Case Else
                me_Generic = False
                ' Example: type GRArticle gives the suffix ".GRArticle", which is used only for
                ' the plain XML mask.
                saSuffix = "." + me_SAFObject.safType
        End Select
        If Mode = "Packed" Then
            ParamsValue(me_Properties, "Filemask") = SStr(safStrings.strZipFileMask, "", "")
        ElseIf Mode = "REV" Then
            ParamsValue(me_Properties, "Filemask") = SStr(safStrings.strXMLFileMaskREV, "", "")
        Else
            ParamsValue(me_Properties, "FileMask") = SStr(safStrings.strXMLFileMask, saSuffix, saSuffix)
        End If

        Return True
    End Function

    ''' <summary>
    ''' A False return from the host's Notify sets Cancel; without a callback, Cancel is never set.
    ''' </summary>
    Private Sub me_ADOProxy_Advance(ByRef Cancel As Boolean) Handles me_ADOProxy.Advance
        If Not me_Callback Is Nothing Then
            Cancel = Not me_Callback.Notify(123, enuSAFNotifies.safProgress, "", Nothing)
        End If
    End Sub

    Sub New(ByVal Mode As String)
        ' Set on the field because Properties does not exist yet; Init, called next, creates
        ' Properties and writes the mask for this mode.
        mMode = Mode
        Init()
    End Sub

    Sub New()
        Init()
    End Sub

    ''' <summary>
    ''' Replaces any existing Properties with fresh ones: the mask for the current Mode, "Mode" set
    ''' to "Normal" and ErrResponse set to "Ask".
    ''' </summary>
    Public Sub Init()
        me_Properties = CreateParams()
        If Mode = "Packed" Then
            ParamsValue(me_Properties, "Filemask") = SStr(safStrings.strZipFileMask, "", "")
        ElseIf Mode = "REV" Then
            ParamsValue(me_Properties, "Filemask") = SStr(safStrings.strXMLFileMaskREV, "", "")
        Else
            ParamsValue(me_Properties, "FileMask") = SStr(safStrings.strXMLFileMask, "", "")
        End If
        ParamsValue(me_Properties, "Mode") = "Normal"
        ParamsValue(me_Properties, "ErrResponse") = "Ask"
    End Sub

    Private Sub Class_Terminate()
        me_Properties = Nothing
    End Sub

    ''' <summary>
    ''' Import is not supported: it returns Nothing, and the import mask is empty.
    ''' </summary>
    Public Function ImportData(ByVal SAFConnect As ISAFConnect, ByVal FileName As String) As Object Implements ISAFImportExportNET.ImportData
        Return Nothing
    End Function

    Public ReadOnly Property ImportFileMask() As String Implements ISAFImportExportNET.ImportFileMask
        Get
            Return ""
        End Get
    End Property

    Public Property IsNETPlugin As Boolean Implements ISAFImportExportNET.IsNETPlugin

    Private Sub mZip_SaveProgress(sender As Object, e As SaveProgressEventArgs) Handles mZip.SaveProgress

    End Sub

    ''' <summary>
    ''' Only the last exception is kept; ExportData shows it after Save and then ignores this value.
    ''' </summary>
    Private Sub mZip_ZipError(sender As Object, e As ZipErrorEventArgs) Handles mZip.ZipError
        If e.Exception IsNot Nothing Then
            mZipError = e.Exception.[GetType]().Name & vbCrLf + e.Exception.Message
        End If
    End Sub
End Class
