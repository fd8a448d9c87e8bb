<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSpellCheck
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmSpellCheck))
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.rdoFormatEBC = New System.Windows.Forms.RadioButton()
        Me.rdoFormatASC = New System.Windows.Forms.RadioButton()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.cbxUPPER = New System.Windows.Forms.CheckBox()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.rdoPagesAll = New System.Windows.Forms.RadioButton()
        Me.rdoPagesCurr = New System.Windows.Forms.RadioButton()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.GroupBox4 = New System.Windows.Forms.GroupBox()
        Me.TreeView1 = New System.Windows.Forms.TreeView()
        Me.Button2 = New System.Windows.Forms.Button()
        Me.rdoRange = New System.Windows.Forms.RadioButton()
        Me.txFrom = New System.Windows.Forms.TextBox()
        Me.txTo = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.GroupBox4.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.rdoFormatEBC)
        Me.GroupBox1.Controls.Add(Me.rdoFormatASC)
        Me.GroupBox1.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupBox1.Location = New System.Drawing.Point(16, 15)
        Me.GroupBox1.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Padding = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.GroupBox1.Size = New System.Drawing.Size(284, 105)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Input Format"
        '
        'rdoFormatEBC
        '
        Me.rdoFormatEBC.AutoSize = True
        Me.rdoFormatEBC.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rdoFormatEBC.Location = New System.Drawing.Point(13, 70)
        Me.rdoFormatEBC.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.rdoFormatEBC.Name = "rdoFormatEBC"
        Me.rdoFormatEBC.Size = New System.Drawing.Size(85, 21)
        Me.rdoFormatEBC.TabIndex = 1
        Me.rdoFormatEBC.Text = "EBCDIC"
        Me.rdoFormatEBC.UseVisualStyleBackColor = True
        '
        'rdoFormatASC
        '
        Me.rdoFormatASC.AutoSize = True
        Me.rdoFormatASC.Checked = True
        Me.rdoFormatASC.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rdoFormatASC.Location = New System.Drawing.Point(13, 39)
        Me.rdoFormatASC.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.rdoFormatASC.Name = "rdoFormatASC"
        Me.rdoFormatASC.Size = New System.Drawing.Size(65, 21)
        Me.rdoFormatASC.TabIndex = 0
        Me.rdoFormatASC.TabStop = True
        Me.rdoFormatASC.Text = "ASCII"
        Me.rdoFormatASC.UseVisualStyleBackColor = True
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.cbxUPPER)
        Me.GroupBox2.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupBox2.Location = New System.Drawing.Point(16, 140)
        Me.GroupBox2.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Padding = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.GroupBox2.Size = New System.Drawing.Size(284, 140)
        Me.GroupBox2.TabIndex = 1
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Rules"
        '
        'cbxUPPER
        '
        Me.cbxUPPER.AutoSize = True
        Me.cbxUPPER.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cbxUPPER.Location = New System.Drawing.Point(13, 36)
        Me.cbxUPPER.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.cbxUPPER.Name = "cbxUPPER"
        Me.cbxUPPER.Size = New System.Drawing.Size(211, 21)
        Me.cbxUPPER.TabIndex = 0
        Me.cbxUPPER.Text = "Check UPPERCASE words"
        Me.cbxUPPER.UseVisualStyleBackColor = True
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.Label1)
        Me.GroupBox3.Controls.Add(Me.txTo)
        Me.GroupBox3.Controls.Add(Me.txFrom)
        Me.GroupBox3.Controls.Add(Me.rdoRange)
        Me.GroupBox3.Controls.Add(Me.rdoPagesAll)
        Me.GroupBox3.Controls.Add(Me.rdoPagesCurr)
        Me.GroupBox3.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupBox3.Location = New System.Drawing.Point(16, 288)
        Me.GroupBox3.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Padding = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.GroupBox3.Size = New System.Drawing.Size(284, 119)
        Me.GroupBox3.TabIndex = 2
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Pages"
        '
        'rdoPagesAll
        '
        Me.rdoPagesAll.AutoSize = True
        Me.rdoPagesAll.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rdoPagesAll.Location = New System.Drawing.Point(13, 53)
        Me.rdoPagesAll.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.rdoPagesAll.Name = "rdoPagesAll"
        Me.rdoPagesAll.Size = New System.Drawing.Size(90, 21)
        Me.rdoPagesAll.TabIndex = 1
        Me.rdoPagesAll.Text = "All Pages"
        Me.rdoPagesAll.UseVisualStyleBackColor = True
        '
        'rdoPagesCurr
        '
        Me.rdoPagesCurr.AutoSize = True
        Me.rdoPagesCurr.Checked = True
        Me.rdoPagesCurr.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rdoPagesCurr.Location = New System.Drawing.Point(13, 25)
        Me.rdoPagesCurr.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.rdoPagesCurr.Name = "rdoPagesCurr"
        Me.rdoPagesCurr.Size = New System.Drawing.Size(116, 21)
        Me.rdoPagesCurr.TabIndex = 0
        Me.rdoPagesCurr.TabStop = True
        Me.rdoPagesCurr.Text = "Current Page"
        Me.rdoPagesCurr.UseVisualStyleBackColor = True
        '
        'Button1
        '
        Me.Button1.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Button1.Location = New System.Drawing.Point(125, 426)
        Me.Button1.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(175, 42)
        Me.Button1.TabIndex = 2
        Me.Button1.Text = "Run Spell-Check"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'GroupBox4
        '
        Me.GroupBox4.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox4.Controls.Add(Me.TreeView1)
        Me.GroupBox4.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupBox4.Location = New System.Drawing.Point(324, 15)
        Me.GroupBox4.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.Padding = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.GroupBox4.Size = New System.Drawing.Size(424, 453)
        Me.GroupBox4.TabIndex = 3
        Me.GroupBox4.TabStop = False
        Me.GroupBox4.Text = "Results"
        '
        'TreeView1
        '
        Me.TreeView1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TreeView1.HideSelection = False
        Me.TreeView1.Location = New System.Drawing.Point(23, 23)
        Me.TreeView1.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.TreeView1.Name = "TreeView1"
        Me.TreeView1.Size = New System.Drawing.Size(377, 409)
        Me.TreeView1.TabIndex = 0
        '
        'Button2
        '
        Me.Button2.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Button2.Location = New System.Drawing.Point(16, 426)
        Me.Button2.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(95, 42)
        Me.Button2.TabIndex = 4
        Me.Button2.Text = "Cancel"
        Me.Button2.UseVisualStyleBackColor = True
        '
        'rdoRange
        '
        Me.rdoRange.AutoSize = True
        Me.rdoRange.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rdoRange.Location = New System.Drawing.Point(13, 82)
        Me.rdoRange.Margin = New System.Windows.Forms.Padding(4)
        Me.rdoRange.Name = "rdoRange"
        Me.rdoRange.Size = New System.Drawing.Size(64, 21)
        Me.rdoRange.TabIndex = 2
        Me.rdoRange.Text = "From"
        Me.rdoRange.UseVisualStyleBackColor = True
        '
        'txFrom
        '
        Me.txFrom.Location = New System.Drawing.Point(99, 78)
        Me.txFrom.Name = "txFrom"
        Me.txFrom.Size = New System.Drawing.Size(68, 25)
        Me.txFrom.TabIndex = 3
        '
        'txTo
        '
        Me.txTo.Location = New System.Drawing.Point(209, 78)
        Me.txTo.Name = "txTo"
        Me.txTo.Size = New System.Drawing.Size(68, 25)
        Me.txTo.TabIndex = 4
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(173, 81)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(23, 17)
        Me.Label1.TabIndex = 5
        Me.Label1.Text = "To"
        '
        'frmSpellCheck
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(764, 482)
        Me.Controls.Add(Me.Button2)
        Me.Controls.Add(Me.GroupBox4)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.Name = "frmSpellCheck"
        Me.Text = "AFPviewer - Spell Check"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.GroupBox4.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents rdoFormatEBC As System.Windows.Forms.RadioButton
    Friend WithEvents rdoFormatASC As System.Windows.Forms.RadioButton
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents cbxUPPER As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents rdoPagesAll As System.Windows.Forms.RadioButton
    Friend WithEvents rdoPagesCurr As System.Windows.Forms.RadioButton
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents GroupBox4 As System.Windows.Forms.GroupBox
    Friend WithEvents TreeView1 As System.Windows.Forms.TreeView
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txTo As System.Windows.Forms.TextBox
    Friend WithEvents txFrom As System.Windows.Forms.TextBox
    Friend WithEvents rdoRange As System.Windows.Forms.RadioButton
End Class
