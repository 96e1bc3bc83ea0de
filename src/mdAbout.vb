''' <summary>
''' On load, fills the caption, title and version labels from the application's assembly
''' information; OK closes the dialog.
''' </summary>
Public Class mdAbout
    Private Sub mdAbout_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Text = "About " & My.Application.Info.Title
        lblTitle.Text = My.Application.Info.Title
        lblVersion.Text = "Version " & My.Application.Info.Version.ToString()
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        Close()
    End Sub
End Class
