''' <summary>
''' Shows the program's name, version and description from its assembly attributes.
''' </summary>
Public Class frmAbout

    Private Sub frmAbout_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        Text = "About " & My.Application.Info.ProductName
        lblProductName.Text = My.Application.Info.ProductName
        lblVersion.Text = "Version " & My.Application.Info.Version.ToString()
        lblDescription.Text = My.Application.Info.Description
    End Sub

End Class
