''' <summary>
''' The About box: the program's title and version; a click on it closes it.
''' </summary>
Public Class SplashScreen1
    Private Sub SplashScreen1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        lblTitle.Text = My.Application.Info.Title
        lblVersion.Text = "Version " & My.Application.Info.Version.ToString
    End Sub

    Private Sub SplashScreen1_Click(sender As Object, e As EventArgs) Handles MyBase.Click, lblTitle.Click, lblVersion.Click
        Close()
    End Sub
End Class
