' Imports data from an XML master file, or from a zip archive holding one, through a set of
' ADOProxy objects kept in shared globals. ImportData stores the connection and options in
' globals. For a zip, it checks that every entry stays inside a timestamped temp folder and
' unpacks it there. It then loads the XML through ADOMaster into recordsets and imports each
' master proxy, pulling in dependent reference tables before or after it. Mode, which must be set
' before Init runs, selects reverse-direction handling, the file mask and the license parameter.
' Once the connection check passes, every path ends by clearing the globals and deleting any temp
' folder.
Option Compare Text
Option Explicit On
Imports System.IO
Imports Mellaria.SAF.ScriptProxy
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.VB6Helper
Imports Ionic.Zip
Imports Mellaria.SAF.SAFPluginNET
Imports System.ComponentModel
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib


Public Class XMLImport
    Implements ISAFImportExportNET

    ''' <summary>
    ''' Host callback used for progress, message boxes and cancel checks; most uses test it for
    ''' Nothing first.
    ''' </summary>
    Private me_Callback As ISAFCallback
    Private me_Properties As ISAFParams
    Private me_SAFConnect As ISAFConnect
    Private me_Generic As Boolean
    Private mMode As String

    ''' <summary>
    ''' Declared WithEvents so that whichever proxy is assigned here in the import loop has its
    ''' Advance event routed to me_ADOProxy_Advance.
    ''' </summary>
    Private WithEvents me_ADOProxy As ADOProxy

    Private WriteOnly Property ISAFImportExportNET_Callback As SAFTypeLibNET.ISAFCallback Implements ISAFImportExportNET.Callback
        Set(value As SAFTypeLibNET.ISAFCallback)
            Me.me_Callback = value
        End Set
    End Property

    Private ReadOnly Property ISAFImportExportNET_ImportFileMask As String Implements ISAFImportExportNET.ImportFileMask
        Get
            ' Under Option Compare Text this test ignores case, so "rev" also selects the
            ' reverse-direction mask.
            If Me.Mode = "REV" Then
                ISAFImportExportNET_ImportFileMask = SStr(safStrings.strXMLFileMaskREV, "", "")
            Else
                ISAFImportExportNET_ImportFileMask = SStr(safStrings.strXMLzFileMask, "", "")
            End If
        End Get
    End Property

    Private Property ISAFImportExportNET_Properties As SAFParamsTypeLib.ISAFParams Implements ISAFImportExportNET.Properties
        Get
            ISAFImportExportNET_Properties = Me.me_Properties
        End Get
        Set(value As SAFParamsTypeLib.ISAFParams)
            Me.me_Properties = value
        End Set
    End Property

    Public Property Mode As String Implements ISAFImportExportNET.Mode
        Get
            Return mMode
        End Get
        Set(value As String)
            mMode = value
        End Set
    End Property

    ''' <summary>
    ''' Returns True only when the run ends with no collected warning messages, and Nothing
    ''' otherwise. Control moves through the labels ImportDataErr (shows the error), ImportError
    ''' (shows warnings or success) and ImportExit (cleanup), in that order, with later entry points
    ''' skipping earlier sections.
    ''' </summary>
    Private Function ISAFImportExportNET_ImportData(SAFConnect As SAFTypeLibNET.ISAFConnect, FileName As String) As Object Implements ISAFImportExportNET.ImportData
        Dim vHasErrors As Boolean
        Dim vProxy As ADOProxy
        Dim vImportMode As Integer

        Dim vObjAttr As Integer
        Dim vADOProxies() As ADOProxy
        Dim vADOProxy As ADOProxy

        Dim vErrorDescription As String
        Dim vTempLocation As String
        Dim vErrorLog As StreamWriter
        Dim vZipImport As Boolean
        Dim vZip As Ionic.Zip.ZipFile

        vTempLocation = ""

        ' Initialize returned variable
        ISAFImportExportNET_ImportData = Nothing

        g_ImportExport = SAFPluginTypeEnum.spt_Import

        Me.me_SAFConnect = SAFConnect

        ' This check runs before any error handler or global setup, so a missing connection
        ' returns Nothing with no cleanup and no message.
        If me_SAFConnect Is Nothing Then
            'Pretty big error, to say the least...
            Exit Function
        End If

        On Error GoTo ImportDataErr

        ' These globals are read by the proxies during import, so they must be filled before any
        ' ImportRSet call below.
        g_RunAfterUpdate = ParamsValue(me_Properties, "RunAfterUpdate")
        g_ImportAll = ParamsValue(me_Properties, "ImportAll")
        g_FastImport = True
        g_SAFTreeID = ParamsValue(me_Properties, "SAFTreeID")
        g_ImportedDocIDs = ","

        If me_Properties.Exists("SBEProxy") Then
            SBE = ParamsValue(me_Properties, "SBEProxy")
        End If

        g_SAFServer = me_SAFConnect.Parent

        'Set global Directions
        'Mode 'REV' is for reverse direction documents
        If Me.Mode = "REV" Then
            g_ReverseDocImport = True
        Else
            g_ReverseDocImport = False
        End If

        SQL_NOLOCK = " WITH (NOLOCK) "

        ' Proxies are keyed by name with case-insensitive lookup; a fresh dictionary per run
        ' ensures no proxy carries over from an earlier import.
        g_ADOProxies = New Dictionary(Of String, ADOProxy)(StringComparer.OrdinalIgnoreCase)

        ' With Option Compare Text this suffix test is case-insensitive; a ".rev.xml" file forces
        ' reverse handling even when Mode is not "REV".
        If (Right$(FileName, 8) = ".rev.xml") Then
            g_ReverseDocImport = True
        End If

        If (Right$(FileName, 4) = ".zip") Then

            On Error Resume Next

            Dim vTextInfo As Globalization.TextInfo
            Dim vComment As String
            vTextInfo = Globalization.CultureInfo.CurrentCulture.TextInfo

            vZip = New Ionic.Zip.ZipFile(FileName)
            vComment = vZip.Comment

            ' A zip comment of the form "cp:<number>" names the code page used for entry names;
            ' any other non-empty comment, or none, falls back to the system default encoding.
            If vComment <> "" Then
                Dim vCodePage As Integer = 0
                If vComment Like "cp:*" Then
                    'WinRAR Comment for charset
                    vComment = Mid(vComment, 4)

                    ' vZip is closed and cleared first so that a non-numeric code page falls
                    ' through to the OEM code page of the current culture.
                    vZip.Dispose()
                    vZip = Nothing
                    If Integer.TryParse(vComment, vCodePage) Then
                        vZip = New Ionic.Zip.ZipFile(FileName, System.Text.Encoding.GetEncoding(vCodePage))
                    End If
                    If vZip Is Nothing Then
                        vZip = New Ionic.Zip.ZipFile(FileName, System.Text.Encoding.GetEncoding(vTextInfo.OEMCodePage))
                    End If
                Else
                    vZip = New Ionic.Zip.ZipFile(FileName, System.Text.Encoding.Default)
                End If
            Else
                vZip = New Ionic.Zip.ZipFile(FileName, System.Text.Encoding.Default)
            End If

            ' The temp folder sits beside the archive, for example "D:\Imp\a.zip" gives
            ' "D:\Imp\ZipTmp" followed by the current date and time digits with any '/', ':', '.'
            ' or '-' removed.
            vTempLocation = Left$(FileName, InStrRev(FileName, "\")) & "ZipTmp" & Replace(Replace(Replace(Replace(Vb6Format(Now(), "YYYYMMDDHHMMSS"), "/", ""), ":", ""), ".", ""), "-", "")

            'Set the flag, because we zipped the files
            vZipImport = True

            'Extract to temp
            vZip.CaseSensitiveRetrieval = False

            'Every entry must resolve to a location inside the temp folder
            Dim vBaseDir As String = ""
            Dim vEntriesInside As Boolean = True
            ' The base path ends in exactly one separator so that StartsWith cannot accept a
            ' sibling folder such as "ZipTmp<digits>x". An entry like "..\x.xml" resolves to the
            ' parent folder, fails the test, and the whole archive is rejected before anything is
            ' extracted.
            vBaseDir = Path.GetFullPath(vTempLocation).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
            If vBaseDir = "" Then vEntriesInside = False
            For Each vEntry As Ionic.Zip.ZipEntry In vZip.Entries
                Dim vEntryInside As Boolean = False
                vEntryInside = Path.GetFullPath(Path.Combine(vBaseDir, vEntry.FileName)).StartsWith(vBaseDir, StringComparison.OrdinalIgnoreCase)
                If Not vEntryInside Then vEntriesInside = False
            Next
            If Not vEntriesInside Then
                me_Callback.MsgBox(0, SStr(safStrings.msg_InvalidZipFile), SAFMsgBoxStyle.safbsCritical, "", "")
                GoTo ImportExit
            End If

            vZip.ExtractAll(vTempLocation, ExtractExistingFileAction.OverwriteSilently)

            ' Dir$ returns the first .xml file found, and that file must have a companion folder
            ' named after it plus ".files". For example, "orders.xml" needs "orders.xml.files",
            ' the same folder ADOMaster.FilePath points to below.
            If Dir$(vTempLocation & "\*.xml") <> "" Then

                If Directory.Exists(vTempLocation & "\" & Dir$(vTempLocation & "\*.xml") & ".files") Then
                    FileName = vTempLocation & "\" & Dir$(vTempLocation & "\*.xml")
                Else
                    me_Callback.MsgBox(0, SStr(safStrings.msg_InvalidZipFile), SAFMsgBoxStyle.safbsCritical, "", "")
                    GoTo ImportExit
                End If
            Else
                me_Callback.MsgBox(0, SStr(safStrings.msg_InvalidZipFile), SAFMsgBoxStyle.safbsCritical, "", "")
                GoTo ImportExit
            End If

        End If


        ' Restores normal error trapping after the zip block, so load and import failures now jump
        ' to ImportDataErr.
        On Error GoTo ImportDataErr

        g_ADOMaster = New ADOMaster

        If InStr(FileName, "\") > 0 Then
            ' MasterPath keeps the trailing backslash, for example "D:\Imp\" for
            ' "D:\Imp\orders.xml".
            g_ADOMaster.MasterPath = Left$(FileName, InStrRev(FileName, "\"))
        End If
        g_ADOMaster.FilePath = FileName & ".files"

        ' Load failures jump to ImportDataErr, which shows Err.Description, else g_ErrDescription,
        ' else the generic import error text.
        If g_ADOMaster.XMLLoad(FileName) = False Then
            GoTo ImportDataErr
        End If


        'Transform everything read into ADO Recordsets

        If g_ADOMaster.LoadADOSet = False Then
            GoTo ImportDataErr
        End If

        'see if the setting for new or existing Lot record was made
        If g_ReverseDocImport Then
            ' The user option defaults to 0, so reverse imports reuse existing Lot records unless
            ' the user has turned this on.
            g_NewLotRecord = CBool(me_SAFConnect.GetUserOption(0, "PDReceiptD", "NewLotRecord", 0, False))

            g_DictDRStockReserve = New Dictionary(Of String, String)
        End If

        ' With no proxies, Count - 1 is -1 and ReDim gives an empty array, so the loop simply does
        ' not run. Walking a copy means the loop never enumerates the live dictionary while
        ' GetADOProxy calls run inside it.
        ReDim vADOProxies(g_ADOProxies.Count - 1)

        g_ADOProxies.Values.CopyTo(vADOProxies, 0)
        ''Start reading info into any file
        For Each vADOProxy In vADOProxies

            me_ADOProxy = vADOProxy

            'Call the importer with the file selection
            'Select the file type we will read...

            If me_ADOProxy.Master Then


                'Check if Shortcut Master file is used with Shortcut importer
                If (Me.Mode = "SAFShortcut" AndAlso me_ADOProxy.SAFType <> "SAFShortcut") Then

                    ' vHasErrors makes ImportError show nothing further, so this message is the
                    ' only feedback.
                    me_Callback.MsgBox(1, SStr(safStrings.msg_InvalidShortcutMasterFile), SAFMsgBoxStyle.safbsCritical, "", "")

                    vHasErrors = True

                    GoTo ImportError
                End If
                'Notify that we are about to start a file
                'Will reset the progress bar, and set the activity
                If Not me_Callback Is Nothing Then
                    me_Callback.Notify(SAFPluginTypeEnum.safPluginImportExport, enuSAFNotifies.safNotifySetAction, " ", Nothing)
                    me_Callback.Notify(SAFPluginTypeEnum.safPluginImportExport, enuSAFNotifies.safNotifySetProgress, "", 15)
                    me_Callback.Notify(SAFPluginTypeEnum.safPluginImportExport, enuSAFNotifies.safNotifySetTotal, "", 1)
                End If

                'Setup vObjAttr

                If Not g_ReverseDocImport Then
                    ' CBool's True is stored as -1 in this Integer, so Not vObjAttr below is 0
                    ' (False) when the attribute is set and -1 (True) when it is not.
                    vObjAttr = CBool(g_SAFServer.Attributes(SAFServerAttributeEnum.saaRecOnly))
                Else
                    vObjAttr = CBool(g_SAFServer.Attributes(SAFServerAttributeEnum.saaCanWriteData))
                End If

                'Secondly set the license check (if necessary)
                If Not vObjAttr AndAlso Not CBool(g_SAFServer.Attributes(SAFServerAttributeEnum.saaProgram)) Then

                    Select Case me_ADOProxy.SAFType

                        Case "GDocument",
                          "SDOrder",
                          "SDConsignmD",
                          "SDExpenseD",
                          "SDInvoice",
                          "PDOrder",
                          "DDOrder",
                          "PDReceiptD",
                          "PDInvoice",
                          "DDCostInvD",
                          "DDProduction",
                          "DDMovement",
                          "VDBank",
                          "VDCash",
                          "VDBalanceDoc",
                          "BDBookingO"

                            ' Clearing first leaves Err carrying only the custom description,
                            ' which ImportDataErr then reads and shows.
                            Err.Clear()

                            Err.Description = g_SAFServer.Translate("Err_ImportNotAllowed", SAFLanguageEnum.safDefaultLang, SAFLanguageEnum.safUILanguage)

                            GoTo ImportDataErr

                    End Select

                End If

                ' Select Case follows Option Compare Text, so "all" matches "All". A missing or
                ' unrecognized setting falls to im_MissingNewer.
                Select Case ParamsValue(me_Properties, me_ADOProxy.SAFType, "Import")
                    Case "All"
                        vImportMode = ADOProxy.ImportModes.im_All
                    Case "Existing"
                        vImportMode = ADOProxy.ImportModes.im_Existing
                    Case "Newer"
                        vImportMode = ADOProxy.ImportModes.im_Newer
                    Case "Same"
                        vImportMode = ADOProxy.ImportModes.im_Same
                    Case "Older"
                        vImportMode = ADOProxy.ImportModes.im_Older
                    Case "Missing"
                        vImportMode = ADOProxy.ImportModes.im_Missing
                    Case Else
                        vImportMode = ADOProxy.ImportModes.im_MissingNewer
                End Select

                ' Payroll types, whose SAFType starts with "W", need these reference tables first.
                ' Each is imported in full, limited to rows with a non-empty DXCode. A failure
                ' only adds a line to g_ImpMessages and does not stop the run.
                If Left$(me_ADOProxy.SAFType, 1) = "W" Then
                    'Check Payroll Periods
                    vProxy = GetADOProxy("BRPeriod")
                    'Import a recordset
                    '(DXCode<>'')
                    If vProxy.ImportRSet("", ADOProxy.ImportModes.im_All, Nothing, "DXCode<>''", True) <> ADOProxy.ADOProxyErrors.apeNoError Then
                        g_ImpMessages = g_ImpMessages & " - BRPeriod - " & gImpRecError & vbCrLf
                    End If
                    vProxy = Nothing
                    'Check Formula Factors
                    vProxy = GetADOProxy("WRFormula")
                    'Import a recordset
                    If vProxy.ImportRSet("", ADOProxy.ImportModes.im_All, Nothing, "DXCode<>''", True) <> ADOProxy.ADOProxyErrors.apeNoError Then
                        g_ImpMessages = g_ImpMessages & " - WRFormula - " & gImpRecError & vbCrLf
                    End If
                    vProxy = Nothing
                    'Check Holidays
                    vProxy = GetADOProxy("WRHoliday")
                    'Import a recordset
                    If vProxy.ImportRSet("", ADOProxy.ImportModes.im_All, Nothing, "DXCode<>''", True) <> ADOProxy.ADOProxyErrors.apeNoError Then
                        g_ImpMessages = g_ImpMessages & " - WRHoliday - " & gImpRecError & vbCrLf
                    End If
                    vProxy = Nothing
                    'Check WhtAssetQueVal
                    vProxy = GetADOProxy("WQList")
                    'Import a recordset
                    If vProxy.ImportRSet("", ADOProxy.ImportModes.im_All, Nothing, "DXCode<>''", True) <> ADOProxy.ADOProxyErrors.apeNoError Then
                        g_ImpMessages = g_ImpMessages & " - WQList - " & gImpRecError & vbCrLf
                    End If
                    vProxy = Nothing
                End If

                'Check GL Account Category for BQStatement and BQBudget
                ' ****************************************************************
                ' BRAccountCat records must be imported before
                ' BQStatement or BQBudget import, since they refer to BRAccountCat.
                ' ****************************************************************

                If (me_ADOProxy.SAFType = "BQStatement") OrElse (me_ADOProxy.SAFType = "BQBudget") Then
                    'Check GL Account Categories
                    vProxy = GetADOProxy("BRAccountCat")
                    ' The categories are imported only when ScanExisting returns True, and then
                    ' only rows whose _ID is 0.
                    If vProxy.ScanExisting("BRAccountCat", True) Then
                        'Import a recordset
                        If vProxy.ImportRSet("", ADOProxy.ImportModes.im_All, Nothing, "_ID=0", True) <> ADOProxy.ADOProxyErrors.apeNoError Then
                            g_ImpMessages = g_ImpMessages & " - BRAccountCat - " & gImpRecError & vbCrLf
                        End If
                    End If
                    vProxy = Nothing
                End If

                'Import the file

                Select Case me_ADOProxy.ImportRSet("", vImportMode, me_Callback, "", Not CBool(ParamsValue(me_Properties, "NoUI")), True, False, False, Mode)
                    Case ADOProxy.ADOProxyErrors.apeNoError
                    Case ADOProxy.ADOProxyErrors.apeUserAbort
                        vHasErrors = True
                        GoTo ImportError
                    Case Else
                        GoTo ImportDataErr
                End Select

                ' WRPayHoldback is loaded after the payroll document itself, with the same DXCode
                ' filter as the tables loaded before it.
                If Left$(me_ADOProxy.SAFType, 1) = "W" Then
                    vProxy = GetADOProxy("WRPayHoldback")
                    'Import a recordset
                    If vProxy.ImportRSet("", ADOProxy.ImportModes.im_All, Nothing, "DXCode<>''", True, , , True) <> ADOProxy.ADOProxyErrors.apeNoError Then
                        g_ImpMessages = g_ImpMessages & " - WRPayHoldback - " & gImpRecError & vbCrLf
                    End If
                    vProxy = Nothing
                End If

            End If

        Next
        'See if there was any error ...
        'If any warning was thrown ...
        If Trim(g_ImpMessages) = "" Then
            ' Any collected warning leaves the return value as Nothing even though the import
            ' finished.
            ISAFImportExportNET_ImportData = True
        End If
        ' Skips the error display on the normal path.
        GoTo ImportError

ImportDataErr:

        vErrorDescription = Err.Description
        If vErrorDescription = "" And g_ErrDescription = "" Then
            vErrorDescription = SStr(safStrings.msg_ImpError)
        ElseIf vErrorDescription = "" Then
            vErrorDescription = g_ErrDescription
        End If

        If Not me_Callback Is Nothing Then
            me_Callback.Notify(SAFPluginTypeEnum.safPluginImportExport, enuSAFNotifies.safNotifySetAction, " ", Nothing)
            me_Callback.MsgBox(SAFPluginTypeEnum.safPluginImportExport, vErrorDescription, SAFMsgBoxStyle.safbsCritical, "", "")
        End If
        ' Cleared so that a stale description cannot reappear in a later run.
        g_ErrDescription = ""

ImportError:

        On Error Resume Next

        ' An error already shown or a user abort needs no further message, so this branch is
        ' intentionally empty.
        If (Trim$(vErrorDescription) <> "" Or vHasErrors) Then

        ElseIf (Trim$(g_ImpMessages) <> "") Then

            If Not me_Callback Is Nothing Then

                me_Callback.Notify(SAFPluginTypeEnum.safPluginImportExport, enuSAFNotifies.safNotifySetAction, " ", Nothing)
                me_Callback.Notify(SAFPluginTypeEnum.safPluginImportExport, 0, "", Nothing)

            End If

            ' Without UI, warnings are appended to the configured log file with a date and time
            ' header; if no log file is set, they are dropped.
            If ParamsValue(me_Properties, "NoUI") Then

                If Convert.ToString(ParamsValue(me_Properties, "General", "LogFile")) <> "" Then
                    vErrorLog = New StreamWriter(Convert.ToString(ParamsValue(me_Properties, "General", "LogFile")), True)
                    vErrorLog.Write(vbCrLf & "****** Errors " & Today() & " " & TimeOfDay() & " ******" & vbCrLf & g_ImpMessages)
                    vErrorLog.Close()
                End If

            Else

                Dim vMessages As frmImpMessages

                vMessages = New frmImpMessages

                vMessages.Messages = g_ImpMessages
                vMessages.ShowDialog()
                vMessages.Dispose()
                vMessages = Nothing

            End If

        Else

            'Notify with the success message

            If Not me_Callback Is Nothing Then
                me_Callback.Notify(SAFPluginTypeEnum.safPluginImportExport, enuSAFNotifies.safNotifySetAction, " ", Nothing)
                me_Callback.MsgBox(SAFPluginTypeEnum.safPluginImportExport, SStr(safStrings.msg_ImpSuccess), SAFMsgBoxStyle.safbsInformation, "", "")
            End If

        End If

        ' Reset here because ImportData starts by adding to it, not by clearing it.
        g_ImpMessages = ""


ImportExit:

        On Error Resume Next

        ' vZipImport is set only after the archive was opened, so this deletion happens only for zip
        ' imports.
        If vZipImport = True Then
            ' Points the Dir search state away from the temp folder before that folder and its
            ' contents are deleted.
            Call Dir("c:\")
            Call Directory.Delete(vTempLocation, True)
        End If


        g_DictDRStockReserve = Nothing

        'Clean up
        Me.me_ADOProxy = Nothing

        g_SAFServer = Nothing

        ' Each proxy is destroyed before the dictionary is released, so no proxy outlives the run.
        For Each vProxy In g_ADOProxies.Values
            vProxy.Destroy()
        Next

        g_ADOProxies.Clear()
        g_ADOProxies = Nothing
        g_ADOConn = Nothing
        g_Exclusions = Nothing
        g_ADOMaster = Nothing
        ' Closes the archive file.
        vZip.Dispose()
        vZip = Nothing
        Err.Clear()

    End Function

    ''' <summary>
    ''' Passes each Advance of the current proxy on to the host; Cancel becomes True when the host's
    ''' Notify returns False, which lets the user stop the import.
    ''' </summary>
    Private Sub me_ADOProxy_Advance(ByRef Cancel As Boolean) Handles me_ADOProxy.Advance

        If Not Me.me_Callback Is Nothing Then
            Cancel = Not Me.me_Callback.Notify(SAFPluginTypeEnum.safPluginImportExport, enuSAFNotifies.safNotifyAdvance, "", Nothing)
        End If

    End Sub

    ''' <summary>
    ''' Runs from both constructors after Mode is known. REV mode requires the write-data license,
    ''' and other modes drop that requirement. Setting Mode later does not rerun this.
    ''' </summary>
    Private Sub Init()
        me_Properties = CreateParams()

        If Me.Mode = "REV" Then
            ParamsValue(me_Properties, "NeedLicense") = SAFServerAttributeEnum.saaCanWriteData
        Else
            If me_Properties.Exists("NeedLicense") Then
                me_Properties.Remove("NeedLicense")
            End If
        End If

    End Sub

    ''' <summary>
    ''' Mode is assigned before Init, so Init sees the right direction when it sets the license
    ''' parameter.
    ''' </summary>
    Public Sub New(ByVal Mode As String)
        Me.Mode = Mode
        Init()
    End Sub

    ''' <summary>
    ''' Leaves Mode as Nothing, which compares equal to "" and so never matches "REV".
    ''' </summary>
    Public Sub New()
        Init()
    End Sub

    Private Sub Class_Terminate()

        me_Properties = Nothing

    End Sub

    'Export the data....
    Public Function ExportData(ByVal SAFObject As SAFTypeLibNET.ISAFObject, ByVal Selection As Object, ByVal FileName As String) As Object Implements ISAFImportExportNET.ExportData
        'Do nothing...
        ExportData = Nothing
    End Function

    ''' <summary>
    ''' Offers no options dialog and always reports False.
    ''' </summary>
    Public Function SetOptions(ByVal SAFObject As SAFTypeLibNET.ISAFObject, ByVal Selection As Object) As Boolean Implements ISAFImportExportNET.SetOptions
        Return False
    End Function

    Public Property IsNETPlugin As Boolean Implements ISAFImportExportNET.IsNETPlugin

End Class
