' Declares the designer-managed half of the main window class: its constructor builds the controls
' through InitializeComponent, and its Dispose override releases them. The fields hold the form's
' timers, text boxes, scroll bars, picture boxes, labels, panels and menu items. Most are declared
' WithEvents so that handler methods can bind to them through Handles clauses.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility
<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Friend Class frmMain
    Inherits System.Windows.Forms.Form
#Region "Form Events - Don't Change"
    ''' <summary>
    ''' The base constructor runs first so the form exists before InitializeComponent creates and
    ''' lays out its controls.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()> Public Sub New()
        MyBase.New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub
    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
        ' Components are released only on an explicit Dispose call (Disposing True); during
        ' finalization only the base call below runs.
        If Disposing Then
            ' components stays Nothing when no component was ever added to it, and this check
            ' avoids a NullReferenceException in that case.
            If Not components Is Nothing Then
                components.Dispose()
            End If
        End If
        ' The base Dispose runs in both cases, after the components, so the form's own resources
        ' are always released.
        MyBase.Dispose(Disposing)
    End Sub
    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer
    ''' <summary>
    ''' ToolTip1 lacks WithEvents, so no Handles clause can attach to its events.
    ''' </summary>
    Public ToolTip1 As System.Windows.Forms.ToolTip
    ''' <summary>
    ''' With WithEvents, assigning a new object to the field moves any Handles-bound handlers to
    ''' that object.
    ''' </summary>
    Public WithEvents TimerSlideShow As System.Windows.Forms.Timer
    Public WithEvents NavTextPgNum As System.Windows.Forms.TextBox
    Public WithEvents HScroll1 As System.Windows.Forms.HScrollBar
    Public WithEvents NavTextPGD As System.Windows.Forms.TextBox
    ''' <summary>
    ''' The four picture boxes are numbered 0 to 3 in the naming pattern of a VB6 control array.
    ''' </summary>
    Public WithEvents _navPic_3 As System.Windows.Forms.PictureBox
    Public WithEvents _navPic_2 As System.Windows.Forms.PictureBox
    Public WithEvents _navPic_1 As System.Windows.Forms.PictureBox
    Public WithEvents _navPic_0 As System.Windows.Forms.PictureBox
    Public WithEvents TimerOLEDrop As System.Windows.Forms.Timer
    Public WithEvents TimerProc As System.Windows.Forms.Timer
    Public WithEvents Combo1 As System.Windows.Forms.ComboBox
    Public WithEvents VScroll1 As System.Windows.Forms.VScrollBar
    Public WithEvents StatusLabel As System.Windows.Forms.Label
    Public WithEvents Picture2 As System.Windows.Forms.Panel
    Public WithEvents Frame1 As System.Windows.Forms.Panel
    Public WithEvents Label1 As System.Windows.Forms.Label
    ''' <summary>
    ''' mnuMRU groups several menu items into one indexed collection, in the style of a VB6 control
    ''' array.
    ''' </summary>
    Public WithEvents mnuMRU As Microsoft.VisualBasic.Compatibility.VB6.ToolStripMenuItemArray
    ''' <summary>
    ''' Friend fields are visible only within this assembly, unlike the Public fields above.
    ''' </summary>
    Friend WithEvents NavSizeLabel As System.Windows.Forms.Label
    Friend WithEvents TLEManagerToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuView_Rotate As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuView_Rotate_CW As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuView_Rotate_CCW As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuView_Rotate_180degs As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuView_ManageOvrs As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ThumbnailsMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuView_SpotColor As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuView_SpotColor_Brown As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuView_SpotColor_Reset As System.Windows.Forms.ToolStripMenuItem
#End Region
End Class
