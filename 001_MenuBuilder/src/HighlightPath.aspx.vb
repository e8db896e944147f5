''' <summary>
''' The label shows the value GetNavigationPath returns from umHP, worked out again on every
''' request.
''' </summary>
Public Class HighlightPath
    Inherits System.Web.UI.Page
    Protected WithEvents umHP As Bellevia.WebControls.UltimateMenu

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents lblPostBackValue As System.Web.UI.HtmlControls.HtmlGenericControl

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' This runs on postbacks too. Doubled quotes are literal quotes, so the label reads:
        ' GetNavigationPath(":", True) returns "<path>".
        lblPostBackValue.InnerHtml = "GetNavigationPath("":"", True) returns """ & umHP.GetNavigationPath(":", True, False, "") & """"
    End Sub

End Class
