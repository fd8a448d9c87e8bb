<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmFind
#Region "Windows Form Designer generated code "
	<System.Diagnostics.DebuggerNonUserCode()> Public Sub New()
		MyBase.New()
		'This call is required by the Windows Form Designer.
		InitializeComponent()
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
	Public WithEvents Label1 As System.Windows.Forms.Label
	Public WithEvents Combo1 As System.Windows.Forms.ComboBox
	Public WithEvents Check1 As System.Windows.Forms.CheckBox
	Public WithEvents Check2 As System.Windows.Forms.CheckBox
	Public WithEvents Frame1 As System.Windows.Forms.GroupBox
	Public WithEvents Option1 As System.Windows.Forms.RadioButton
	Public WithEvents Option2 As System.Windows.Forms.RadioButton
	Public WithEvents Command1 As System.Windows.Forms.Button
	Public WithEvents Command2 As System.Windows.Forms.Button
	Public WithEvents List1 As System.Windows.Forms.ListBox
	Public WithEvents Label4 As System.Windows.Forms.Label
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Me.Label1 = New System.Windows.Forms.Label
		Me.Combo1 = New System.Windows.Forms.ComboBox
		Me.Check1 = New System.Windows.Forms.CheckBox
		Me.Check2 = New System.Windows.Forms.CheckBox
		Me.Frame1 = New System.Windows.Forms.GroupBox
		Me.Option1 = New System.Windows.Forms.RadioButton
		Me.Option2 = New System.Windows.Forms.RadioButton
		Me.Command1 = New System.Windows.Forms.Button
		Me.Command2 = New System.Windows.Forms.Button
		Me.List1 = New System.Windows.Forms.ListBox
		Me.Label4 = New System.Windows.Forms.Label
		Me.Frame1.SuspendLayout()
		Me.SuspendLayout()
		'
		'Label1
		'
		Me.Label1.AutoSize = True
		Me.Label1.Location = New System.Drawing.Point(8, 12)
		Me.Label1.Name = "Label1"
		Me.Label1.Size = New System.Drawing.Size(56, 13)
		Me.Label1.TabIndex = 0
		Me.Label1.Text = "Find what:"
		'
		'Combo1
		'
		Me.Combo1.Location = New System.Drawing.Point(72, 8)
		Me.Combo1.Name = "Combo1"
		Me.Combo1.Size = New System.Drawing.Size(232, 21)
		Me.Combo1.TabIndex = 1
		'
		'Check1
		'
		Me.Check1.AutoSize = True
		Me.Check1.Location = New System.Drawing.Point(8, 40)
		Me.Check1.Name = "Check1"
		Me.Check1.Size = New System.Drawing.Size(82, 17)
		Me.Check1.TabIndex = 2
		Me.Check1.Text = "Match case"
		'
		'Check2
		'
		Me.Check2.AutoSize = True
		Me.Check2.Location = New System.Drawing.Point(8, 62)
		Me.Check2.Name = "Check2"
		Me.Check2.Size = New System.Drawing.Size(108, 17)
		Me.Check2.TabIndex = 3
		Me.Check2.Text = "List all matches"
		'
		'Frame1
		'
		Me.Frame1.Controls.Add(Me.Option1)
		Me.Frame1.Controls.Add(Me.Option2)
		Me.Frame1.Location = New System.Drawing.Point(136, 34)
		Me.Frame1.Name = "Frame1"
		Me.Frame1.Size = New System.Drawing.Size(168, 46)
		Me.Frame1.TabIndex = 4
		Me.Frame1.TabStop = False
		Me.Frame1.Text = "Direction"
		'
		'Option1
		'
		Me.Option1.AutoSize = True
		Me.Option1.Location = New System.Drawing.Point(12, 19)
		Me.Option1.Name = "Option1"
		Me.Option1.Size = New System.Drawing.Size(39, 17)
		Me.Option1.TabIndex = 0
		Me.Option1.Text = "Up"
		'
		'Option2
		'
		Me.Option2.AutoSize = True
		Me.Option2.Checked = True
		Me.Option2.Location = New System.Drawing.Point(84, 19)
		Me.Option2.Name = "Option2"
		Me.Option2.Size = New System.Drawing.Size(53, 17)
		Me.Option2.TabIndex = 1
		Me.Option2.TabStop = True
		Me.Option2.Text = "Down"
		'
		'Command1
		'
		Me.Command1.Location = New System.Drawing.Point(312, 7)
		Me.Command1.Name = "Command1"
		Me.Command1.Size = New System.Drawing.Size(80, 23)
		Me.Command1.TabIndex = 5
		Me.Command1.Text = "&Find Next"
		'
		'Command2
		'
		Me.Command2.DialogResult = System.Windows.Forms.DialogResult.Cancel
		Me.Command2.Location = New System.Drawing.Point(312, 36)
		Me.Command2.Name = "Command2"
		Me.Command2.Size = New System.Drawing.Size(80, 23)
		Me.Command2.TabIndex = 6
		Me.Command2.Text = "Close"
		'
		'List1
		'
		Me.List1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
			Or System.Windows.Forms.AnchorStyles.Left) _
			Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.List1.Location = New System.Drawing.Point(8, 88)
		Me.List1.Name = "List1"
		Me.List1.Size = New System.Drawing.Size(384, 134)
		Me.List1.TabIndex = 7
		'
		'Label4
		'
		Me.Label4.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
		Me.Label4.AutoSize = True
		Me.Label4.Location = New System.Drawing.Point(8, 228)
		Me.Label4.Name = "Label4"
		Me.Label4.Size = New System.Drawing.Size(120, 13)
		Me.Label4.TabIndex = 8
		Me.Label4.Text = "Total Items Found:   0"
		'
		'frmFind
		'
		Me.AcceptButton = Me.Command1
		Me.CancelButton = Me.Command2
		Me.ClientSize = New System.Drawing.Size(400, 248)
		Me.Controls.Add(Me.Label1)
		Me.Controls.Add(Me.Combo1)
		Me.Controls.Add(Me.Check1)
		Me.Controls.Add(Me.Check2)
		Me.Controls.Add(Me.Frame1)
		Me.Controls.Add(Me.Command1)
		Me.Controls.Add(Me.Command2)
		Me.Controls.Add(Me.List1)
		Me.Controls.Add(Me.Label4)
		Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow
		Me.MinimumSize = New System.Drawing.Size(416, 200)
		Me.Name = "frmFind"
		Me.ShowInTaskbar = False
		Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
		Me.Text = "Find"
		Me.Frame1.ResumeLayout(False)
		Me.Frame1.PerformLayout()
		Me.ResumeLayout(False)
		Me.PerformLayout()
	End Sub
#End Region
End Class
