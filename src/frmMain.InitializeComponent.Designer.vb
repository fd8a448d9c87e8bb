Partial Class frmMain
	Inherits System.Windows.Forms.Form
#Region "Windows Form Designer generated code "
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
		Me.TimerSlideShow = New System.Windows.Forms.Timer(Me.components)
		Me.NavTextPgNum = New System.Windows.Forms.TextBox
		Me.HScroll1 = New System.Windows.Forms.HScrollBar
		Me.NavTextPGD = New System.Windows.Forms.TextBox
		Me._navPic_3 = New System.Windows.Forms.PictureBox
		Me._navPic_2 = New System.Windows.Forms.PictureBox
		Me._navPic_1 = New System.Windows.Forms.PictureBox
		Me._navPic_0 = New System.Windows.Forms.PictureBox
		Me.TimerOLEDrop = New System.Windows.Forms.Timer(Me.components)
		Me.TimerProc = New System.Windows.Forms.Timer(Me.components)
		Me.Combo1 = New System.Windows.Forms.ComboBox
		Me.VScroll1 = New System.Windows.Forms.VScrollBar
		Me.Frame1 = New System.Windows.Forms.Panel
		Me.NavSizeLabel = New System.Windows.Forms.Label
		Me.Picture4 = New System.Windows.Forms.PictureBox
		Me.Picture2 = New System.Windows.Forms.Panel
		Me.StatusLabel = New System.Windows.Forms.Label
		Me.Label1 = New System.Windows.Forms.Label
		Me.mnuMRU = New Microsoft.VisualBasic.Compatibility.VB6.ToolStripMenuItemArray(Me.components)
		Me._mnuMRU_0 = New System.Windows.Forms.ToolStripMenuItem
		Me._mnuMRU_1 = New System.Windows.Forms.ToolStripMenuItem
		Me._mnuMRU_2 = New System.Windows.Forms.ToolStripMenuItem
		Me._mnuMRU_3 = New System.Windows.Forms.ToolStripMenuItem
		Me._mnuMRU_4 = New System.Windows.Forms.ToolStripMenuItem
		Me._mnuMRU_5 = New System.Windows.Forms.ToolStripMenuItem
		Me._mnuMRU_6 = New System.Windows.Forms.ToolStripMenuItem
		Me._mnuMRU_7 = New System.Windows.Forms.ToolStripMenuItem
		Me._mnuMRU_8 = New System.Windows.Forms.ToolStripMenuItem
		Me.navPic = New Microsoft.VisualBasic.Compatibility.VB6.PictureBoxArray(Me.components)
		Me.MainMenu1 = New System.Windows.Forms.MenuStrip
		Me.mnuFile = New System.Windows.Forms.ToolStripMenuItem
		Me.mnuFile_Sep1 = New System.Windows.Forms.ToolStripSeparator
		Me.mnuFile_Open = New System.Windows.Forms.ToolStripMenuItem
		Me.mnuFile_OpenRecent = New System.Windows.Forms.ToolStripMenuItem
		Me.mnuFile_Close = New System.Windows.Forms.ToolStripMenuItem
		Me.mnuFile_Sep2 = New System.Windows.Forms.ToolStripSeparator
		Me.mnuFile_Print = New System.Windows.Forms.ToolStripMenuItem
		Me.mnuFile_Print_PageSetup = New System.Windows.Forms.ToolStripMenuItem
		Me.mnuFile_Print_Print = New System.Windows.Forms.ToolStripMenuItem
		Me.mnuFile_Sep3 = New System.Windows.Forms.ToolStripSeparator
		Me.mnuFile_CopyTo = New System.Windows.Forms.ToolStripMenuItem
		Me.mnuFile_MoveTo = New System.Windows.Forms.ToolStripMenuItem
		Me.mnuFile_Delete = New System.Windows.Forms.ToolStripMenuItem
		Me.mnuFile_Sep4 = New System.Windows.Forms.ToolStripSeparator
		Me.mnuFile_FileAssociation = New System.Windows.Forms.ToolStripMenuItem
		Me.mnuFile_Sep5 = New System.Windows.Forms.ToolStripSeparator
		Me.mnuFile_FileProps = New System.Windows.Forms.ToolStripMenuItem
		Me.mnuFile_PageProps = New System.Windows.Forms.ToolStripMenuItem
		Me.mnuFile_ResManager = New System.Windows.Forms.ToolStripMenuItem
		Me.TLEManagerToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
		Me.ThumbnailsMenuItem = New System.Windows.Forms.ToolStripMenuItem
		Me.mnuFile_Sep6 = New System.Windows.Forms.ToolStripSeparator
		Me.mnuFile_Exit = New System.Windows.Forms.ToolStripMenuItem
		Me.mnuFile_Sep7 = New System.Windows.Forms.ToolStripSeparator
		Me.mnuEdit = New System.Windows.Forms.ToolStripMenuItem
		Me.mnuEdit_Sep1 = New System.Windows.Forms.ToolStripSeparator
		Me.mnuEdit_CopyText = New System.Windows.Forms.ToolStripMenuItem
		Me.mnuEdit_CopyImage = New System.Windows.Forms.ToolStripMenuItem
		Me.mnuEdit_Sep2 = New System.Windows.Forms.ToolStripSeparator
		Me.mnuEdit_SelectAll = New System.Windows.Forms.ToolStripMenuItem
		Me.mnuEdit_DeselectAll = New System.Windows.Forms.ToolStripMenuItem
		Me.mnuEdit_Sep3 = New System.Windows.Forms.ToolStripSeparator
		Me.mnuEdit_Find = New System.Windows.Forms.ToolStripMenuItem
		Me.mnuEdit_FindAgain = New System.Windows.Forms.ToolStripMenuItem
		Me.mnuEdit_Sep4 = New System.Windows.Forms.ToolStripSeparator
		Me.mnuEdit_Preferences = New System.Windows.Forms.ToolStripMenuItem
		Me.mnuEdit_Sep5 = New System.Windows.Forms.ToolStripSeparator
		Me.mnuDocument = New System.Windows.Forms.ToolStripMenuItem
		Me.mnuDocument_Sep1 = New System.Windows.Forms.ToolStripSeparator
		Me.mnuDocument_FirstPage = New System.Windows.Forms.ToolStripMenuItem
		Me.mnuDocument_PrevPage = New System.Windows.Forms.ToolStripMenuItem
		Me.mnuDocument_NextPage = New System.Windows.Forms.ToolStripMenuItem
		Me.mnuDocument_LastPage = New System.Windows.Forms.ToolStripMenuItem
		Me.mnuDocument_GoPage = New System.Windows.Forms.ToolStripMenuItem
		Me.mnuDocument_GoOffset = New System.Windows.Forms.ToolStripMenuItem
		Me.mnuDocument_Sep2 = New System.Windows.Forms.ToolStripSeparator
		Me.mnuDocument_ExtractPages = New System.Windows.Forms.ToolStripMenuItem
		Me.mnuDocument_Sep3 = New System.Windows.Forms.ToolStripSeparator
		Me.mnuView = New System.Windows.Forms.ToolStripMenuItem
		Me.mnuView_Sep1 = New System.Windows.Forms.ToolStripSeparator
		Me.mnuView_SSoptions = New System.Windows.Forms.ToolStripMenuItem
		Me.mnuView_SSstart = New System.Windows.Forms.ToolStripMenuItem
		Me.mnuView_Sep2 = New System.Windows.Forms.ToolStripSeparator
		Me.mnuView_Rotate = New System.Windows.Forms.ToolStripMenuItem
		Me.mnuView_Rotate_CW = New System.Windows.Forms.ToolStripMenuItem
		Me.mnuView_Rotate_CCW = New System.Windows.Forms.ToolStripMenuItem
		Me.mnuView_Rotate_180degs = New System.Windows.Forms.ToolStripMenuItem
		Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator
		Me.mnuView_ZoomIn = New System.Windows.Forms.ToolStripMenuItem
		Me.mnuView_ZoomOut = New System.Windows.Forms.ToolStripMenuItem
		Me.mnuView_ZoomTo = New System.Windows.Forms.ToolStripMenuItem
		Me.mnuView_Sep3 = New System.Windows.Forms.ToolStripSeparator
		Me.mnuView_FitWindow = New System.Windows.Forms.ToolStripMenuItem
		Me.mnuView_ActualSize = New System.Windows.Forms.ToolStripMenuItem
		Me.mnuView_FitWidth = New System.Windows.Forms.ToolStripMenuItem
		Me.mnuView_Sep4 = New System.Windows.Forms.ToolStripSeparator
		Me.mnuView_Refresh = New System.Windows.Forms.ToolStripMenuItem
		Me.mnuView_Grid = New System.Windows.Forms.ToolStripMenuItem
		Me.mnuView_Sep5 = New System.Windows.Forms.ToolStripSeparator
		Me.mnuView_ManageOvrs = New System.Windows.Forms.ToolStripMenuItem
		Me.mnuView_SpotColor = New System.Windows.Forms.ToolStripMenuItem
		Me.mnuView_SpotColor_Brown = New System.Windows.Forms.ToolStripMenuItem
		Me.mnuView_Sep6 = New System.Windows.Forms.ToolStripSeparator
		Me.mnuView_OnTop = New System.Windows.Forms.ToolStripMenuItem
		Me.mnuView_Sep7 = New System.Windows.Forms.ToolStripSeparator
		Me.mnuHelp = New System.Windows.Forms.ToolStripMenuItem
		Me.mnuHelp_Sep1 = New System.Windows.Forms.ToolStripSeparator
		Me.mnuHelp_HowTo = New System.Windows.Forms.ToolStripMenuItem
		Me.mnuHelp_Sep2 = New System.Windows.Forms.ToolStripSeparator
		Me.mnuHelp_About = New System.Windows.Forms.ToolStripMenuItem
		Me.mnuHelp_Sep3 = New System.Windows.Forms.ToolStripSeparator
		Me.LabelMousePos = New System.Windows.Forms.Label
        Me.mnuView_SpotColor_Reset = New System.Windows.Forms.ToolStripMenuItem
        CType(Me._navPic_3, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me._navPic_2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me._navPic_1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me._navPic_0, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Frame1.SuspendLayout()
        CType(Me.Picture4, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Picture2.SuspendLayout()
        CType(Me.mnuMRU, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.navPic, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.MainMenu1.SuspendLayout()
        Me.SuspendLayout()
        '
        'TimerSlideShow
        '
        Me.TimerSlideShow.Interval = 1000
        '
        'NavTextPgNum
        '
        Me.NavTextPgNum.AcceptsReturn = True
        Me.NavTextPgNum.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.NavTextPgNum.BackColor = System.Drawing.SystemColors.Window
        Me.NavTextPgNum.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.NavTextPgNum.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.NavTextPgNum.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.NavTextPgNum.ForeColor = System.Drawing.SystemColors.WindowText
        Me.NavTextPgNum.Location = New System.Drawing.Point(38, 387)
        Me.NavTextPgNum.MaxLength = 0
        Me.NavTextPgNum.Name = "NavTextPgNum"
        Me.NavTextPgNum.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.NavTextPgNum.Size = New System.Drawing.Size(55, 13)
        Me.NavTextPgNum.TabIndex = 0
        Me.NavTextPgNum.Text = "0 of 0"
        Me.NavTextPgNum.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'HScroll1
        '
        Me.HScroll1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.HScroll1.Cursor = System.Windows.Forms.Cursors.Default
        Me.HScroll1.LargeChange = 5
        Me.HScroll1.Location = New System.Drawing.Point(201, 385)
        Me.HScroll1.Maximum = 32771
        Me.HScroll1.Name = "HScroll1"
        Me.HScroll1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.HScroll1.Size = New System.Drawing.Size(382, 16)
        Me.HScroll1.TabIndex = 7
        '
        'NavTextPGD
        '
        Me.NavTextPGD.AcceptsReturn = True
        Me.NavTextPGD.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.NavTextPGD.BackColor = System.Drawing.SystemColors.Control
        Me.NavTextPGD.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.NavTextPGD.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.NavTextPGD.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.NavTextPGD.ForeColor = System.Drawing.SystemColors.WindowText
        Me.NavTextPGD.Location = New System.Drawing.Point(128, 386)
        Me.NavTextPGD.MaxLength = 0
        Me.NavTextPGD.Name = "NavTextPGD"
        Me.NavTextPGD.ReadOnly = True
        Me.NavTextPGD.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.NavTextPGD.Size = New System.Drawing.Size(73, 13)
        Me.NavTextPGD.TabIndex = 6
        Me.NavTextPGD.Text = "0 x 0 in"
        Me.NavTextPGD.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        '_navPic_3
        '
        Me._navPic_3.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me._navPic_3.BackColor = System.Drawing.SystemColors.Control
        Me._navPic_3.Cursor = System.Windows.Forms.Cursors.Default
        Me._navPic_3.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me._navPic_3.ForeColor = System.Drawing.SystemColors.WindowText
        Me._navPic_3.Image = CType(resources.GetObject("_navPic_3.Image"), System.Drawing.Image)
        Me.navPic.SetIndex(Me._navPic_3, CType(3, Short))
        Me._navPic_3.Location = New System.Drawing.Point(111, 386)
        Me._navPic_3.Name = "_navPic_3"
        Me._navPic_3.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._navPic_3.Size = New System.Drawing.Size(16, 15)
        Me._navPic_3.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me._navPic_3.TabIndex = 5
        Me._navPic_3.TabStop = False
        '
        '_navPic_2
        '
        Me._navPic_2.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me._navPic_2.BackColor = System.Drawing.SystemColors.Control
        Me._navPic_2.Cursor = System.Windows.Forms.Cursors.Default
        Me._navPic_2.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me._navPic_2.ForeColor = System.Drawing.SystemColors.WindowText
        Me._navPic_2.Image = CType(resources.GetObject("_navPic_2.Image"), System.Drawing.Image)
        Me.navPic.SetIndex(Me._navPic_2, CType(2, Short))
        Me._navPic_2.Location = New System.Drawing.Point(94, 386)
        Me._navPic_2.Name = "_navPic_2"
        Me._navPic_2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._navPic_2.Size = New System.Drawing.Size(16, 15)
        Me._navPic_2.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me._navPic_2.TabIndex = 4
        Me._navPic_2.TabStop = False
        '
        '_navPic_1
        '
        Me._navPic_1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me._navPic_1.BackColor = System.Drawing.SystemColors.Control
        Me._navPic_1.Cursor = System.Windows.Forms.Cursors.Default
        Me._navPic_1.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me._navPic_1.ForeColor = System.Drawing.SystemColors.WindowText
        Me._navPic_1.Image = CType(resources.GetObject("_navPic_1.Image"), System.Drawing.Image)
        Me.navPic.SetIndex(Me._navPic_1, CType(1, Short))
        Me._navPic_1.Location = New System.Drawing.Point(21, 386)
        Me._navPic_1.Name = "_navPic_1"
        Me._navPic_1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._navPic_1.Size = New System.Drawing.Size(16, 15)
        Me._navPic_1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me._navPic_1.TabIndex = 3
        Me._navPic_1.TabStop = False
        '
        '_navPic_0
        '
        Me._navPic_0.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me._navPic_0.BackColor = System.Drawing.SystemColors.Control
        Me._navPic_0.Cursor = System.Windows.Forms.Cursors.Default
        Me._navPic_0.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me._navPic_0.ForeColor = System.Drawing.SystemColors.WindowText
        Me._navPic_0.Image = CType(resources.GetObject("_navPic_0.Image"), System.Drawing.Image)
        Me.navPic.SetIndex(Me._navPic_0, CType(0, Short))
        Me._navPic_0.Location = New System.Drawing.Point(4, 386)
        Me._navPic_0.Name = "_navPic_0"
        Me._navPic_0.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._navPic_0.Size = New System.Drawing.Size(16, 15)
        Me._navPic_0.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me._navPic_0.TabIndex = 2
        Me._navPic_0.TabStop = False
        '
        'TimerOLEDrop
        '
        Me.TimerOLEDrop.Enabled = True
        Me.TimerOLEDrop.Interval = 500
        '
        'TimerProc
        '
        Me.TimerProc.Enabled = True
        Me.TimerProc.Interval = 340
        '
        'Combo1
        '
        Me.Combo1.BackColor = System.Drawing.SystemColors.Window
        Me.Combo1.Cursor = System.Windows.Forms.Cursors.Default
        Me.Combo1.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Combo1.ForeColor = System.Drawing.SystemColors.WindowText
        Me.Combo1.Location = New System.Drawing.Point(301, 3)
        Me.Combo1.Name = "Combo1"
        Me.Combo1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Combo1.Size = New System.Drawing.Size(85, 22)
        Me.Combo1.TabIndex = 14
        '
        'VScroll1
        '
        Me.VScroll1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.VScroll1.Cursor = System.Windows.Forms.Cursors.Default
        Me.VScroll1.LargeChange = 5
        Me.VScroll1.Location = New System.Drawing.Point(582, 28)
        Me.VScroll1.Maximum = 404
        Me.VScroll1.Name = "VScroll1"
        Me.VScroll1.Size = New System.Drawing.Size(16, 357)
        Me.VScroll1.TabIndex = 9
        '
        'Frame1
        '
        Me.Frame1.AllowDrop = True
        Me.Frame1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Frame1.BackColor = System.Drawing.SystemColors.AppWorkspace
        Me.Frame1.Controls.Add(Me.NavSizeLabel)
        Me.Frame1.Controls.Add(Me.Picture4)
        Me.Frame1.Controls.Add(Me.Picture2)
        Me.Frame1.Cursor = System.Windows.Forms.Cursors.Default
        Me.Frame1.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Frame1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Frame1.Location = New System.Drawing.Point(2, 28)
        Me.Frame1.Name = "Frame1"
        Me.Frame1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Frame1.Size = New System.Drawing.Size(580, 357)
        Me.Frame1.TabIndex = 17
        '
        'NavSizeLabel
        '
        Me.NavSizeLabel.AutoSize = True
        Me.NavSizeLabel.Location = New System.Drawing.Point(134, 172)
        Me.NavSizeLabel.Name = "NavSizeLabel"
        Me.NavSizeLabel.Size = New System.Drawing.Size(39, 14)
        Me.NavSizeLabel.TabIndex = 20
        Me.NavSizeLabel.Text = "Label2"
        Me.NavSizeLabel.Visible = False
        '
        'Picture4
        '
        Me.Picture4.BackColor = System.Drawing.SystemColors.AppWorkspace
        Me.Picture4.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.Picture4.Location = New System.Drawing.Point(16, 16)
        Me.Picture4.Name = "Picture4"
        Me.Picture4.Size = New System.Drawing.Size(57, 49)
        Me.Picture4.TabIndex = 19
        Me.Picture4.TabStop = False
        '
        'Picture2
        '
        Me.Picture2.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Picture2.BackColor = System.Drawing.SystemColors.Info
        Me.Picture2.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Picture2.Controls.Add(Me.StatusLabel)
        Me.Picture2.Cursor = System.Windows.Forms.Cursors.Default
        Me.Picture2.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Picture2.ForeColor = System.Drawing.SystemColors.WindowText
        Me.Picture2.Location = New System.Drawing.Point(309, 329)
        Me.Picture2.Name = "Picture2"
        Me.Picture2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Picture2.Size = New System.Drawing.Size(271, 23)
        Me.Picture2.TabIndex = 18
        Me.Picture2.TabStop = True
        Me.Picture2.Visible = False
        '
        'StatusLabel
        '
        Me.StatusLabel.AutoSize = True
        Me.StatusLabel.BackColor = System.Drawing.SystemColors.Info
        Me.StatusLabel.Cursor = System.Windows.Forms.Cursors.Default
        Me.StatusLabel.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.StatusLabel.ForeColor = System.Drawing.SystemColors.InfoText
        Me.StatusLabel.Location = New System.Drawing.Point(6, 3)
        Me.StatusLabel.Name = "StatusLabel"
        Me.StatusLabel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.StatusLabel.Size = New System.Drawing.Size(39, 14)
        Me.StatusLabel.TabIndex = 19
        Me.StatusLabel.Text = "Label2"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.Label1.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label1.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.ForeColor = System.Drawing.SystemColors.WindowText
        Me.Label1.Location = New System.Drawing.Point(246, 6)
        Me.Label1.Name = "Label1"
        Me.Label1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label1.Size = New System.Drawing.Size(42, 13)
        Me.Label1.TabIndex = 16
        Me.Label1.Text = "Zoom:"
        '
        '_mnuMRU_0
        '
        Me.mnuMRU.SetIndex(Me._mnuMRU_0, CType(0, Short))
        Me._mnuMRU_0.Name = "_mnuMRU_0"
        Me._mnuMRU_0.Size = New System.Drawing.Size(127, 22)
        Me._mnuMRU_0.Text = "mnuMRU"
        '
        '_mnuMRU_1
        '
        Me.mnuMRU.SetIndex(Me._mnuMRU_1, CType(1, Short))
        Me._mnuMRU_1.Name = "_mnuMRU_1"
        Me._mnuMRU_1.Size = New System.Drawing.Size(127, 22)
        Me._mnuMRU_1.Text = "mnuMRU"
        '
        '_mnuMRU_2
        '
        Me.mnuMRU.SetIndex(Me._mnuMRU_2, CType(2, Short))
        Me._mnuMRU_2.Name = "_mnuMRU_2"
        Me._mnuMRU_2.Size = New System.Drawing.Size(127, 22)
        Me._mnuMRU_2.Text = "mnuMRU"
        '
        '_mnuMRU_3
        '
        Me.mnuMRU.SetIndex(Me._mnuMRU_3, CType(3, Short))
        Me._mnuMRU_3.Name = "_mnuMRU_3"
        Me._mnuMRU_3.Size = New System.Drawing.Size(127, 22)
        Me._mnuMRU_3.Text = "mnuMRU"
        '
        '_mnuMRU_4
        '
        Me.mnuMRU.SetIndex(Me._mnuMRU_4, CType(4, Short))
        Me._mnuMRU_4.Name = "_mnuMRU_4"
        Me._mnuMRU_4.Size = New System.Drawing.Size(127, 22)
        Me._mnuMRU_4.Text = "mnuMRU"
        '
        '_mnuMRU_5
        '
        Me.mnuMRU.SetIndex(Me._mnuMRU_5, CType(5, Short))
        Me._mnuMRU_5.Name = "_mnuMRU_5"
        Me._mnuMRU_5.Size = New System.Drawing.Size(127, 22)
        Me._mnuMRU_5.Text = "mnuMRU"
        '
        '_mnuMRU_6
        '
        Me.mnuMRU.SetIndex(Me._mnuMRU_6, CType(6, Short))
        Me._mnuMRU_6.Name = "_mnuMRU_6"
        Me._mnuMRU_6.Size = New System.Drawing.Size(127, 22)
        Me._mnuMRU_6.Text = "mnuMRU"
        '
        '_mnuMRU_7
        '
        Me.mnuMRU.SetIndex(Me._mnuMRU_7, CType(7, Short))
        Me._mnuMRU_7.Name = "_mnuMRU_7"
        Me._mnuMRU_7.Size = New System.Drawing.Size(127, 22)
        Me._mnuMRU_7.Text = "mnuMRU"
        '
        '_mnuMRU_8
        '
        Me.mnuMRU.SetIndex(Me._mnuMRU_8, CType(8, Short))
        Me._mnuMRU_8.Name = "_mnuMRU_8"
        Me._mnuMRU_8.Size = New System.Drawing.Size(127, 22)
        Me._mnuMRU_8.Text = "mnuMRU"
        '
        'MainMenu1
        '
        Me.MainMenu1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuFile, Me.mnuEdit, Me.mnuDocument, Me.mnuView, Me.mnuHelp})
        Me.MainMenu1.Location = New System.Drawing.Point(0, 0)
        Me.MainMenu1.Name = "MainMenu1"
        Me.MainMenu1.Size = New System.Drawing.Size(598, 24)
        Me.MainMenu1.TabIndex = 22
        '
        'mnuFile
        '
        Me.mnuFile.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuFile_Sep1, Me.mnuFile_Open, Me.mnuFile_OpenRecent, Me.mnuFile_Close, Me.mnuFile_Sep2, Me.mnuFile_Print, Me.mnuFile_Sep3, Me.mnuFile_CopyTo, Me.mnuFile_MoveTo, Me.mnuFile_Delete, Me.mnuFile_Sep4, Me.mnuFile_FileAssociation, Me.mnuFile_Sep5, Me.mnuFile_FileProps, Me.mnuFile_PageProps, Me.mnuFile_ResManager, Me.TLEManagerToolStripMenuItem, Me.ThumbnailsMenuItem, Me.mnuFile_Sep6, Me.mnuFile_Exit, Me.mnuFile_Sep7})
        Me.mnuFile.Name = "mnuFile"
        Me.mnuFile.Size = New System.Drawing.Size(35, 20)
        Me.mnuFile.Text = "&File"
        '
        'mnuFile_Sep1
        '
        Me.mnuFile_Sep1.Name = "mnuFile_Sep1"
        Me.mnuFile_Sep1.Size = New System.Drawing.Size(203, 6)
        '
        'mnuFile_Open
        '
        Me.mnuFile_Open.Name = "mnuFile_Open"
        Me.mnuFile_Open.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.O), System.Windows.Forms.Keys)
        Me.mnuFile_Open.Size = New System.Drawing.Size(206, 22)
        Me.mnuFile_Open.Text = "&Open..."
        '
        'mnuFile_OpenRecent
        '
        Me.mnuFile_OpenRecent.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me._mnuMRU_0, Me._mnuMRU_1, Me._mnuMRU_2, Me._mnuMRU_3, Me._mnuMRU_4, Me._mnuMRU_5, Me._mnuMRU_6, Me._mnuMRU_7, Me._mnuMRU_8})
        Me.mnuFile_OpenRecent.Name = "mnuFile_OpenRecent"
        Me.mnuFile_OpenRecent.Size = New System.Drawing.Size(206, 22)
        Me.mnuFile_OpenRecent.Text = "Open R&ecent"
        '
        'mnuFile_Close
        '
        Me.mnuFile_Close.Name = "mnuFile_Close"
        Me.mnuFile_Close.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.W), System.Windows.Forms.Keys)
        Me.mnuFile_Close.Size = New System.Drawing.Size(206, 22)
        Me.mnuFile_Close.Text = "&Close"
        '
        'mnuFile_Sep2
        '
        Me.mnuFile_Sep2.Name = "mnuFile_Sep2"
        Me.mnuFile_Sep2.Size = New System.Drawing.Size(203, 6)
        '
        'mnuFile_Print
        '
        Me.mnuFile_Print.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuFile_Print_PageSetup, Me.mnuFile_Print_Print})
        Me.mnuFile_Print.Name = "mnuFile_Print"
        Me.mnuFile_Print.Size = New System.Drawing.Size(206, 22)
        Me.mnuFile_Print.Text = "Printing"
        '
        'mnuFile_Print_PageSetup
        '
        Me.mnuFile_Print_PageSetup.Name = "mnuFile_Print_PageSetup"
        Me.mnuFile_Print_PageSetup.Size = New System.Drawing.Size(157, 22)
        Me.mnuFile_Print_PageSetup.Text = "Page Setup..."
        '
        'mnuFile_Print_Print
        '
        Me.mnuFile_Print_Print.Name = "mnuFile_Print_Print"
        Me.mnuFile_Print_Print.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.P), System.Windows.Forms.Keys)
        Me.mnuFile_Print_Print.Size = New System.Drawing.Size(157, 22)
        Me.mnuFile_Print_Print.Text = "Print..."
        '
        'mnuFile_Sep3
        '
        Me.mnuFile_Sep3.Name = "mnuFile_Sep3"
        Me.mnuFile_Sep3.Size = New System.Drawing.Size(203, 6)
        '
        'mnuFile_CopyTo
        '
        Me.mnuFile_CopyTo.Name = "mnuFile_CopyTo"
        Me.mnuFile_CopyTo.Size = New System.Drawing.Size(206, 22)
        Me.mnuFile_CopyTo.Text = "Copy File To..."
        '
        'mnuFile_MoveTo
        '
        Me.mnuFile_MoveTo.Name = "mnuFile_MoveTo"
        Me.mnuFile_MoveTo.Size = New System.Drawing.Size(206, 22)
        Me.mnuFile_MoveTo.Text = "Move File To..."
        '
        'mnuFile_Delete
        '
        Me.mnuFile_Delete.Name = "mnuFile_Delete"
        Me.mnuFile_Delete.Size = New System.Drawing.Size(206, 22)
        Me.mnuFile_Delete.Text = "Delete File..."
        '
        'mnuFile_Sep4
        '
        Me.mnuFile_Sep4.Name = "mnuFile_Sep4"
        Me.mnuFile_Sep4.Size = New System.Drawing.Size(203, 6)
        '
        'mnuFile_FileAssociation
        '
        Me.mnuFile_FileAssociation.Name = "mnuFile_FileAssociation"
        Me.mnuFile_FileAssociation.Size = New System.Drawing.Size(206, 22)
        Me.mnuFile_FileAssociation.Text = "Create File Associa&tion..."
        '
        'mnuFile_Sep5
        '
        Me.mnuFile_Sep5.Name = "mnuFile_Sep5"
        Me.mnuFile_Sep5.Size = New System.Drawing.Size(203, 6)
        '
        'mnuFile_FileProps
        '
        Me.mnuFile_FileProps.Name = "mnuFile_FileProps"
        Me.mnuFile_FileProps.Size = New System.Drawing.Size(206, 22)
        Me.mnuFile_FileProps.Text = "&File Properties..."
        '
        'mnuFile_PageProps
        '
        Me.mnuFile_PageProps.Name = "mnuFile_PageProps"
        Me.mnuFile_PageProps.Size = New System.Drawing.Size(206, 22)
        Me.mnuFile_PageProps.Text = "Pa&ge Properties..."
        '
        'mnuFile_ResManager
        '
        Me.mnuFile_ResManager.Name = "mnuFile_ResManager"
        Me.mnuFile_ResManager.Size = New System.Drawing.Size(206, 22)
        Me.mnuFile_ResManager.Text = "&Resource Manager..."
        '
        'TLEManagerToolStripMenuItem
        '
        Me.TLEManagerToolStripMenuItem.Name = "TLEManagerToolStripMenuItem"
        Me.TLEManagerToolStripMenuItem.Size = New System.Drawing.Size(206, 22)
        Me.TLEManagerToolStripMenuItem.Text = "T&LE Browser..."
        '
        'ThumbnailsMenuItem
        '
        Me.ThumbnailsMenuItem.Name = "ThumbnailsMenuItem"
        Me.ThumbnailsMenuItem.Size = New System.Drawing.Size(206, 22)
        Me.ThumbnailsMenuItem.Text = "Th&umbnails..."
        '
        'mnuFile_Sep6
        '
        Me.mnuFile_Sep6.Name = "mnuFile_Sep6"
        Me.mnuFile_Sep6.Size = New System.Drawing.Size(203, 6)
        '
        'mnuFile_Exit
        '
        Me.mnuFile_Exit.Name = "mnuFile_Exit"
        Me.mnuFile_Exit.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.Q), System.Windows.Forms.Keys)
        Me.mnuFile_Exit.Size = New System.Drawing.Size(206, 22)
        Me.mnuFile_Exit.Text = "E&xit"
        '
        'mnuFile_Sep7
        '
        Me.mnuFile_Sep7.Name = "mnuFile_Sep7"
        Me.mnuFile_Sep7.Size = New System.Drawing.Size(203, 6)
        '
        'mnuEdit
        '
        Me.mnuEdit.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuEdit_Sep1, Me.mnuEdit_CopyText, Me.mnuEdit_CopyImage, Me.mnuEdit_Sep2, Me.mnuEdit_SelectAll, Me.mnuEdit_DeselectAll, Me.mnuEdit_Sep3, Me.mnuEdit_Find, Me.mnuEdit_FindAgain, Me.mnuEdit_Sep4, Me.mnuEdit_Preferences, Me.mnuEdit_Sep5})
        Me.mnuEdit.Name = "mnuEdit"
        Me.mnuEdit.Size = New System.Drawing.Size(37, 20)
        Me.mnuEdit.Text = "&Edit"
        '
        'mnuEdit_Sep1
        '
        Me.mnuEdit_Sep1.Name = "mnuEdit_Sep1"
        Me.mnuEdit_Sep1.Size = New System.Drawing.Size(206, 6)
        '
        'mnuEdit_CopyText
        '
        Me.mnuEdit_CopyText.Name = "mnuEdit_CopyText"
        Me.mnuEdit_CopyText.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.C), System.Windows.Forms.Keys)
        Me.mnuEdit_CopyText.Size = New System.Drawing.Size(209, 22)
        Me.mnuEdit_CopyText.Text = "&Copy Text"
        '
        'mnuEdit_CopyImage
        '
        Me.mnuEdit_CopyImage.Name = "mnuEdit_CopyImage"
        Me.mnuEdit_CopyImage.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.I), System.Windows.Forms.Keys)
        Me.mnuEdit_CopyImage.Size = New System.Drawing.Size(209, 22)
        Me.mnuEdit_CopyImage.Text = "Copy Image"
        '
        'mnuEdit_Sep2
        '
        Me.mnuEdit_Sep2.Name = "mnuEdit_Sep2"
        Me.mnuEdit_Sep2.Size = New System.Drawing.Size(206, 6)
        '
        'mnuEdit_SelectAll
        '
        Me.mnuEdit_SelectAll.Name = "mnuEdit_SelectAll"
        Me.mnuEdit_SelectAll.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.A), System.Windows.Forms.Keys)
        Me.mnuEdit_SelectAll.Size = New System.Drawing.Size(209, 22)
        Me.mnuEdit_SelectAll.Text = "Select &All"
        '
        'mnuEdit_DeselectAll
        '
        Me.mnuEdit_DeselectAll.Name = "mnuEdit_DeselectAll"
        Me.mnuEdit_DeselectAll.ShortcutKeys = CType(((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.Shift) _
                    Or System.Windows.Forms.Keys.A), System.Windows.Forms.Keys)
        Me.mnuEdit_DeselectAll.Size = New System.Drawing.Size(209, 22)
        Me.mnuEdit_DeselectAll.Text = "D&eselect All"
        '
        'mnuEdit_Sep3
        '
        Me.mnuEdit_Sep3.Name = "mnuEdit_Sep3"
        Me.mnuEdit_Sep3.Size = New System.Drawing.Size(206, 6)
        '
        'mnuEdit_Find
        '
        Me.mnuEdit_Find.Name = "mnuEdit_Find"
        Me.mnuEdit_Find.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.F), System.Windows.Forms.Keys)
        Me.mnuEdit_Find.Size = New System.Drawing.Size(209, 22)
        Me.mnuEdit_Find.Text = "&Find..."
        '
        'mnuEdit_FindAgain
        '
        Me.mnuEdit_FindAgain.Name = "mnuEdit_FindAgain"
        Me.mnuEdit_FindAgain.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.G), System.Windows.Forms.Keys)
        Me.mnuEdit_FindAgain.Size = New System.Drawing.Size(209, 22)
        Me.mnuEdit_FindAgain.Text = "Find &Again"
        '
        'mnuEdit_Sep4
        '
        Me.mnuEdit_Sep4.Name = "mnuEdit_Sep4"
        Me.mnuEdit_Sep4.Size = New System.Drawing.Size(206, 6)
        '
        'mnuEdit_Preferences
        '
        Me.mnuEdit_Preferences.Name = "mnuEdit_Preferences"
        Me.mnuEdit_Preferences.Size = New System.Drawing.Size(209, 22)
        Me.mnuEdit_Preferences.Text = "&Preferences..."
        '
        'mnuEdit_Sep5
        '
        Me.mnuEdit_Sep5.Name = "mnuEdit_Sep5"
        Me.mnuEdit_Sep5.Size = New System.Drawing.Size(206, 6)
        '
        'mnuDocument
        '
        Me.mnuDocument.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuDocument_Sep1, Me.mnuDocument_FirstPage, Me.mnuDocument_PrevPage, Me.mnuDocument_NextPage, Me.mnuDocument_LastPage, Me.mnuDocument_GoPage, Me.mnuDocument_GoOffset, Me.mnuDocument_Sep2, Me.mnuDocument_ExtractPages, Me.mnuDocument_Sep3})
        Me.mnuDocument.Name = "mnuDocument"
        Me.mnuDocument.Size = New System.Drawing.Size(67, 20)
        Me.mnuDocument.Text = "&Document"
        '
        'mnuDocument_Sep1
        '
        Me.mnuDocument_Sep1.Name = "mnuDocument_Sep1"
        Me.mnuDocument_Sep1.Size = New System.Drawing.Size(216, 6)
        '
        'mnuDocument_FirstPage
        '
        Me.mnuDocument_FirstPage.Name = "mnuDocument_FirstPage"
        Me.mnuDocument_FirstPage.ShortcutKeys = CType(((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.Shift) _
                    Or System.Windows.Forms.Keys.Left), System.Windows.Forms.Keys)
        Me.mnuDocument_FirstPage.Size = New System.Drawing.Size(219, 22)
        Me.mnuDocument_FirstPage.Text = "&First Page"
        '
        'mnuDocument_PrevPage
        '
        Me.mnuDocument_PrevPage.Name = "mnuDocument_PrevPage"
        Me.mnuDocument_PrevPage.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.Left), System.Windows.Forms.Keys)
        Me.mnuDocument_PrevPage.Size = New System.Drawing.Size(219, 22)
        Me.mnuDocument_PrevPage.Text = "P&revious Page"
        '
        'mnuDocument_NextPage
        '
        Me.mnuDocument_NextPage.Name = "mnuDocument_NextPage"
        Me.mnuDocument_NextPage.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.Right), System.Windows.Forms.Keys)
        Me.mnuDocument_NextPage.Size = New System.Drawing.Size(219, 22)
        Me.mnuDocument_NextPage.Text = "&Next Page"
        '
        'mnuDocument_LastPage
        '
        Me.mnuDocument_LastPage.Name = "mnuDocument_LastPage"
        Me.mnuDocument_LastPage.ShortcutKeys = CType(((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.Shift) _
                    Or System.Windows.Forms.Keys.Right), System.Windows.Forms.Keys)
        Me.mnuDocument_LastPage.Size = New System.Drawing.Size(219, 22)
        Me.mnuDocument_LastPage.Text = "&Last Page"
        '
        'mnuDocument_GoPage
        '
        Me.mnuDocument_GoPage.Name = "mnuDocument_GoPage"
        Me.mnuDocument_GoPage.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.N), System.Windows.Forms.Keys)
        Me.mnuDocument_GoPage.Size = New System.Drawing.Size(219, 22)
        Me.mnuDocument_GoPage.Text = "Go To &Page..."
        '
        'mnuDocument_GoOffset
        '
        Me.mnuDocument_GoOffset.Name = "mnuDocument_GoOffset"
        Me.mnuDocument_GoOffset.Size = New System.Drawing.Size(219, 22)
        Me.mnuDocument_GoOffset.Text = "Go To &Offset..."
        '
        'mnuDocument_Sep2
        '
        Me.mnuDocument_Sep2.Name = "mnuDocument_Sep2"
        Me.mnuDocument_Sep2.Size = New System.Drawing.Size(216, 6)
        '
        'mnuDocument_ExtractPages
        '
        Me.mnuDocument_ExtractPages.Name = "mnuDocument_ExtractPages"
        Me.mnuDocument_ExtractPages.Size = New System.Drawing.Size(219, 22)
        Me.mnuDocument_ExtractPages.Text = "E&xtract Pages..."
        '
        'mnuDocument_Sep3
        '
        Me.mnuDocument_Sep3.Name = "mnuDocument_Sep3"
        Me.mnuDocument_Sep3.Size = New System.Drawing.Size(216, 6)
        '
        'mnuView
        '
        Me.mnuView.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuView_Sep1, Me.mnuView_SSoptions, Me.mnuView_SSstart, Me.mnuView_Sep2, Me.mnuView_Rotate, Me.ToolStripSeparator1, Me.mnuView_ZoomIn, Me.mnuView_ZoomOut, Me.mnuView_ZoomTo, Me.mnuView_Sep3, Me.mnuView_FitWindow, Me.mnuView_ActualSize, Me.mnuView_FitWidth, Me.mnuView_Sep4, Me.mnuView_Refresh, Me.mnuView_Grid, Me.mnuView_Sep5, Me.mnuView_ManageOvrs, Me.mnuView_SpotColor, Me.mnuView_Sep6, Me.mnuView_OnTop, Me.mnuView_Sep7})
        Me.mnuView.Name = "mnuView"
        Me.mnuView.Size = New System.Drawing.Size(41, 20)
        Me.mnuView.Text = "&View"
        '
        'mnuView_Sep1
        '
        Me.mnuView_Sep1.Name = "mnuView_Sep1"
        Me.mnuView_Sep1.Size = New System.Drawing.Size(237, 6)
        '
        'mnuView_SSoptions
        '
        Me.mnuView_SSoptions.Name = "mnuView_SSoptions"
        Me.mnuView_SSoptions.Size = New System.Drawing.Size(240, 22)
        Me.mnuView_SSoptions.Text = "Slideshow O&ptions..."
        '
        'mnuView_SSstart
        '
        Me.mnuView_SSstart.Name = "mnuView_SSstart"
        Me.mnuView_SSstart.Size = New System.Drawing.Size(240, 22)
        Me.mnuView_SSstart.Text = "Run &Slideshow"
        '
        'mnuView_Sep2
        '
        Me.mnuView_Sep2.Name = "mnuView_Sep2"
        Me.mnuView_Sep2.Size = New System.Drawing.Size(237, 6)
        '
        'mnuView_Rotate
        '
        Me.mnuView_Rotate.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuView_Rotate_CW, Me.mnuView_Rotate_CCW, Me.mnuView_Rotate_180degs})
        Me.mnuView_Rotate.Name = "mnuView_Rotate"
        Me.mnuView_Rotate.Size = New System.Drawing.Size(240, 22)
        Me.mnuView_Rotate.Text = "Rotat&e"
        '
        'mnuView_Rotate_CW
        '
        Me.mnuView_Rotate_CW.Name = "mnuView_Rotate_CW"
        Me.mnuView_Rotate_CW.Size = New System.Drawing.Size(185, 22)
        Me.mnuView_Rotate_CW.Text = "Clock&wise 90"
        '
        'mnuView_Rotate_CCW
        '
        Me.mnuView_Rotate_CCW.Name = "mnuView_Rotate_CCW"
        Me.mnuView_Rotate_CCW.Size = New System.Drawing.Size(185, 22)
        Me.mnuView_Rotate_CCW.Text = "Counter&Clockwise 90"
        '
        'mnuView_Rotate_180degs
        '
        Me.mnuView_Rotate_180degs.Name = "mnuView_Rotate_180degs"
        Me.mnuView_Rotate_180degs.Size = New System.Drawing.Size(185, 22)
        Me.mnuView_Rotate_180degs.Text = "180 &degrees"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(237, 6)
        '
        'mnuView_ZoomIn
        '
        Me.mnuView_ZoomIn.Name = "mnuView_ZoomIn"
        Me.mnuView_ZoomIn.ShortcutKeyDisplayString = "Ctrl++"
        Me.mnuView_ZoomIn.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.Oemplus), System.Windows.Forms.Keys)
        Me.mnuView_ZoomIn.Size = New System.Drawing.Size(240, 22)
        Me.mnuView_ZoomIn.Text = "Zoom &In"
        '
        'mnuView_ZoomOut
        '
        Me.mnuView_ZoomOut.Name = "mnuView_ZoomOut"
        Me.mnuView_ZoomOut.ShortcutKeyDisplayString = "Ctrl+-"
        Me.mnuView_ZoomOut.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.OemMinus), System.Windows.Forms.Keys)
        Me.mnuView_ZoomOut.Size = New System.Drawing.Size(240, 22)
        Me.mnuView_ZoomOut.Text = "Zoo&m Out"
        '
        'mnuView_ZoomTo
        '
        Me.mnuView_ZoomTo.Name = "mnuView_ZoomTo"
        Me.mnuView_ZoomTo.ShortcutKeyDisplayString = ""
        Me.mnuView_ZoomTo.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.M), System.Windows.Forms.Keys)
        Me.mnuView_ZoomTo.Size = New System.Drawing.Size(240, 22)
        Me.mnuView_ZoomTo.Text = "&Zoom To..."
        '
        'mnuView_Sep3
        '
        Me.mnuView_Sep3.Name = "mnuView_Sep3"
        Me.mnuView_Sep3.Size = New System.Drawing.Size(237, 6)
        '
        'mnuView_FitWindow
        '
        Me.mnuView_FitWindow.Name = "mnuView_FitWindow"
        Me.mnuView_FitWindow.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.D0), System.Windows.Forms.Keys)
        Me.mnuView_FitWindow.Size = New System.Drawing.Size(240, 22)
        Me.mnuView_FitWindow.Text = "Fit in Win&dow"
        '
        'mnuView_ActualSize
        '
        Me.mnuView_ActualSize.Name = "mnuView_ActualSize"
        Me.mnuView_ActualSize.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.D1), System.Windows.Forms.Keys)
        Me.mnuView_ActualSize.Size = New System.Drawing.Size(240, 22)
        Me.mnuView_ActualSize.Text = "Act&ual Size"
        '
        'mnuView_FitWidth
        '
        Me.mnuView_FitWidth.Name = "mnuView_FitWidth"
        Me.mnuView_FitWidth.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.D2), System.Windows.Forms.Keys)
        Me.mnuView_FitWidth.Size = New System.Drawing.Size(240, 22)
        Me.mnuView_FitWidth.Text = "&Fit Width"
        '
        'mnuView_Sep4
        '
        Me.mnuView_Sep4.Name = "mnuView_Sep4"
        Me.mnuView_Sep4.Size = New System.Drawing.Size(237, 6)
        '
        'mnuView_Refresh
        '
        Me.mnuView_Refresh.Name = "mnuView_Refresh"
        Me.mnuView_Refresh.ShortcutKeys = System.Windows.Forms.Keys.F5
        Me.mnuView_Refresh.Size = New System.Drawing.Size(240, 22)
        Me.mnuView_Refresh.Text = "&Refresh Page"
        '
        'mnuView_Grid
        '
        Me.mnuView_Grid.Name = "mnuView_Grid"
        Me.mnuView_Grid.ShortcutKeyDisplayString = ""
        Me.mnuView_Grid.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.U), System.Windows.Forms.Keys)
        Me.mnuView_Grid.Size = New System.Drawing.Size(240, 22)
        Me.mnuView_Grid.Text = "&Grid"
        '
        'mnuView_Sep5
        '
        Me.mnuView_Sep5.Name = "mnuView_Sep5"
        Me.mnuView_Sep5.Size = New System.Drawing.Size(237, 6)
        '
        'mnuView_ManageOvrs
        '
        Me.mnuView_ManageOvrs.Name = "mnuView_ManageOvrs"
        Me.mnuView_ManageOvrs.Size = New System.Drawing.Size(240, 22)
        Me.mnuView_ManageOvrs.Text = "Manage Overlays..."
        '
        'mnuView_SpotColor
        '
        Me.mnuView_SpotColor.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuView_SpotColor_Brown, Me.mnuView_SpotColor_Reset})
        Me.mnuView_SpotColor.Name = "mnuView_SpotColor"
        Me.mnuView_SpotColor.Size = New System.Drawing.Size(240, 22)
        Me.mnuView_SpotColor.Text = "Spot Color"
        '
        'mnuView_SpotColor_Brown
        '
        Me.mnuView_SpotColor_Brown.Name = "mnuView_SpotColor_Brown"
        Me.mnuView_SpotColor_Brown.Size = New System.Drawing.Size(200, 22)
        Me.mnuView_SpotColor_Brown.Text = "MODCA:Brown = Brown"
        '
        'mnuView_Sep6
        '
        Me.mnuView_Sep6.Name = "mnuView_Sep6"
        Me.mnuView_Sep6.Size = New System.Drawing.Size(237, 6)
        '
        'mnuView_OnTop
        '
        Me.mnuView_OnTop.Name = "mnuView_OnTop"
        Me.mnuView_OnTop.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.J), System.Windows.Forms.Keys)
        Me.mnuView_OnTop.Size = New System.Drawing.Size(240, 22)
        Me.mnuView_OnTop.Text = "Keep this window &OnTop"
        '
        'mnuView_Sep7
        '
        Me.mnuView_Sep7.Name = "mnuView_Sep7"
        Me.mnuView_Sep7.Size = New System.Drawing.Size(237, 6)
        '
        'mnuHelp
        '
        Me.mnuHelp.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuHelp_Sep1, Me.mnuHelp_HowTo, Me.mnuHelp_Sep2, Me.mnuHelp_About, Me.mnuHelp_Sep3})
        Me.mnuHelp.Name = "mnuHelp"
        Me.mnuHelp.Size = New System.Drawing.Size(40, 20)
        Me.mnuHelp.Text = "&Help"
        '
        'mnuHelp_Sep1
        '
        Me.mnuHelp_Sep1.Name = "mnuHelp_Sep1"
        Me.mnuHelp_Sep1.Size = New System.Drawing.Size(199, 6)
        '
        'mnuHelp_HowTo
        '
        Me.mnuHelp_HowTo.Name = "mnuHelp_HowTo"
        Me.mnuHelp_HowTo.Size = New System.Drawing.Size(202, 22)
        Me.mnuHelp_HowTo.Text = "How to &use this program"
        '
        'mnuHelp_Sep2
        '
        Me.mnuHelp_Sep2.Name = "mnuHelp_Sep2"
        Me.mnuHelp_Sep2.Size = New System.Drawing.Size(199, 6)
        '
        'mnuHelp_About
        '
        Me.mnuHelp_About.Name = "mnuHelp_About"
        Me.mnuHelp_About.Size = New System.Drawing.Size(202, 22)
        Me.mnuHelp_About.Text = "&About this program..."
        '
        'mnuHelp_Sep3
        '
        Me.mnuHelp_Sep3.Name = "mnuHelp_Sep3"
        Me.mnuHelp_Sep3.Size = New System.Drawing.Size(199, 6)
        '
        'LabelMousePos
        '
        Me.LabelMousePos.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LabelMousePos.AutoSize = True
        Me.LabelMousePos.BackColor = System.Drawing.SystemColors.Control
        Me.LabelMousePos.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.LabelMousePos.Cursor = System.Windows.Forms.Cursors.Default
        Me.LabelMousePos.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelMousePos.ForeColor = System.Drawing.SystemColors.WindowText
        Me.LabelMousePos.Location = New System.Drawing.Point(425, 6)
        Me.LabelMousePos.Name = "LabelMousePos"
        Me.LabelMousePos.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.LabelMousePos.Size = New System.Drawing.Size(34, 16)
        Me.LabelMousePos.TabIndex = 23
        Me.LabelMousePos.Text = "XY="
        '
        'mnuView_SpotColor_Reset
        '
        Me.mnuView_SpotColor_Reset.Name = "mnuView_SpotColor_Reset"
        Me.mnuView_SpotColor_Reset.Size = New System.Drawing.Size(200, 22)
        Me.mnuView_SpotColor_Reset.Text = "Reset"
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(598, 401)
        Me.Controls.Add(Me.LabelMousePos)
        Me.Controls.Add(Me.NavTextPgNum)
        Me.Controls.Add(Me._navPic_3)
        Me.Controls.Add(Me.VScroll1)
        Me.Controls.Add(Me._navPic_2)
        Me.Controls.Add(Me.NavTextPGD)
        Me.Controls.Add(Me._navPic_1)
        Me.Controls.Add(Me.HScroll1)
        Me.Controls.Add(Me._navPic_0)
        Me.Controls.Add(Me.Combo1)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.Frame1)
        Me.Controls.Add(Me.MainMenu1)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.Location = New System.Drawing.Point(329, 301)
        Me.Name = "frmMain"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Show
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "AFPviewer"
        CType(Me._navPic_3, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me._navPic_2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me._navPic_1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me._navPic_0, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Frame1.ResumeLayout(False)
        Me.Frame1.PerformLayout()
        CType(Me.Picture4, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Picture2.ResumeLayout(False)
        Me.Picture2.PerformLayout()
        CType(Me.mnuMRU, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.navPic, System.ComponentModel.ISupportInitialize).EndInit()
        Me.MainMenu1.ResumeLayout(False)
        Me.MainMenu1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
#End Region
End Class
