Partial Class frmMain
    Inherits System.Windows.Forms.Form

    Public WithEvents mnuView_Sep2 As System.Windows.Forms.ToolStripSeparator
    Public WithEvents mnuView_ZoomIn As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuView_ZoomOut As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuView_ZoomTo As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuView_Sep3 As System.Windows.Forms.ToolStripSeparator
    Public WithEvents mnuView_FitWindow As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuView_ActualSize As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuView_FitWidth As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuView_Sep4 As System.Windows.Forms.ToolStripSeparator
    Public WithEvents mnuView_Refresh As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuView_Grid As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuView_Sep5 As System.Windows.Forms.ToolStripSeparator
    Public WithEvents mnuView_Sep6 As System.Windows.Forms.ToolStripSeparator
    Public WithEvents mnuView_OnTop As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuView_Sep7 As System.Windows.Forms.ToolStripSeparator
    Public WithEvents mnuView As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuHelp_Sep1 As System.Windows.Forms.ToolStripSeparator
    Public WithEvents mnuHelp_HowTo As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuHelp_Sep2 As System.Windows.Forms.ToolStripSeparator
    Public WithEvents mnuHelp_About As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuHelp_Sep3 As System.Windows.Forms.ToolStripSeparator
    Public WithEvents mnuHelp As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents MainMenu1 As System.Windows.Forms.MenuStrip
End Class
