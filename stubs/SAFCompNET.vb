' Stand-in for the host's WinForms component library Mellaria.SAF.SAFCompNET, which cannot be had here.
' Written from the plug-in's callers (frmImpList, frmImpOptions, frmImpMessages): real Windows Forms
' classes with only the members that the plug-in uses.
Namespace Mellaria.SAF.SAFCompNET

    ''' <summary>The host's base form of its dialogs: a plain Form.</summary>
    Public Class SAFIForm
        Inherits Form
    End Class

    ''' <summary>The host's button: a plain Button.</summary>
    Public Class SAFIButton
        Inherits Button
    End Class

    ''' <summary>
    ''' A window that shows message text in a read-only, scrolling text box, with a button that closes it.
    ''' The derived form's designer code sizes and places txtMessages and cmdOK, so both are reachable.
    ''' </summary>
    Public Class frmImpMessagesBase
        Inherits Form

        Protected Friend WithEvents txtMessages As TextBox
        Protected Friend WithEvents cmdOK As Button

        Public Sub New()
            txtMessages = New TextBox()
            cmdOK = New Button()
            SuspendLayout()
            With txtMessages
                .Name = "txtMessages"
                .Multiline = True
                .ReadOnly = True
                .BackColor = SystemColors.Window
                .ScrollBars = ScrollBars.Both
                .WordWrap = False
                .Location = New Point(12, 12)
                .Size = New Size(879, 292)
                .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
                .TabIndex = 0
            End With
            With cmdOK
                .Name = "cmdOK"
                .Text = "OK"
                .Location = New Point(808, 314)
                .Size = New Size(86, 26)
                .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
                .TabIndex = 1
            End With
            ClientSize = New Size(906, 347)
            Controls.Add(txtMessages)
            Controls.Add(cmdOK)
            CancelButton = cmdOK
            ResumeLayout(False)
        End Sub

        ''' <summary>The text shown in txtMessages.</summary>
        Public Property Messages As String
            Get
                Return txtMessages.Text
            End Get
            Set(value As String)
                txtMessages.Text = value
                txtMessages.Select(0, 0)
            End Set
        End Property

        Private Sub cmdOK_Click(sender As Object, e As EventArgs) Handles cmdOK.Click
            Close()
        End Sub
    End Class

    ''' <summary>Sorts ListView items by the text of one column (ascending, ignoring case).</summary>
    Public Class ListViewComparer
        Implements IComparer

        Private ReadOnly mColumn As Integer

        Public Sub New(column As Integer)
            mColumn = column
        End Sub

        Public Function Compare(x As Object, y As Object) As Integer Implements IComparer.Compare
            Return String.Compare(ColumnText(x), ColumnText(y), StringComparison.CurrentCultureIgnoreCase)
        End Function

        Private Function ColumnText(item As Object) As String
            Dim lvi As ListViewItem = TryCast(item, ListViewItem)
            If lvi Is Nothing OrElse mColumn < 0 OrElse mColumn >= lvi.SubItems.Count Then Return ""
            Return lvi.SubItems(mColumn).Text
        End Function
    End Class

End Namespace
