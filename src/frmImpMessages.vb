' Shows import error messages and lets the user append them to a text file: the save handler asks
' for a file name, and only if one was chosen appends a header stamped with today's date and time
' followed by the message text.
Option Compare Text
Imports ADODB
Imports Mellaria.SAF.ScriptProxy
Friend Class frmImpMessages
	Inherits SAFCompNET.frmImpMessagesBase
	
	Private Sub cmdSaveToFile_ClickEvent(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdSaveToFile.Click
        On Error GoTo cmdSaveToFile_Click_Error
        Dim FileDialog1 As New clsFileDialog

        FileDialog1.ShowReadOnly = False

        FileDialog1.Filter = "Text documents (*.txt)|*.txt"

        FileDialog1.ShowSave(Me)


        If (FileDialog1.fileName <> "") Then
            ' The True argument appends, so earlier runs saved to the same file are kept above the
            ' new block.
            Dim sw As New System.IO.StreamWriter(FileDialog1.fileName, True)
            sw.Write("" + Chr(13) + Chr(10) + "****** Errors " + CStr(Today) + " " + CStr(TimeOfDay) + " ******" + Chr(13) + Chr(10) + txtMessages.Text)
            sw.Close()
        End If

        
        On Error GoTo 0
        Exit Sub


' Any failure, such as a file that cannot be opened, ends the handler here with nothing written
' and no message shown.
cmdSaveToFile_Click_Error: 
	End Sub

	
	Private Sub frmImpMessages_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
		Me.Text = UIStrings.SStr(UIStrings.safStrings.msg_ImpRecError)
		cmdOK.Text = UIStrings.SStr(UIStrings.safStrings.str_cmdClose)
		cmdSaveToFile.Text = UIStrings.SStr(UIStrings.safStrings.str_cmdSaveToFile)
	End Sub
End Class
