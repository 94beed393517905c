''' <summary>
''' Code-behind of the TLS 1.2 help page. The compiled page class assigns the controls below while it
''' builds its tree.
''' </summary>
Public Class tlserror
    Inherits System.Web.UI.Page

    Protected WithEvents litHead As Literal
    Protected WithEvents PasswordstateLogo As HtmlImage
    Protected WithEvents Image2 As Image
    Protected WithEvents form1 As HtmlForm

    Private Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' The page's absolute layout needs standards mode in an intranet browser.
        litHead.Text = "<meta http-equiv=""X-UA-Compatible"" content=""IE=edge"" />"
    End Sub

End Class
