<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmTLEs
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
        Me.tvwByValue = New System.Windows.Forms.TreeView
        Me.ListView1 = New System.Windows.Forms.ListView
        Me.tvwByPage = New System.Windows.Forms.TreeView
        Me.Label1 = New System.Windows.Forms.Label
        Me.rdoByValue = New System.Windows.Forms.RadioButton
        Me.rdoByPage = New System.Windows.Forms.RadioButton
        Me.LblFindVal = New System.Windows.Forms.Label
        Me.txtFindVal = New System.Windows.Forms.TextBox
        Me.btnFindVal = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'tvwByValue
        '
        Me.tvwByValue.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tvwByValue.HideSelection = False
        Me.tvwByValue.Location = New System.Drawing.Point(5, 80)
        Me.tvwByValue.Name = "tvwByValue"
        Me.tvwByValue.Size = New System.Drawing.Size(268, 193)
        Me.tvwByValue.TabIndex = 0
        '
        'ListView1
        '
        Me.ListView1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ListView1.HideSelection = False
        Me.ListView1.Location = New System.Drawing.Point(5, 277)
        Me.ListView1.Name = "ListView1"
        Me.ListView1.Size = New System.Drawing.Size(268, 181)
        Me.ListView1.TabIndex = 1
        Me.ListView1.UseCompatibleStateImageBehavior = False
        '
        'tvwByPage
        '
        Me.tvwByPage.HideSelection = False
        Me.tvwByPage.Location = New System.Drawing.Point(52, 188)
        Me.tvwByPage.Name = "tvwByPage"
        Me.tvwByPage.Size = New System.Drawing.Size(145, 88)
        Me.tvwByPage.TabIndex = 2
        Me.tvwByPage.Visible = False
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(10, 10)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(73, 13)
        Me.Label1.TabIndex = 3
        Me.Label1.Text = "Browse TLEs:"
        '
        'rdoByValue
        '
        Me.rdoByValue.AutoSize = True
        Me.rdoByValue.Checked = True
        Me.rdoByValue.Location = New System.Drawing.Point(26, 26)
        Me.rdoByValue.Name = "rdoByValue"
        Me.rdoByValue.Size = New System.Drawing.Size(108, 17)
        Me.rdoByValue.TabIndex = 4
        Me.rdoByValue.TabStop = True
        Me.rdoByValue.Text = "By Value  (sorted)"
        Me.rdoByValue.UseVisualStyleBackColor = True
        '
        'rdoByPage
        '
        Me.rdoByPage.AutoSize = True
        Me.rdoByPage.Location = New System.Drawing.Point(186, 26)
        Me.rdoByPage.Name = "rdoByPage"
        Me.rdoByPage.Size = New System.Drawing.Size(65, 17)
        Me.rdoByPage.TabIndex = 5
        Me.rdoByPage.Text = "By Page"
        Me.rdoByPage.UseVisualStyleBackColor = True
        '
        'LblFindVal
        '
        Me.LblFindVal.AutoSize = True
        Me.LblFindVal.Location = New System.Drawing.Point(10, 61)
        Me.LblFindVal.Name = "LblFindVal"
        Me.LblFindVal.Size = New System.Drawing.Size(60, 13)
        Me.LblFindVal.TabIndex = 6
        Me.LblFindVal.Text = "Find Value:"
        '
        'txtFindVal
        '
        Me.txtFindVal.Location = New System.Drawing.Point(79, 57)
        Me.txtFindVal.Name = "txtFindVal"
        Me.txtFindVal.Size = New System.Drawing.Size(136, 20)
        Me.txtFindVal.TabIndex = 7
        '
        'btnFindVal
        '
        Me.btnFindVal.Location = New System.Drawing.Point(221, 57)
        Me.btnFindVal.Name = "btnFindVal"
        Me.btnFindVal.Size = New System.Drawing.Size(52, 21)
        Me.btnFindVal.TabIndex = 8
        Me.btnFindVal.Text = "Find"
        Me.btnFindVal.UseVisualStyleBackColor = True
        '
        'frmTLEs
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(278, 463)
        Me.Controls.Add(Me.btnFindVal)
        Me.Controls.Add(Me.txtFindVal)
        Me.Controls.Add(Me.LblFindVal)
        Me.Controls.Add(Me.rdoByPage)
        Me.Controls.Add(Me.rdoByValue)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.tvwByPage)
        Me.Controls.Add(Me.ListView1)
        Me.Controls.Add(Me.tvwByValue)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow
        Me.MinimumSize = New System.Drawing.Size(286, 489)
        Me.Name = "frmTLEs"
        Me.Text = "TLE Browser"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents tvwByValue As System.Windows.Forms.TreeView
    Friend WithEvents ListView1 As System.Windows.Forms.ListView
    Friend WithEvents tvwByPage As System.Windows.Forms.TreeView
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents rdoByValue As System.Windows.Forms.RadioButton
    Friend WithEvents rdoByPage As System.Windows.Forms.RadioButton
    Friend WithEvents LblFindVal As System.Windows.Forms.Label
    Friend WithEvents txtFindVal As System.Windows.Forms.TextBox
    Friend WithEvents btnFindVal As System.Windows.Forms.Button
End Class
