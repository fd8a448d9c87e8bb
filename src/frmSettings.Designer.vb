<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSettings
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
        Me.TabControl1 = New System.Windows.Forms.TabControl
        Me.TabPage1 = New System.Windows.Forms.TabPage
        Me.chkUsePath1 = New System.Windows.Forms.CheckBox
        Me.txtPath1 = New System.Windows.Forms.TextBox
        Me.chkUsePDFfontsPath = New System.Windows.Forms.CheckBox
        Me.txtPDFfontsPath = New System.Windows.Forms.TextBox
        Me.chkUsePDFimagesPath = New System.Windows.Forms.CheckBox
        Me.txtPDFimagesPath = New System.Windows.Forms.TextBox
        Me.TabPage2 = New System.Windows.Forms.TabPage
        Me.chkUseFTP = New System.Windows.Forms.CheckBox
        Me.lblFTPaddress = New System.Windows.Forms.Label
        Me.txtFTPaddress = New System.Windows.Forms.TextBox
        Me.lblFTPusername = New System.Windows.Forms.Label
        Me.txtFTPusername = New System.Windows.Forms.TextBox
        Me.lblFTPpassword = New System.Windows.Forms.Label
        Me.txtFTPpassword = New System.Windows.Forms.TextBox
        Me.lblFTPport = New System.Windows.Forms.Label
        Me.txtFTPport = New System.Windows.Forms.TextBox
        Me.lblFTPpath = New System.Windows.Forms.Label
        Me.txtFTPpath = New System.Windows.Forms.TextBox
        Me.TabPage3 = New System.Windows.Forms.TabPage
        Me.dgvFontMap = New System.Windows.Forms.DataGridView
        Me.colCodedFont = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.colPDFfont = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.colPtSize = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.TabPage4 = New System.Windows.Forms.TabPage
        Me.chkSSAllFiles = New System.Windows.Forms.CheckBox
        Me.lblSSFileMode = New System.Windows.Forms.Label
        Me.cboSSFileMode = New System.Windows.Forms.ComboBox
        Me.lblSSNumPages = New System.Windows.Forms.Label
        Me.txtSSNumPages = New System.Windows.Forms.TextBox
        Me.lblSSPageMode = New System.Windows.Forms.Label
        Me.cboSSPageMode = New System.Windows.Forms.ComboBox
        Me.lblSSPageTime = New System.Windows.Forms.Label
        Me.txtSSPageTime = New System.Windows.Forms.TextBox
        Me.btnOK = New System.Windows.Forms.Button
        Me.btnCancel = New System.Windows.Forms.Button
        Me.TabControl1.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        Me.TabPage3.SuspendLayout()
        Me.dgvFontMap.SuspendLayout()
        Me.TabPage4.SuspendLayout()
        Me.SuspendLayout()
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.TabPage1)
        Me.TabControl1.Controls.Add(Me.TabPage2)
        Me.TabControl1.Controls.Add(Me.TabPage3)
        Me.TabControl1.Controls.Add(Me.TabPage4)
        Me.TabControl1.Location = New System.Drawing.Point(8, 8)
        Me.TabControl1.Size = New System.Drawing.Size(404, 276)
        Me.TabControl1.TabIndex = 1
        Me.TabControl1.Name = "TabControl1"
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.chkUsePath1)
        Me.TabPage1.Controls.Add(Me.txtPath1)
        Me.TabPage1.Controls.Add(Me.chkUsePDFfontsPath)
        Me.TabPage1.Controls.Add(Me.txtPDFfontsPath)
        Me.TabPage1.Controls.Add(Me.chkUsePDFimagesPath)
        Me.TabPage1.Controls.Add(Me.txtPDFimagesPath)
        Me.TabPage1.Text = "Resources"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.UseVisualStyleBackColor = True
        Me.TabPage1.Name = "TabPage1"
        '
        'chkUsePath1
        '
        Me.chkUsePath1.AutoSize = True
        Me.chkUsePath1.Location = New System.Drawing.Point(12, 14)
        Me.chkUsePath1.Text = "Use this AFP resource path:"
        Me.chkUsePath1.TabIndex = 2
        Me.chkUsePath1.Name = "chkUsePath1"
        '
        'txtPath1
        '
        Me.txtPath1.Location = New System.Drawing.Point(12, 36)
        Me.txtPath1.Size = New System.Drawing.Size(370, 20)
        Me.txtPath1.TabIndex = 3
        Me.txtPath1.Name = "txtPath1"
        '
        'chkUsePDFfontsPath
        '
        Me.chkUsePDFfontsPath.AutoSize = True
        Me.chkUsePDFfontsPath.Location = New System.Drawing.Point(12, 72)
        Me.chkUsePDFfontsPath.Text = "Use this path for PDF fonts:"
        Me.chkUsePDFfontsPath.TabIndex = 4
        Me.chkUsePDFfontsPath.Name = "chkUsePDFfontsPath"
        '
        'txtPDFfontsPath
        '
        Me.txtPDFfontsPath.Location = New System.Drawing.Point(12, 94)
        Me.txtPDFfontsPath.Size = New System.Drawing.Size(370, 20)
        Me.txtPDFfontsPath.TabIndex = 5
        Me.txtPDFfontsPath.Name = "txtPDFfontsPath"
        '
        'chkUsePDFimagesPath
        '
        Me.chkUsePDFimagesPath.AutoSize = True
        Me.chkUsePDFimagesPath.Location = New System.Drawing.Point(12, 130)
        Me.chkUsePDFimagesPath.Text = "Use this path for PDF images:"
        Me.chkUsePDFimagesPath.TabIndex = 6
        Me.chkUsePDFimagesPath.Name = "chkUsePDFimagesPath"
        '
        'txtPDFimagesPath
        '
        Me.txtPDFimagesPath.Location = New System.Drawing.Point(12, 152)
        Me.txtPDFimagesPath.Size = New System.Drawing.Size(370, 20)
        Me.txtPDFimagesPath.TabIndex = 7
        Me.txtPDFimagesPath.Name = "txtPDFimagesPath"
        '
        'TabPage2
        '
        Me.TabPage2.Controls.Add(Me.chkUseFTP)
        Me.TabPage2.Controls.Add(Me.lblFTPaddress)
        Me.TabPage2.Controls.Add(Me.txtFTPaddress)
        Me.TabPage2.Controls.Add(Me.lblFTPusername)
        Me.TabPage2.Controls.Add(Me.txtFTPusername)
        Me.TabPage2.Controls.Add(Me.lblFTPpassword)
        Me.TabPage2.Controls.Add(Me.txtFTPpassword)
        Me.TabPage2.Controls.Add(Me.lblFTPport)
        Me.TabPage2.Controls.Add(Me.txtFTPport)
        Me.TabPage2.Controls.Add(Me.lblFTPpath)
        Me.TabPage2.Controls.Add(Me.txtFTPpath)
        Me.TabPage2.Text = "FTP"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage2.UseVisualStyleBackColor = True
        Me.TabPage2.Name = "TabPage2"
        '
        'chkUseFTP
        '
        Me.chkUseFTP.AutoSize = True
        Me.chkUseFTP.Location = New System.Drawing.Point(12, 14)
        Me.chkUseFTP.Text = "Get missing resources by FTP"
        Me.chkUseFTP.TabIndex = 8
        Me.chkUseFTP.Name = "chkUseFTP"
        '
        'lblFTPaddress
        '
        Me.lblFTPaddress.AutoSize = True
        Me.lblFTPaddress.Location = New System.Drawing.Point(12, 47)
        Me.lblFTPaddress.Text = "Address:"
        Me.lblFTPaddress.Name = "lblFTPaddress"
        '
        'txtFTPaddress
        '
        Me.txtFTPaddress.Location = New System.Drawing.Point(100, 44)
        Me.txtFTPaddress.Size = New System.Drawing.Size(282, 20)
        Me.txtFTPaddress.TabIndex = 9
        Me.txtFTPaddress.Name = "txtFTPaddress"
        '
        'lblFTPusername
        '
        Me.lblFTPusername.AutoSize = True
        Me.lblFTPusername.Location = New System.Drawing.Point(12, 77)
        Me.lblFTPusername.Text = "User name:"
        Me.lblFTPusername.Name = "lblFTPusername"
        '
        'txtFTPusername
        '
        Me.txtFTPusername.Location = New System.Drawing.Point(100, 74)
        Me.txtFTPusername.Size = New System.Drawing.Size(282, 20)
        Me.txtFTPusername.TabIndex = 10
        Me.txtFTPusername.Name = "txtFTPusername"
        '
        'lblFTPpassword
        '
        Me.lblFTPpassword.AutoSize = True
        Me.lblFTPpassword.Location = New System.Drawing.Point(12, 107)
        Me.lblFTPpassword.Text = "Password:"
        Me.lblFTPpassword.Name = "lblFTPpassword"
        '
        'txtFTPpassword
        '
        Me.txtFTPpassword.Location = New System.Drawing.Point(100, 104)
        Me.txtFTPpassword.Size = New System.Drawing.Size(282, 20)
        Me.txtFTPpassword.TabIndex = 11
        Me.txtFTPpassword.PasswordChar = "*"c
        Me.txtFTPpassword.Name = "txtFTPpassword"
        '
        'lblFTPport
        '
        Me.lblFTPport.AutoSize = True
        Me.lblFTPport.Location = New System.Drawing.Point(12, 137)
        Me.lblFTPport.Text = "Port:"
        Me.lblFTPport.Name = "lblFTPport"
        '
        'txtFTPport
        '
        Me.txtFTPport.Location = New System.Drawing.Point(100, 134)
        Me.txtFTPport.Size = New System.Drawing.Size(282, 20)
        Me.txtFTPport.TabIndex = 12
        Me.txtFTPport.Name = "txtFTPport"
        '
        'lblFTPpath
        '
        Me.lblFTPpath.AutoSize = True
        Me.lblFTPpath.Location = New System.Drawing.Point(12, 167)
        Me.lblFTPpath.Text = "Path:"
        Me.lblFTPpath.Name = "lblFTPpath"
        '
        'txtFTPpath
        '
        Me.txtFTPpath.Location = New System.Drawing.Point(100, 164)
        Me.txtFTPpath.Size = New System.Drawing.Size(282, 20)
        Me.txtFTPpath.TabIndex = 13
        Me.txtFTPpath.Name = "txtFTPpath"
        '
        'TabPage3
        '
        Me.TabPage3.Controls.Add(Me.dgvFontMap)
        Me.TabPage3.Text = "PDF Font Map"
        Me.TabPage3.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage3.UseVisualStyleBackColor = True
        Me.TabPage3.Name = "TabPage3"
        '
        'dgvFontMap
        '
        Me.dgvFontMap.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colCodedFont, Me.colPDFfont, Me.colPtSize})
        Me.dgvFontMap.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgvFontMap.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvFontMap.RowHeadersWidth = 24
        Me.dgvFontMap.TabIndex = 14
        Me.dgvFontMap.Name = "dgvFontMap"
        '
        'colCodedFont
        '
        Me.colCodedFont.HeaderText = "AFP Coded Font"
        Me.colCodedFont.Width = 130
        Me.colCodedFont.Name = "colCodedFont"
        '
        'colPDFfont
        '
        Me.colPDFfont.HeaderText = "PDF Font"
        Me.colPDFfont.Width = 150
        Me.colPDFfont.Name = "colPDFfont"
        '
        'colPtSize
        '
        Me.colPtSize.HeaderText = "Point Size"
        Me.colPtSize.Width = 70
        Me.colPtSize.Name = "colPtSize"
        '
        'TabPage4
        '
        Me.TabPage4.Controls.Add(Me.chkSSAllFiles)
        Me.TabPage4.Controls.Add(Me.lblSSFileMode)
        Me.TabPage4.Controls.Add(Me.cboSSFileMode)
        Me.TabPage4.Controls.Add(Me.lblSSNumPages)
        Me.TabPage4.Controls.Add(Me.txtSSNumPages)
        Me.TabPage4.Controls.Add(Me.lblSSPageMode)
        Me.TabPage4.Controls.Add(Me.cboSSPageMode)
        Me.TabPage4.Controls.Add(Me.lblSSPageTime)
        Me.TabPage4.Controls.Add(Me.txtSSPageTime)
        Me.TabPage4.Text = "Slide Show"
        Me.TabPage4.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage4.UseVisualStyleBackColor = True
        Me.TabPage4.Name = "TabPage4"
        '
        'chkSSAllFiles
        '
        Me.chkSSAllFiles.AutoSize = True
        Me.chkSSAllFiles.Location = New System.Drawing.Point(12, 14)
        Me.chkSSAllFiles.Text = "Show all AFP files in the folder"
        Me.chkSSAllFiles.TabIndex = 15
        Me.chkSSAllFiles.Name = "chkSSAllFiles"
        '
        'lblSSFileMode
        '
        Me.lblSSFileMode.AutoSize = True
        Me.lblSSFileMode.Location = New System.Drawing.Point(12, 47)
        Me.lblSSFileMode.Text = "File order:"
        Me.lblSSFileMode.Name = "lblSSFileMode"
        '
        'cboSSFileMode
        '
        Me.cboSSFileMode.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboSSFileMode.Items.AddRange(New Object() {"Sequential", "Random"})
        Me.cboSSFileMode.Location = New System.Drawing.Point(150, 44)
        Me.cboSSFileMode.Size = New System.Drawing.Size(120, 21)
        Me.cboSSFileMode.TabIndex = 16
        Me.cboSSFileMode.Name = "cboSSFileMode"
        '
        'lblSSNumPages
        '
        Me.lblSSNumPages.AutoSize = True
        Me.lblSSNumPages.Location = New System.Drawing.Point(12, 77)
        Me.lblSSNumPages.Text = "Pages shown per file:"
        Me.lblSSNumPages.Name = "lblSSNumPages"
        '
        'txtSSNumPages
        '
        Me.txtSSNumPages.Location = New System.Drawing.Point(150, 74)
        Me.txtSSNumPages.Size = New System.Drawing.Size(60, 20)
        Me.txtSSNumPages.TabIndex = 17
        Me.txtSSNumPages.Name = "txtSSNumPages"
        '
        'lblSSPageMode
        '
        Me.lblSSPageMode.AutoSize = True
        Me.lblSSPageMode.Location = New System.Drawing.Point(12, 107)
        Me.lblSSPageMode.Text = "Page order:"
        Me.lblSSPageMode.Name = "lblSSPageMode"
        '
        'cboSSPageMode
        '
        Me.cboSSPageMode.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboSSPageMode.Items.AddRange(New Object() {"Sequential", "Random"})
        Me.cboSSPageMode.Location = New System.Drawing.Point(150, 104)
        Me.cboSSPageMode.Size = New System.Drawing.Size(120, 21)
        Me.cboSSPageMode.TabIndex = 18
        Me.cboSSPageMode.Name = "cboSSPageMode"
        '
        'lblSSPageTime
        '
        Me.lblSSPageTime.AutoSize = True
        Me.lblSSPageTime.Location = New System.Drawing.Point(12, 137)
        Me.lblSSPageTime.Text = "Seconds per page:"
        Me.lblSSPageTime.Name = "lblSSPageTime"
        '
        'txtSSPageTime
        '
        Me.txtSSPageTime.Location = New System.Drawing.Point(150, 134)
        Me.txtSSPageTime.Size = New System.Drawing.Size(60, 20)
        Me.txtSSPageTime.TabIndex = 19
        Me.txtSSPageTime.Name = "txtSSPageTime"
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(256, 292)
        Me.btnOK.Size = New System.Drawing.Size(75, 23)
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        Me.btnOK.TabIndex = 20
        Me.btnOK.Name = "btnOK"
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(337, 292)
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        Me.btnCancel.TabIndex = 21
        Me.btnCancel.Name = "btnCancel"
        '
        'frmSettings
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(420, 323)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.TabControl1)
        Me.AcceptButton = Me.btnOK
        Me.CancelButton = Me.btnCancel
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "AFPviewer - Preferences"
        Me.Name = "frmSettings"
        Me.TabPage4.ResumeLayout(False)
        Me.TabPage4.PerformLayout()
        Me.dgvFontMap.ResumeLayout(False)
        Me.dgvFontMap.PerformLayout()
        Me.TabPage3.ResumeLayout(False)
        Me.TabPage3.PerformLayout()
        Me.TabPage2.ResumeLayout(False)
        Me.TabPage2.PerformLayout()
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage1.PerformLayout()
        Me.TabControl1.ResumeLayout(False)
        Me.TabControl1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents chkUsePath1 As System.Windows.Forms.CheckBox
    Friend WithEvents txtPath1 As System.Windows.Forms.TextBox
    Friend WithEvents chkUsePDFfontsPath As System.Windows.Forms.CheckBox
    Friend WithEvents txtPDFfontsPath As System.Windows.Forms.TextBox
    Friend WithEvents chkUsePDFimagesPath As System.Windows.Forms.CheckBox
    Friend WithEvents txtPDFimagesPath As System.Windows.Forms.TextBox
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents chkUseFTP As System.Windows.Forms.CheckBox
    Friend WithEvents lblFTPaddress As System.Windows.Forms.Label
    Friend WithEvents txtFTPaddress As System.Windows.Forms.TextBox
    Friend WithEvents lblFTPusername As System.Windows.Forms.Label
    Friend WithEvents txtFTPusername As System.Windows.Forms.TextBox
    Friend WithEvents lblFTPpassword As System.Windows.Forms.Label
    Friend WithEvents txtFTPpassword As System.Windows.Forms.TextBox
    Friend WithEvents lblFTPport As System.Windows.Forms.Label
    Friend WithEvents txtFTPport As System.Windows.Forms.TextBox
    Friend WithEvents lblFTPpath As System.Windows.Forms.Label
    Friend WithEvents txtFTPpath As System.Windows.Forms.TextBox
    Friend WithEvents TabPage3 As System.Windows.Forms.TabPage
    Friend WithEvents dgvFontMap As System.Windows.Forms.DataGridView
    Friend WithEvents colCodedFont As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colPDFfont As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colPtSize As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents TabPage4 As System.Windows.Forms.TabPage
    Friend WithEvents chkSSAllFiles As System.Windows.Forms.CheckBox
    Friend WithEvents lblSSFileMode As System.Windows.Forms.Label
    Friend WithEvents cboSSFileMode As System.Windows.Forms.ComboBox
    Friend WithEvents lblSSNumPages As System.Windows.Forms.Label
    Friend WithEvents txtSSNumPages As System.Windows.Forms.TextBox
    Friend WithEvents lblSSPageMode As System.Windows.Forms.Label
    Friend WithEvents cboSSPageMode As System.Windows.Forms.ComboBox
    Friend WithEvents lblSSPageTime As System.Windows.Forms.Label
    Friend WithEvents txtSSPageTime As System.Windows.Forms.TextBox
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
End Class
