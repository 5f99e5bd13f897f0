Imports Mellaria.SAF.SAFHost
Imports Mellaria.SAF.SAFPluginNET
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' What the host does around a test: a temporary folder with databases made from the sample
''' script, the plug-in created through ISAFPluginNET, Windows paths, and a callback that records
''' what the plug-in says and answers its yes/no questions.
''' </summary>
Public Class TestHost
    Implements IDisposable

    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "saftest-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Plugin As ISAFPluginNET = New DefaultPlugin()
    Public ReadOnly Callback As New RecordingCallback()
    Private ReadOnly mServers As New List(Of SAFServer)

    Public Sub New()
        Directory.CreateDirectory(Folder)
    End Sub

    ''' <summary>A database of the host stand-in, made from the sample script on first use.</summary>
    Public Function Server(name As String) As SAFServer
        Dim s As New SAFServer(Path.Combine(Folder, name & ".db"))
        mServers.Add(s)
        Return s
    End Function

    ''' <summary>A path in the test folder with "\" separators, as the host hands them on.</summary>
    Public Function WinPath(ParamArray parts As String()) As String
        Return Path.Combine({Folder}.Concat(parts).ToArray()).Replace("/"c, "\"c)
    End Function

    ''' <summary>A module created by name, with the callback and the given KEY=VALUE properties.</summary>
    Public Function Create(name As String, ParamArray properties As String()) As ISAFImportExportNET
        Dim m = Plugin.CreatePlugin(name)
        m.Callback = Callback
        For Each p In properties
            Dim key = p.Substring(0, p.IndexOf("="c)), value = p.Substring(p.IndexOf("="c) + 1)
            Dim dot = key.IndexOf("."c)
            If dot < 0 Then
                ParamsValue(m.Properties, key) = value
            Else
                ParamsValue(m.Properties, key.Substring(0, dot), key.Substring(dot + 1)) = value
            End If
        Next
        Return m
    End Function

    ''' <summary>Exports the records of a type, chosen by IDs, as the host's current list.</summary>
    Public Function Export(server As ISAFServer, moduleName As String, safType As String, ids As Integer(), file As String, ParamArray properties As String()) As ISAFImportExportNET
        Dim m = Create(moduleName, properties)
        Dim records = server.InitObject(safType, "", "", "", SAFRecordSetType.srOpen)
        m.SetOptions(records, ids)
        m.ExportData(records, ids, file)
        Return m
    End Function

    Public Function Import(server As ISAFServer, moduleName As String, file As String, ParamArray properties As String()) As Object
        Return Create(moduleName, properties).ImportData(server.SAFConnect, file)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each s In mServers
            s.Dispose()
        Next
        Directory.Delete(Folder, True)
    End Sub
End Class

''' <summary>Records notifications and messages; answers yes/no questions with Answer.</summary>
Public Class RecordingCallback
    Implements ISAFCallback

    Public ReadOnly Messages As New List(Of String)
    Public Answer As Integer = safYes

    Public Function Notify(Sender As Integer, Code As enuSAFNotifies, Optional Text As String = "", Optional Value As Object = Nothing) As Boolean Implements ISAFCallback.Notify
        Return True
    End Function

    Public Function MsgBox(Sender As Integer, Prompt As String, Style As Integer, Title As String, HelpFile As String, Optional Context As Integer = 0) As Integer Implements ISAFCallback.MsgBox
        Messages.Add(Prompt)
        Return If((Style And safYesNo) = safYesNo, Answer, safYes)
    End Function
End Class
