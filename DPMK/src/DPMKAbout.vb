''' <summary>
''' The About dialog (About, F2): the program's name and version.
''' </summary>
Public Class DPMKAbout
    Private Sub AboutLoad(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        lblVersion.Text = "Version " & Application.ProductVersion
    End Sub
End Class
