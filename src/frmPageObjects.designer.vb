<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmPageObjects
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
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.pbxObjects = New System.Windows.Forms.PictureBox()
        Me.SplitContainer2 = New System.Windows.Forms.SplitContainer()
        Me.tvwObjects = New System.Windows.Forms.TreeView()
        Me.lvwObjectProps = New System.Windows.Forms.ListView()
        Me.ColumnHeader2 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader1 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.mnuPgObjects = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.SendToBackToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.BringToFrontToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.BringAllTextToFrontToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        CType(Me.pbxObjects, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.SplitContainer2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer2.Panel1.SuspendLayout()
        Me.SplitContainer2.Panel2.SuspendLayout()
        Me.SplitContainer2.SuspendLayout()
        Me.mnuPgObjects.SuspendLayout()
        Me.SuspendLayout()
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.SplitContainer1.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer1.Name = "SplitContainer1"
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.AutoScroll = True
        Me.SplitContainer1.Panel1.Controls.Add(Me.pbxObjects)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.SplitContainer2)
        Me.SplitContainer1.Size = New System.Drawing.Size(1326, 824)
        Me.SplitContainer1.SplitterDistance = 1047
        Me.SplitContainer1.TabIndex = 0
        '
        'pbxObjects
        '
        Me.pbxObjects.BackColor = System.Drawing.Color.White
        Me.pbxObjects.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.pbxObjects.Location = New System.Drawing.Point(12, 12)
        Me.pbxObjects.Name = "pbxObjects"
        Me.pbxObjects.Size = New System.Drawing.Size(57, 49)
        Me.pbxObjects.TabIndex = 22
        Me.pbxObjects.TabStop = False
        '
        'SplitContainer2
        '
        Me.SplitContainer2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer2.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer2.Name = "SplitContainer2"
        Me.SplitContainer2.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer2.Panel1
        '
        Me.SplitContainer2.Panel1.Controls.Add(Me.tvwObjects)
        '
        'SplitContainer2.Panel2
        '
        Me.SplitContainer2.Panel2.Controls.Add(Me.lvwObjectProps)
        Me.SplitContainer2.Size = New System.Drawing.Size(275, 824)
        Me.SplitContainer2.SplitterDistance = 503
        Me.SplitContainer2.TabIndex = 0
        '
        'tvwObjects
        '
        Me.tvwObjects.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.tvwObjects.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tvwObjects.FullRowSelect = True
        Me.tvwObjects.HideSelection = False
        Me.tvwObjects.Location = New System.Drawing.Point(3, 3)
        Me.tvwObjects.Name = "tvwObjects"
        Me.tvwObjects.Size = New System.Drawing.Size(269, 497)
        Me.tvwObjects.TabIndex = 0
        '
        'lvwObjectProps
        '
        Me.lvwObjectProps.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.lvwObjectProps.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader2, Me.ColumnHeader1})
        Me.lvwObjectProps.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lvwObjectProps.FullRowSelect = True
        Me.lvwObjectProps.GridLines = True
        Me.lvwObjectProps.HideSelection = False
        Me.lvwObjectProps.LabelEdit = True
        Me.lvwObjectProps.Location = New System.Drawing.Point(3, 3)
        Me.lvwObjectProps.MultiSelect = False
        Me.lvwObjectProps.Name = "lvwObjectProps"
        Me.lvwObjectProps.Size = New System.Drawing.Size(269, 311)
        Me.lvwObjectProps.TabIndex = 23
        Me.lvwObjectProps.UseCompatibleStateImageBehavior = False
        Me.lvwObjectProps.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader2
        '
        Me.ColumnHeader2.DisplayIndex = 1
        Me.ColumnHeader2.Text = "Value"
        Me.ColumnHeader2.Width = 121
        '
        'ColumnHeader1
        '
        Me.ColumnHeader1.DisplayIndex = 0
        Me.ColumnHeader1.Text = "Property"
        Me.ColumnHeader1.Width = 102
        '
        'mnuPgObjects
        '
        Me.mnuPgObjects.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.SendToBackToolStripMenuItem, Me.BringToFrontToolStripMenuItem, Me.BringAllTextToFrontToolStripMenuItem})
        Me.mnuPgObjects.Name = "mnuPgObjects"
        Me.mnuPgObjects.Size = New System.Drawing.Size(189, 70)
        '
        'SendToBackToolStripMenuItem
        '
        Me.SendToBackToolStripMenuItem.Name = "SendToBackToolStripMenuItem"
        Me.SendToBackToolStripMenuItem.Size = New System.Drawing.Size(188, 22)
        Me.SendToBackToolStripMenuItem.Text = "Send to Back"
        '
        'BringToFrontToolStripMenuItem
        '
        Me.BringToFrontToolStripMenuItem.Name = "BringToFrontToolStripMenuItem"
        Me.BringToFrontToolStripMenuItem.Size = New System.Drawing.Size(188, 22)
        Me.BringToFrontToolStripMenuItem.Text = "Bring to Front"
        '
        'BringAllTextToFrontToolStripMenuItem
        '
        Me.BringAllTextToFrontToolStripMenuItem.Name = "BringAllTextToFrontToolStripMenuItem"
        Me.BringAllTextToFrontToolStripMenuItem.Size = New System.Drawing.Size(188, 22)
        Me.BringAllTextToFrontToolStripMenuItem.Text = "Bring All Text to Front"
        '
        'frmPageObjects
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1326, 851)
        Me.Controls.Add(Me.SplitContainer1)
        Me.Name = "frmPageObjects"
        Me.ShowInTaskbar = False
        Me.Text = "AFPviewer - Inspect Page Elements"
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1.ResumeLayout(False)
        CType(Me.pbxObjects, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer2.Panel1.ResumeLayout(False)
        Me.SplitContainer2.Panel2.ResumeLayout(False)
        CType(Me.SplitContainer2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer2.ResumeLayout(False)
        Me.mnuPgObjects.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Friend WithEvents tvwObjects As System.Windows.Forms.TreeView
    Public WithEvents pbxObjects As System.Windows.Forms.PictureBox
    Friend WithEvents SplitContainer2 As System.Windows.Forms.SplitContainer
    Friend WithEvents lvwObjectProps As System.Windows.Forms.ListView
    Friend WithEvents ColumnHeader1 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader2 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents mnuPgObjects As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents SendToBackToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents BringToFrontToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents BringAllTextToFrontToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
End Class
