' Stand-in for the host's script library Mellaria.SAF.ScriptProxy, which cannot be had here.
' Written from the plug-in's callers (frmImpMessages, XMLImport, ADOProxy.ImportRecord, mdlGlobal): a save-file
' dialog over WinForms' SaveFileDialog, and the script engine proxy, whose engine is not rebuilt.
Namespace Mellaria.SAF.ScriptProxy

    ''' <summary>Asks for a file to save to; fileName is the chosen file, or "" when cancelled.</summary>
    Public Class clsFileDialog
        Private mFileName As String = ""

        Public Property ShowReadOnly As Boolean
        Public Property Filter As String = ""

        Public ReadOnly Property fileName As String
            Get
                Return mFileName
            End Get
        End Property

        Public Sub ShowSave(owner As Form)
            Using dlg As New SaveFileDialog()
                dlg.Filter = Filter
                ' The caller appends to the file, so an existing file is not a reason to ask.
                dlg.OverwritePrompt = False
                mFileName = If(dlg.ShowDialog(owner) = DialogResult.OK, dlg.FileName, "")
            End Using
        End Sub
    End Class

    ''' <summary>
    ''' The host's script engine proxy, which the host hands in as the SBEProxy property. The engine
    ''' is not rebuilt: commands are accepted and do nothing.
    ''' </summary>
    Public Class SAFSBEproxy
        Public Sub CmdExecute(cmd As String, id As Object, flag As Boolean)
        End Sub
    End Class

End Namespace
