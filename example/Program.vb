' The host's part, and no more: opens the host stand-in on a database file, loads the plug-in
' through ISAFPluginNET, and runs one of its modules as the host would. See README.md.
'   SAFImpExpExample --db PATH [--lang N] types
'   SAFImpExpExample --db PATH [--lang N] export MODULE SAFTYPE SELECTION FILE [KEY=VALUE...]
'   SAFImpExpExample --db PATH [--lang N] import MODULE FILE [KEY=VALUE...]
' KEY=VALUE sets the module's Properties (Section.Key sets a value in a section); Mode=... sets
' its Mode. SELECTION is an ID, IDs with commas, a filter, or "" for the whole list.
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFPluginNET
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFHost

Module Program

    ''' <summary>The host's callback: prints notifications and messages, asks yes/no on the console.</summary>
    Private Class ConsoleCallback
        Implements ISAFCallback

        Public Function Notify(Sender As Integer, Code As enuSAFNotifies, Optional Text As String = "", Optional Value As Object = Nothing) As Boolean Implements ISAFCallback.Notify
            If Not String.IsNullOrWhiteSpace(Text) Then Console.WriteLine("[notify] " & Text)
            Return True ' False would cancel the running job
        End Function

        Public Function MsgBox(Sender As Integer, Prompt As String, Style As Integer, Title As String, HelpFile As String, Optional Context As Integer = 0) As Integer Implements ISAFCallback.MsgBox
            Console.WriteLine("[message] " & Prompt)
            If (Style And 7) <> safYesNo Then Return 1 ' OK
            Console.Write("(y/n) ")
            Dim answer As String = Console.ReadLine()
            Console.WriteLine()
            Dim a As String = If(answer, "").Trim().ToLowerInvariant()
            Return If(a = "y" OrElse a = "yes", safYes, safNo)
        End Function
    End Class

    <STAThread>
    Function Main(args As String()) As Integer
        Try
            Return Run(args)
        Catch ex As Exception ' what reaches the host from the plug-in or the stand-in
            Console.Error.WriteLine(ex.ToString())
            Return 1
        End Try
    End Function

    Private Function Run(args As String()) As Integer
        Dim db As String = Nothing, lang As SAFLanguageEnum = SAFLanguageEnum.SAFEstLang
        Dim rest As New List(Of String)
        Dim i As Integer = 0
        While i < args.Length
            If args(i) = "--db" AndAlso i + 1 < args.Length Then
                db = args(i + 1) : i += 2
            ElseIf args(i) = "--lang" AndAlso i + 1 < args.Length Then
                lang = CType(CInt(args(i + 1)), SAFLanguageEnum) : i += 2
            Else
                rest.Add(args(i)) : i += 1
            End If
        End While
        If db Is Nothing OrElse rest.Count = 0 Then Return Usage()

        Dim server As ISAFServer = New SAFServer(db)
        Dim plugin As ISAFPluginNET = New Mellaria.SAF.SAFImpExpNET.DefaultPlugin()

        Select Case rest(0)
            Case "types"
                For Each t As IPluginTypeInfoNET In plugin.PluginTypes()
                    Dim descr As String = Nothing
                    t.Description.TryGetValue(If(lang = SAFLanguageEnum.SAFDefaultLang, SAFLanguageEnum.SAFEstLang, lang), descr)
                    Dim kind As String = If(t.PluginType = SAFPluginTypeEnum.PluginExport, "export", If(t.PluginType = SAFPluginTypeEnum.PluginImport, "import", CInt(t.PluginType).ToString()))
                    Console.WriteLine("{0} (replaces {1}), {2}: {3}", t.ClassName, t.ClassToReplace, kind, If(descr, "(no description in language " & CInt(lang) & ")"))
                    Console.WriteLine("    types: " & String.Join(", ", t.SupportedSAFTypes))
                Next
                Return 0

            Case "export"
                If rest.Count < 5 Then Return Usage()
                Dim module1 As ISAFImportExportNET = Create(plugin, rest(1), lang, rest.Skip(5))
                If module1 Is Nothing Then Return 1
                ' The host's current list: the type's records, as a list window opens them.
                Dim list As ISAFObject = server.InitObject(rest(2), "", "", "", SAFRecordSetType.srDynaset)
                If list Is Nothing Then Console.Error.WriteLine("The host has no type " & rest(2)) : Return 1
                Dim selection As Object = ParseSelection(rest(3))
                module1.SetOptions(list, selection)
                Console.WriteLine("File mask: " & Convert.ToString(ParamsValue(module1.Properties, "FileMask")))
                Dim result As Object = module1.ExportData(list, selection, HostPath(rest(4)))
                Console.WriteLine("ExportData returned: " & Convert.ToString(result))
                Return 0

            Case "import"
                If rest.Count < 3 Then Return Usage()
                Dim module1 As ISAFImportExportNET = Create(plugin, rest(1), lang, rest.Skip(3))
                If module1 Is Nothing Then Return 1
                Console.WriteLine("File mask: " & module1.ImportFileMask)
                Dim result As Object = module1.ImportData(server.SAFConnect, HostPath(rest(2)))
                Console.WriteLine("ImportData returned: " & If(result Is Nothing, "Nothing", Convert.ToString(result)))
                Return 0
        End Select
        Return Usage()
    End Function

    ''' <summary>CreatePlugin(name, language), the callback, then KEY=VALUE into Properties or Mode.</summary>
    Private Function Create(plugin As ISAFPluginNET, name As String, lang As SAFLanguageEnum, settings As IEnumerable(Of String)) As ISAFImportExportNET
        Dim m As ISAFImportExportNET = plugin.CreatePlugin(name, lang)
        If m Is Nothing Then Console.Error.WriteLine("No module named " & name) : Return Nothing
        m.Callback = New ConsoleCallback()
        For Each s As String In settings
            Dim eq As Integer = s.IndexOf("="c)
            If eq <= 0 Then Console.Error.WriteLine("Not KEY=VALUE: " & s) : Return Nothing
            Dim key As String = s.Substring(0, eq), value As String = s.Substring(eq + 1)
            Dim dot As Integer = key.IndexOf("."c)
            If key.Equals("Mode", StringComparison.OrdinalIgnoreCase) Then
                m.Mode = value
            ElseIf dot > 0 Then ' General.LogFile: value "LogFile" of section "General"
                Dim v As Object = If(key.Substring(dot + 1).Equals("LogFile", StringComparison.OrdinalIgnoreCase), HostPath(value), value)
                ParamsValue(m.Properties, key.Substring(0, dot), key.Substring(dot + 1)) = v
            Else
                ParamsValue(m.Properties, key) = value
            End If
        Next
        Return m
    End Function

    ''' <summary>"" is no selection, "5" one ID, "5,7" an array of IDs, anything else a filter.</summary>
    Private Function ParseSelection(s As String) As Object
        If s.Trim() = "" Then Return Nothing
        Dim parts As String() = s.Split(","c)
        If parts.All(Function(p) p.Trim() <> "" AndAlso p.Trim().All(AddressOf Char.IsDigit)) Then
            If parts.Length = 1 Then Return CInt(parts(0))
            Return parts.Select(Function(p) CInt(p)).ToArray()
        End If
        Return s
    End Function

    ''' <summary>A full path with backslashes, as the host hands the plug-in file names.</summary>
    Private Function HostPath(p As String) As String
        Return Path.GetFullPath(p).Replace("/"c, "\"c)
    End Function

    Private Function Usage() As Integer
        Console.Error.WriteLine("usage: SAFImpExpExample --db PATH [--lang N] types" & vbLf &
            "       SAFImpExpExample --db PATH [--lang N] export MODULE SAFTYPE SELECTION FILE [KEY=VALUE...]" & vbLf &
            "       SAFImpExpExample --db PATH [--lang N] import MODULE FILE [KEY=VALUE...]")
        Return 2
    End Function

End Module
