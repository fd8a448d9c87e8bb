<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmOverlays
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
        Me.lvwOverlays = New System.Windows.Forms.ListView
        Me.colFile = New System.Windows.Forms.ColumnHeader
        Me.colStretch = New System.Windows.Forms.ColumnHeader
        Me.colRule = New System.Windows.Forms.ColumnHeader
        Me.btnRemove = New System.Windows.Forms.Button
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.lblFile = New System.Windows.Forms.Label
        Me.txtFile = New System.Windows.Forms.TextBox
        Me.btnChoose = New System.Windows.Forms.Button
        Me.chkStretch = New System.Windows.Forms.CheckBox
        Me.rdoAllOdd = New System.Windows.Forms.RadioButton
        Me.rdoAllEven = New System.Windows.Forms.RadioButton
        Me.rdoPageText = New System.Windows.Forms.RadioButton
        Me.txtPageText = New System.Windows.Forms.TextBox
        Me.lblMMname = New System.Windows.Forms.Label
        Me.txtMMname = New System.Windows.Forms.TextBox
        Me.btnAdd = New System.Windows.Forms.Button
        Me.btnClose = New System.Windows.Forms.Button
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'lvwOverlays
        '
        Me.lvwOverlays.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.colFile, Me.colStretch, Me.colRule})
        Me.lvwOverlays.FullRowSelect = True
        Me.lvwOverlays.HideSelection = False
        Me.lvwOverlays.Location = New System.Drawing.Point(8, 8)
        Me.lvwOverlays.MultiSelect = False
        Me.lvwOverlays.Size = New System.Drawing.Size(444, 120)
        Me.lvwOverlays.UseCompatibleStateImageBehavior = False
        Me.lvwOverlays.View = System.Windows.Forms.View.Details
        Me.lvwOverlays.TabIndex = 0
        Me.lvwOverlays.Name = "lvwOverlays"
        '
        'colFile
        '
        Me.colFile.Text = "Image File"
        Me.colFile.Width = 220
        '
        'colStretch
        '
        Me.colStretch.Text = "Stretch"
        Me.colStretch.Width = 50
        '
        'colRule
        '
        Me.colRule.Text = "Pages"
        Me.colRule.Width = 160
        '
        'btnRemove
        '
        Me.btnRemove.Location = New System.Drawing.Point(377, 134)
        Me.btnRemove.Size = New System.Drawing.Size(75, 23)
        Me.btnRemove.Text = "Remove"
        Me.btnRemove.UseVisualStyleBackColor = True
        Me.btnRemove.TabIndex = 1
        Me.btnRemove.Name = "btnRemove"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.lblFile)
        Me.GroupBox1.Controls.Add(Me.txtFile)
        Me.GroupBox1.Controls.Add(Me.btnChoose)
        Me.GroupBox1.Controls.Add(Me.chkStretch)
        Me.GroupBox1.Controls.Add(Me.rdoAllOdd)
        Me.GroupBox1.Controls.Add(Me.rdoAllEven)
        Me.GroupBox1.Controls.Add(Me.rdoPageText)
        Me.GroupBox1.Controls.Add(Me.txtPageText)
        Me.GroupBox1.Controls.Add(Me.lblMMname)
        Me.GroupBox1.Controls.Add(Me.txtMMname)
        Me.GroupBox1.Controls.Add(Me.btnAdd)
        Me.GroupBox1.Location = New System.Drawing.Point(8, 162)
        Me.GroupBox1.Size = New System.Drawing.Size(444, 166)
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "New overlay"
        Me.GroupBox1.Name = "GroupBox1"
        '
        'lblFile
        '
        Me.lblFile.AutoSize = True
        Me.lblFile.Location = New System.Drawing.Point(10, 24)
        Me.lblFile.Text = "Image file:"
        Me.lblFile.Name = "lblFile"
        '
        'txtFile
        '
        Me.txtFile.Location = New System.Drawing.Point(90, 21)
        Me.txtFile.Size = New System.Drawing.Size(250, 20)
        Me.txtFile.TabIndex = 2
        Me.txtFile.Name = "txtFile"
        '
        'btnChoose
        '
        Me.btnChoose.Location = New System.Drawing.Point(346, 19)
        Me.btnChoose.Size = New System.Drawing.Size(88, 23)
        Me.btnChoose.Text = "Choose..."
        Me.btnChoose.UseVisualStyleBackColor = True
        Me.btnChoose.TabIndex = 3
        Me.btnChoose.Name = "btnChoose"
        '
        'chkStretch
        '
        Me.chkStretch.AutoSize = True
        Me.chkStretch.Location = New System.Drawing.Point(90, 48)
        Me.chkStretch.Text = "Stretch to fit the page"
        Me.chkStretch.TabIndex = 4
        Me.chkStretch.Name = "chkStretch"
        '
        'rdoAllOdd
        '
        Me.rdoAllOdd.AutoSize = True
        Me.rdoAllOdd.Location = New System.Drawing.Point(10, 74)
        Me.rdoAllOdd.Text = "All odd pages"
        Me.rdoAllOdd.TabIndex = 5
        Me.rdoAllOdd.Name = "rdoAllOdd"
        '
        'rdoAllEven
        '
        Me.rdoAllEven.AutoSize = True
        Me.rdoAllEven.Location = New System.Drawing.Point(130, 74)
        Me.rdoAllEven.Text = "All even pages"
        Me.rdoAllEven.TabIndex = 6
        Me.rdoAllEven.Name = "rdoAllEven"
        '
        'rdoPageText
        '
        Me.rdoPageText.AutoSize = True
        Me.rdoPageText.Location = New System.Drawing.Point(10, 100)
        Me.rdoPageText.Text = "Pages with text:"
        Me.rdoPageText.TabIndex = 7
        Me.rdoPageText.Name = "rdoPageText"
        '
        'txtPageText
        '
        Me.txtPageText.Location = New System.Drawing.Point(130, 99)
        Me.txtPageText.Size = New System.Drawing.Size(210, 20)
        Me.txtPageText.TabIndex = 8
        Me.txtPageText.Name = "txtPageText"
        '
        'lblMMname
        '
        Me.lblMMname.AutoSize = True
        Me.lblMMname.Location = New System.Drawing.Point(10, 132)
        Me.lblMMname.Text = "Medium map:"
        Me.lblMMname.Name = "lblMMname"
        '
        'txtMMname
        '
        Me.txtMMname.Location = New System.Drawing.Point(130, 129)
        Me.txtMMname.Size = New System.Drawing.Size(120, 20)
        Me.txtMMname.TabIndex = 9
        Me.txtMMname.Name = "txtMMname"
        '
        'btnAdd
        '
        Me.btnAdd.Location = New System.Drawing.Point(359, 127)
        Me.btnAdd.Size = New System.Drawing.Size(75, 23)
        Me.btnAdd.Text = "Add"
        Me.btnAdd.UseVisualStyleBackColor = True
        Me.btnAdd.TabIndex = 10
        Me.btnAdd.Name = "btnAdd"
        '
        'btnClose
        '
        Me.btnClose.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnClose.Location = New System.Drawing.Point(377, 336)
        Me.btnClose.Size = New System.Drawing.Size(75, 23)
        Me.btnClose.Text = "Close"
        Me.btnClose.UseVisualStyleBackColor = True
        Me.btnClose.TabIndex = 11
        Me.btnClose.Name = "btnClose"
        '
        'frmOverlays
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(460, 367)
        Me.Controls.Add(Me.btnClose)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.btnRemove)
        Me.Controls.Add(Me.lvwOverlays)
        Me.CancelButton = Me.btnClose
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "AFPviewer - Manage Overlays"
        Me.Name = "frmOverlays"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lvwOverlays As System.Windows.Forms.ListView
    Friend WithEvents colFile As System.Windows.Forms.ColumnHeader
    Friend WithEvents colStretch As System.Windows.Forms.ColumnHeader
    Friend WithEvents colRule As System.Windows.Forms.ColumnHeader
    Friend WithEvents btnRemove As System.Windows.Forms.Button
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents lblFile As System.Windows.Forms.Label
    Friend WithEvents txtFile As System.Windows.Forms.TextBox
    Friend WithEvents btnChoose As System.Windows.Forms.Button
    Friend WithEvents chkStretch As System.Windows.Forms.CheckBox
    Friend WithEvents rdoAllOdd As System.Windows.Forms.RadioButton
    Friend WithEvents rdoAllEven As System.Windows.Forms.RadioButton
    Friend WithEvents rdoPageText As System.Windows.Forms.RadioButton
    Friend WithEvents txtPageText As System.Windows.Forms.TextBox
    Friend WithEvents lblMMname As System.Windows.Forms.Label
    Friend WithEvents txtMMname As System.Windows.Forms.TextBox
    Friend WithEvents btnAdd As System.Windows.Forms.Button
    Friend WithEvents btnClose As System.Windows.Forms.Button
End Class
