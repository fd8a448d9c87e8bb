<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmThumbs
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
        Me.components = New System.ComponentModel.Container
        Me.ListViewThumbs = New System.Windows.Forms.ListView
        Me.ImgListThumbs = New System.Windows.Forms.ImageList(Me.components)
        Me.SuspendLayout()
        '
        'ListViewThumbs
        '
        Me.ListViewThumbs.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ListViewThumbs.BackColor = System.Drawing.Color.LightGray
        Me.ListViewThumbs.HideSelection = False
        Me.ListViewThumbs.LargeImageList = Me.ImgListThumbs
        Me.ListViewThumbs.Location = New System.Drawing.Point(9, 11)
        Me.ListViewThumbs.Name = "ListViewThumbs"
        Me.ListViewThumbs.Size = New System.Drawing.Size(368, 274)
        Me.ListViewThumbs.TabIndex = 0
        Me.ListViewThumbs.UseCompatibleStateImageBehavior = False
        '
        'ImgListThumbs
        '
        Me.ImgListThumbs.ColorDepth = System.Windows.Forms.ColorDepth.Depth8Bit
        Me.ImgListThumbs.ImageSize = New System.Drawing.Size(128, 128)
        Me.ImgListThumbs.TransparentColor = System.Drawing.Color.Transparent
        '
        'frmThumbs
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(387, 295)
        Me.Controls.Add(Me.ListViewThumbs)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow
        Me.Name = "frmThumbs"
        Me.ShowInTaskbar = False
        Me.Text = "AFPviewer - Thumbnails"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ListViewThumbs As System.Windows.Forms.ListView
    Friend WithEvents ImgListThumbs As System.Windows.Forms.ImageList
End Class
