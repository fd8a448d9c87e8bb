Option Strict Off
Option Explicit On

''' <summary>
''' Help > About: the program's name, version, copyright and description from its assembly.
''' </summary>
Friend Class frmAbout
    Inherits System.Windows.Forms.Form

    Private Sub frmAbout_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        ' The icon is taken from the main form so the dialog matches it, and every text below
        ' comes from the assembly's attributes through My.Application.Info at load time.
        Me.Icon = frmMain.Icon
        Me.Text = "About " & My.Application.Info.Title
        lblTitle.Text = My.Application.Info.Title
        lblVersion.Text = "Version " & My.Application.Info.Version.ToString()
        lblCopyright.Text = My.Application.Info.Copyright
        ' The assembly description is followed by a blank line only when it is non-empty, so an
        ' empty Description leaves the fixed sentence at the very top.
        txtDescription.Text = IIf(My.Application.Info.Description <> "", My.Application.Info.Description & vbCrLf & vbCrLf, "") & _
            "A viewer for AFP (MO:DCA) print files." & vbCrLf & vbCrLf & _
            "Program folder: " & My.Application.Info.DirectoryPath
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        ' Closing is the only action the dialog offers.
        Me.Close()
    End Sub
End Class
