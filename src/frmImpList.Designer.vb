<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Class frmImpList
#Region "Windows Form Designer generated code "
	<System.Diagnostics.DebuggerNonUserCode()> Public Sub New()
		MyBase.New()
		'This call is required by the Windows Form Designer.
		InitializeComponent()
		Form_Initialize()
	End Sub
	'Form overrides dispose to clean up the component list.
	<System.Diagnostics.DebuggerNonUserCode()> Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
		If Disposing Then
			If Not components Is Nothing Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(Disposing)
	End Sub
	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer
	Public ToolTip1 As System.Windows.Forms.ToolTip
	Public WithEvents chkUpdateDoc As System.Windows.Forms.CheckBox
	Public WithEvents chkOlder As System.Windows.Forms.CheckBox
	Public WithEvents chkSame As System.Windows.Forms.CheckBox
	Public WithEvents chkNewer As System.Windows.Forms.CheckBox
	Public WithEvents fraDocSelOptions As System.Windows.Forms.GroupBox
	Public WithEvents optSelAll As System.Windows.Forms.RadioButton
	Public WithEvents optSelExisting As System.Windows.Forms.RadioButton
	Public WithEvents optSelMissing As System.Windows.Forms.RadioButton
	Public WithEvents optSelCustom As System.Windows.Forms.RadioButton
	Public WithEvents fraSelOptions As System.Windows.Forms.GroupBox
	Public WithEvents cmdCancel As System.Windows.Forms.Button
	Public WithEvents cmdOK As System.Windows.Forms.Button
	Public WithEvents lvwImpList As System.Windows.Forms.ListView
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Me.components = New System.ComponentModel.Container
		Me.ToolTip1 = New System.Windows.Forms.ToolTip(components)
		Me.chkUpdateDoc = New System.Windows.Forms.CheckBox
		Me.fraDocSelOptions = New System.Windows.Forms.GroupBox
		Me.chkOlder = New System.Windows.Forms.CheckBox
		Me.chkSame = New System.Windows.Forms.CheckBox
		Me.chkNewer = New System.Windows.Forms.CheckBox
		Me.fraSelOptions = New System.Windows.Forms.GroupBox
		Me.optSelAll = New System.Windows.Forms.RadioButton
		Me.optSelExisting = New System.Windows.Forms.RadioButton
		Me.optSelMissing = New System.Windows.Forms.RadioButton
		Me.optSelCustom = New System.Windows.Forms.RadioButton
		Me.cmdCancel = New System.Windows.Forms.Button
		Me.cmdOK = New System.Windows.Forms.Button
		Me.lvwImpList = New System.Windows.Forms.ListView
		Me.fraDocSelOptions.SuspendLayout()
		Me.fraSelOptions.SuspendLayout()
		Me.SuspendLayout()
		'
		'chkUpdateDoc
		'
		Me.chkUpdateDoc.Location = New System.Drawing.Point(11, 329)
		Me.chkUpdateDoc.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
		Me.chkUpdateDoc.Name = "chkUpdateDoc"
		Me.chkUpdateDoc.Size = New System.Drawing.Size(302, 18)
		Me.chkUpdateDoc.TabIndex = 8
		Me.chkUpdateDoc.Text = "chkUpdateDoc"
		Me.chkUpdateDoc.UseVisualStyleBackColor = True
		'
		'fraDocSelOptions
		'
		Me.fraDocSelOptions.Controls.Add(Me.chkOlder)
		Me.fraDocSelOptions.Controls.Add(Me.chkSame)
		Me.fraDocSelOptions.Controls.Add(Me.chkNewer)
		Me.fraDocSelOptions.Location = New System.Drawing.Point(172, 228)
		Me.fraDocSelOptions.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
		Me.fraDocSelOptions.Name = "fraDocSelOptions"
		Me.fraDocSelOptions.Padding = New System.Windows.Forms.Padding(2, 3, 2, 3)
		Me.fraDocSelOptions.Size = New System.Drawing.Size(152, 99)
		Me.fraDocSelOptions.TabIndex = 4
		Me.fraDocSelOptions.TabStop = False
		Me.fraDocSelOptions.Text = "fraDocSelOptions"
		'
		'chkOlder
		'
		Me.chkOlder.Location = New System.Drawing.Point(8, 73)
		Me.chkOlder.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
		Me.chkOlder.Name = "chkOlder"
		Me.chkOlder.Size = New System.Drawing.Size(122, 18)
		Me.chkOlder.TabIndex = 7
		Me.chkOlder.Text = "chkOlder"
		Me.chkOlder.UseVisualStyleBackColor = True
		'
		'chkSame
		'
		Me.chkSame.Location = New System.Drawing.Point(8, 49)
		Me.chkSame.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
		Me.chkSame.Name = "chkSame"
		Me.chkSame.Size = New System.Drawing.Size(122, 18)
		Me.chkSame.TabIndex = 6
		Me.chkSame.Text = "chkSame"
		Me.chkSame.UseVisualStyleBackColor = True
		'
		'chkNewer
		'
		Me.chkNewer.Location = New System.Drawing.Point(8, 25)
		Me.chkNewer.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
		Me.chkNewer.Name = "chkNewer"
		Me.chkNewer.Size = New System.Drawing.Size(122, 18)
		Me.chkNewer.TabIndex = 5
		Me.chkNewer.Text = "chkNewer"
		Me.chkNewer.UseVisualStyleBackColor = True
		'
		'fraSelOptions
		'
		Me.fraSelOptions.Controls.Add(Me.optSelAll)
		Me.fraSelOptions.Controls.Add(Me.optSelExisting)
		Me.fraSelOptions.Controls.Add(Me.optSelMissing)
		Me.fraSelOptions.Controls.Add(Me.optSelCustom)
		Me.fraSelOptions.Location = New System.Drawing.Point(8, 211)
		Me.fraSelOptions.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
		Me.fraSelOptions.Name = "fraSelOptions"
		Me.fraSelOptions.Padding = New System.Windows.Forms.Padding(2, 3, 2, 3)
		Me.fraSelOptions.Size = New System.Drawing.Size(152, 116)
		Me.fraSelOptions.TabIndex = 3
		Me.fraSelOptions.TabStop = False
		'
		'optSelAll
		'
		Me.optSelAll.Location = New System.Drawing.Point(8, 16)
		Me.optSelAll.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
		Me.optSelAll.Name = "optSelAll"
		Me.optSelAll.Size = New System.Drawing.Size(136, 18)
		Me.optSelAll.TabIndex = 11
		Me.optSelAll.Text = "optSelAll"
		Me.optSelAll.UseVisualStyleBackColor = True
		'
		'optSelExisting
		'
		Me.optSelExisting.Location = New System.Drawing.Point(8, 40)
		Me.optSelExisting.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
		Me.optSelExisting.Name = "optSelExisting"
		Me.optSelExisting.Size = New System.Drawing.Size(136, 18)
		Me.optSelExisting.TabIndex = 12
		Me.optSelExisting.Text = "optSelExisting"
		Me.optSelExisting.UseVisualStyleBackColor = True
		'
		'optSelMissing
		'
		Me.optSelMissing.Location = New System.Drawing.Point(8, 65)
		Me.optSelMissing.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
		Me.optSelMissing.Name = "optSelMissing"
		Me.optSelMissing.Size = New System.Drawing.Size(136, 18)
		Me.optSelMissing.TabIndex = 9
		Me.optSelMissing.Text = "optSelMissing"
		Me.optSelMissing.UseVisualStyleBackColor = True
		'
		'optSelCustom
		'
		Me.optSelCustom.Location = New System.Drawing.Point(8, 90)
		Me.optSelCustom.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
		Me.optSelCustom.Name = "optSelCustom"
		Me.optSelCustom.Size = New System.Drawing.Size(136, 18)
		Me.optSelCustom.TabIndex = 10
		Me.optSelCustom.Text = "optSelCustom"
		Me.optSelCustom.UseVisualStyleBackColor = True
		'
		'cmdCancel
		'
		Me.cmdCancel.Location = New System.Drawing.Point(479, 323)
		Me.cmdCancel.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
		Me.cmdCancel.Name = "cmdCancel"
		Me.cmdCancel.Size = New System.Drawing.Size(75, 24)
		Me.cmdCancel.TabIndex = 2
		Me.cmdCancel.Text = "cmdCancel"
		Me.cmdCancel.UseVisualStyleBackColor = True
		'
		'cmdOK
		'
		Me.cmdOK.Location = New System.Drawing.Point(400, 323)
		Me.cmdOK.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
		Me.cmdOK.Name = "cmdOK"
		Me.cmdOK.Size = New System.Drawing.Size(75, 24)
		Me.cmdOK.TabIndex = 1
		Me.cmdOK.Text = "cmdOK"
		Me.cmdOK.UseVisualStyleBackColor = True
		'
		'lvwImpList
		'
		Me.lvwImpList.HideSelection = False
		Me.lvwImpList.Location = New System.Drawing.Point(8, 8)
		Me.lvwImpList.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
		Me.lvwImpList.Name = "lvwImpList"
		Me.lvwImpList.Size = New System.Drawing.Size(546, 198)
		Me.lvwImpList.TabIndex = 0
		Me.lvwImpList.UseCompatibleStateImageBehavior = False
		'
		'frmImpList
		'
		Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.BackColor = System.Drawing.SystemColors.Control
		Me.ClientSize = New System.Drawing.Size(565, 359)
		Me.Controls.Add(Me.chkUpdateDoc)
		Me.Controls.Add(Me.fraDocSelOptions)
		Me.Controls.Add(Me.fraSelOptions)
		Me.Controls.Add(Me.cmdCancel)
		Me.Controls.Add(Me.cmdOK)
		Me.Controls.Add(Me.lvwImpList)
		Me.Cursor = System.Windows.Forms.Cursors.Default
		Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
		Me.Location = New System.Drawing.Point(4, 28)
		Me.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
		Me.MaximizeBox = False
		Me.MinimizeBox = False
		Me.Name = "frmImpList"
		Me.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
		Me.Text = "frmImpList"
		Me.fraDocSelOptions.ResumeLayout(False)
		Me.fraSelOptions.ResumeLayout(False)
		Me.ResumeLayout(False)

	End Sub
#End Region 
End Class
