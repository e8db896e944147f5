''' <summary>
''' Page class of the test page Rules.aspx: its session's User is the query string's user.
''' </summary>
Public Class SessionUserPage
    Inherits System.Web.UI.Page

    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Session("User") = Request.QueryString("user")
    End Sub
End Class
