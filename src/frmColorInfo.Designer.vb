<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmColorInfo
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.txPxlBlack = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.txPxlYellow = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.txPxlMagenta = New System.Windows.Forms.TextBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.txPxlCyan = New System.Windows.Forms.TextBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.txPxlExample = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.txPxlBlue = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.txPxlGreen = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txPxlRed = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.txTestBlack = New System.Windows.Forms.TextBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.txTestYellow = New System.Windows.Forms.TextBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.txTestMagenta = New System.Windows.Forms.TextBox()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.txTestCyan = New System.Windows.Forms.TextBox()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.txTestExample = New System.Windows.Forms.TextBox()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.txTestBlue = New System.Windows.Forms.TextBox()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.txTestGreen = New System.Windows.Forms.TextBox()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.txTestRed = New System.Windows.Forms.TextBox()
        Me.Label16 = New System.Windows.Forms.Label()
        Me.tmrColorUpdater = New System.Windows.Forms.Timer(Me.components)
        Me.TextBox2 = New System.Windows.Forms.TextBox()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.txPxlBlack)
        Me.GroupBox1.Controls.Add(Me.Label5)
        Me.GroupBox1.Controls.Add(Me.txPxlYellow)
        Me.GroupBox1.Controls.Add(Me.Label6)
        Me.GroupBox1.Controls.Add(Me.txPxlMagenta)
        Me.GroupBox1.Controls.Add(Me.Label7)
        Me.GroupBox1.Controls.Add(Me.txPxlCyan)
        Me.GroupBox1.Controls.Add(Me.Label8)
        Me.GroupBox1.Controls.Add(Me.txPxlExample)
        Me.GroupBox1.Controls.Add(Me.Label4)
        Me.GroupBox1.Controls.Add(Me.txPxlBlue)
        Me.GroupBox1.Controls.Add(Me.Label3)
        Me.GroupBox1.Controls.Add(Me.txPxlGreen)
        Me.GroupBox1.Controls.Add(Me.Label2)
        Me.GroupBox1.Controls.Add(Me.txPxlRed)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Location = New System.Drawing.Point(12, 12)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(366, 188)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Color Under Cursor (CTRL+L to lock values)"
        '
        'txPxlBlack
        '
        Me.txPxlBlack.BackColor = System.Drawing.SystemColors.Window
        Me.txPxlBlack.Location = New System.Drawing.Point(297, 147)
        Me.txPxlBlack.Name = "txPxlBlack"
        Me.txPxlBlack.ReadOnly = True
        Me.txPxlBlack.Size = New System.Drawing.Size(63, 22)
        Me.txPxlBlack.TabIndex = 15
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(215, 150)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(46, 17)
        Me.Label5.TabIndex = 14
        Me.Label5.Text = "Black:"
        '
        'txPxlYellow
        '
        Me.txPxlYellow.BackColor = System.Drawing.SystemColors.Window
        Me.txPxlYellow.Location = New System.Drawing.Point(297, 110)
        Me.txPxlYellow.Name = "txPxlYellow"
        Me.txPxlYellow.ReadOnly = True
        Me.txPxlYellow.Size = New System.Drawing.Size(63, 22)
        Me.txPxlYellow.TabIndex = 13
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(215, 113)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(52, 17)
        Me.Label6.TabIndex = 12
        Me.Label6.Text = "Yellow:"
        '
        'txPxlMagenta
        '
        Me.txPxlMagenta.BackColor = System.Drawing.SystemColors.Window
        Me.txPxlMagenta.Location = New System.Drawing.Point(297, 71)
        Me.txPxlMagenta.Name = "txPxlMagenta"
        Me.txPxlMagenta.ReadOnly = True
        Me.txPxlMagenta.Size = New System.Drawing.Size(63, 22)
        Me.txPxlMagenta.TabIndex = 11
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(215, 74)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(67, 17)
        Me.Label7.TabIndex = 10
        Me.Label7.Text = "Magenta:"
        '
        'txPxlCyan
        '
        Me.txPxlCyan.BackColor = System.Drawing.SystemColors.Window
        Me.txPxlCyan.Location = New System.Drawing.Point(297, 34)
        Me.txPxlCyan.Name = "txPxlCyan"
        Me.txPxlCyan.ReadOnly = True
        Me.txPxlCyan.Size = New System.Drawing.Size(63, 22)
        Me.txPxlCyan.TabIndex = 9
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(215, 37)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(44, 17)
        Me.Label8.TabIndex = 8
        Me.Label8.Text = "Cyan:"
        '
        'txPxlExample
        '
        Me.txPxlExample.BackColor = System.Drawing.SystemColors.Window
        Me.txPxlExample.Location = New System.Drawing.Point(104, 149)
        Me.txPxlExample.Name = "txPxlExample"
        Me.txPxlExample.ReadOnly = True
        Me.txPxlExample.Size = New System.Drawing.Size(63, 22)
        Me.txPxlExample.TabIndex = 7
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(22, 152)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(65, 17)
        Me.Label4.TabIndex = 6
        Me.Label4.Text = "Example:"
        '
        'txPxlBlue
        '
        Me.txPxlBlue.BackColor = System.Drawing.SystemColors.Window
        Me.txPxlBlue.Location = New System.Drawing.Point(104, 112)
        Me.txPxlBlue.Name = "txPxlBlue"
        Me.txPxlBlue.ReadOnly = True
        Me.txPxlBlue.Size = New System.Drawing.Size(63, 22)
        Me.txPxlBlue.TabIndex = 5
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(22, 115)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(40, 17)
        Me.Label3.TabIndex = 4
        Me.Label3.Text = "Blue:"
        '
        'txPxlGreen
        '
        Me.txPxlGreen.BackColor = System.Drawing.SystemColors.Window
        Me.txPxlGreen.Location = New System.Drawing.Point(104, 73)
        Me.txPxlGreen.Name = "txPxlGreen"
        Me.txPxlGreen.ReadOnly = True
        Me.txPxlGreen.Size = New System.Drawing.Size(63, 22)
        Me.txPxlGreen.TabIndex = 3
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(22, 76)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(52, 17)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "Green:"
        '
        'txPxlRed
        '
        Me.txPxlRed.BackColor = System.Drawing.SystemColors.Window
        Me.txPxlRed.Location = New System.Drawing.Point(104, 36)
        Me.txPxlRed.Name = "txPxlRed"
        Me.txPxlRed.ReadOnly = True
        Me.txPxlRed.Size = New System.Drawing.Size(63, 22)
        Me.txPxlRed.TabIndex = 1
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(22, 39)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(38, 17)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Red:"
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.txTestBlack)
        Me.GroupBox2.Controls.Add(Me.Label9)
        Me.GroupBox2.Controls.Add(Me.txTestYellow)
        Me.GroupBox2.Controls.Add(Me.Label10)
        Me.GroupBox2.Controls.Add(Me.txTestMagenta)
        Me.GroupBox2.Controls.Add(Me.Label11)
        Me.GroupBox2.Controls.Add(Me.txTestCyan)
        Me.GroupBox2.Controls.Add(Me.Label12)
        Me.GroupBox2.Controls.Add(Me.txTestExample)
        Me.GroupBox2.Controls.Add(Me.Label13)
        Me.GroupBox2.Controls.Add(Me.txTestBlue)
        Me.GroupBox2.Controls.Add(Me.Label14)
        Me.GroupBox2.Controls.Add(Me.txTestGreen)
        Me.GroupBox2.Controls.Add(Me.Label15)
        Me.GroupBox2.Controls.Add(Me.txTestRed)
        Me.GroupBox2.Controls.Add(Me.Label16)
        Me.GroupBox2.Location = New System.Drawing.Point(12, 234)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(366, 188)
        Me.GroupBox2.TabIndex = 1
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Color Tester (modify values)"
        '
        'txTestBlack
        '
        Me.txTestBlack.Location = New System.Drawing.Point(297, 147)
        Me.txTestBlack.Name = "txTestBlack"
        Me.txTestBlack.Size = New System.Drawing.Size(63, 22)
        Me.txTestBlack.TabIndex = 15
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(215, 150)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(46, 17)
        Me.Label9.TabIndex = 14
        Me.Label9.Text = "Black:"
        '
        'txTestYellow
        '
        Me.txTestYellow.Location = New System.Drawing.Point(297, 110)
        Me.txTestYellow.Name = "txTestYellow"
        Me.txTestYellow.Size = New System.Drawing.Size(63, 22)
        Me.txTestYellow.TabIndex = 13
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(215, 113)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(52, 17)
        Me.Label10.TabIndex = 12
        Me.Label10.Text = "Yellow:"
        '
        'txTestMagenta
        '
        Me.txTestMagenta.Location = New System.Drawing.Point(297, 71)
        Me.txTestMagenta.Name = "txTestMagenta"
        Me.txTestMagenta.Size = New System.Drawing.Size(63, 22)
        Me.txTestMagenta.TabIndex = 11
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(215, 74)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(67, 17)
        Me.Label11.TabIndex = 10
        Me.Label11.Text = "Magenta:"
        '
        'txTestCyan
        '
        Me.txTestCyan.Location = New System.Drawing.Point(297, 34)
        Me.txTestCyan.Name = "txTestCyan"
        Me.txTestCyan.Size = New System.Drawing.Size(63, 22)
        Me.txTestCyan.TabIndex = 9
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(215, 37)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(44, 17)
        Me.Label12.TabIndex = 8
        Me.Label12.Text = "Cyan:"
        '
        'txTestExample
        '
        Me.txTestExample.BackColor = System.Drawing.SystemColors.Window
        Me.txTestExample.Location = New System.Drawing.Point(104, 149)
        Me.txTestExample.Name = "txTestExample"
        Me.txTestExample.ReadOnly = True
        Me.txTestExample.Size = New System.Drawing.Size(63, 22)
        Me.txTestExample.TabIndex = 7
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Location = New System.Drawing.Point(22, 152)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(65, 17)
        Me.Label13.TabIndex = 6
        Me.Label13.Text = "Example:"
        '
        'txTestBlue
        '
        Me.txTestBlue.Location = New System.Drawing.Point(104, 112)
        Me.txTestBlue.Name = "txTestBlue"
        Me.txTestBlue.Size = New System.Drawing.Size(63, 22)
        Me.txTestBlue.TabIndex = 5
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.Location = New System.Drawing.Point(22, 115)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(40, 17)
        Me.Label14.TabIndex = 4
        Me.Label14.Text = "Blue:"
        '
        'txTestGreen
        '
        Me.txTestGreen.Location = New System.Drawing.Point(104, 73)
        Me.txTestGreen.Name = "txTestGreen"
        Me.txTestGreen.Size = New System.Drawing.Size(63, 22)
        Me.txTestGreen.TabIndex = 3
        '
        'Label15
        '
        Me.Label15.AutoSize = True
        Me.Label15.Location = New System.Drawing.Point(22, 76)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(52, 17)
        Me.Label15.TabIndex = 2
        Me.Label15.Text = "Green:"
        '
        'txTestRed
        '
        Me.txTestRed.Location = New System.Drawing.Point(104, 36)
        Me.txTestRed.Name = "txTestRed"
        Me.txTestRed.Size = New System.Drawing.Size(63, 22)
        Me.txTestRed.TabIndex = 1
        '
        'Label16
        '
        Me.Label16.AutoSize = True
        Me.Label16.Location = New System.Drawing.Point(22, 39)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(38, 17)
        Me.Label16.TabIndex = 0
        Me.Label16.Text = "Red:"
        '
        'tmrColorUpdater
        '
        Me.tmrColorUpdater.Enabled = True
        '
        'TextBox2
        '
        Me.TextBox2.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.TextBox2.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TextBox2.Location = New System.Drawing.Point(12, 438)
        Me.TextBox2.Multiline = True
        Me.TextBox2.Name = "TextBox2"
        Me.TextBox2.ReadOnly = True
        Me.TextBox2.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.TextBox2.Size = New System.Drawing.Size(366, 60)
        Me.TextBox2.TabIndex = 74
        Me.TextBox2.Text = "RGB range is 0 - 255.  CMYK range is 0 to 100."
        '
        'frmColorInfo
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.ClientSize = New System.Drawing.Size(390, 511)
        Me.Controls.Add(Me.TextBox2)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.KeyPreview = True
        Me.Name = "frmColorInfo"
        Me.Text = "Color Tool"
        Me.TopMost = True
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents txPxlBlack As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents txPxlYellow As System.Windows.Forms.TextBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents txPxlMagenta As System.Windows.Forms.TextBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents txPxlCyan As System.Windows.Forms.TextBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents txPxlExample As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents txPxlBlue As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents txPxlGreen As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents txPxlRed As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents txTestBlack As System.Windows.Forms.TextBox
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents txTestYellow As System.Windows.Forms.TextBox
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents txTestMagenta As System.Windows.Forms.TextBox
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents txTestCyan As System.Windows.Forms.TextBox
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents txTestExample As System.Windows.Forms.TextBox
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents txTestBlue As System.Windows.Forms.TextBox
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents txTestGreen As System.Windows.Forms.TextBox
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents txTestRed As System.Windows.Forms.TextBox
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents tmrColorUpdater As System.Windows.Forms.Timer
    Friend WithEvents TextBox2 As System.Windows.Forms.TextBox
End Class
