<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmImpMessages
    Inherits SAFCompNET.frmImpMessagesBase

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
        If Disposing Then
            If Not components Is Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(Disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.cmdSaveToFile = New Mellaria.SAF.SAFCompNET.SAFIButton()
        Me.SuspendLayout()
        '
        'txtMessages
        '
        Me.txtMessages.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.txtMessages.Size = New System.Drawing.Size(879, 292)
        '
        'cmdOK
        '
        Me.cmdOK.Location = New System.Drawing.Point(808, 314)
        Me.cmdOK.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.cmdOK.Size = New System.Drawing.Size(86, 26)
        '
        'cmdSaveToFile
        '
        Me.cmdSaveToFile.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdSaveToFile.BackColor = System.Drawing.SystemColors.Control
        Me.cmdSaveToFile.Location = New System.Drawing.Point(716, 314)
        Me.cmdSaveToFile.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.cmdSaveToFile.Name = "cmdSaveToFile"
        Me.cmdSaveToFile.Size = New System.Drawing.Size(86, 26)
        Me.cmdSaveToFile.TabIndex = 2
        Me.cmdSaveToFile.Text = "cmdSaveToFile"
        Me.cmdSaveToFile.UseVisualStyleBackColor = True
        '
        'frmImpMessages
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(906, 347)
        Me.Controls.Add(Me.cmdSaveToFile)
        Me.Location = New System.Drawing.Point(0, 0)
        Me.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.MinimumSize = New System.Drawing.Size(924, 346)
        Me.Name = "frmImpMessages"
        Me.Text = "Form1"
        Me.Controls.SetChildIndex(Me.cmdSaveToFile, 0)
        Me.Controls.SetChildIndex(Me.txtMessages, 0)
        Me.Controls.SetChildIndex(Me.cmdOK, 0)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Public WithEvents cmdSaveToFile As SAFCompNET.SAFIButton
        
End Class
