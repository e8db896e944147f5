''' <summary>
''' Shows the value of a menu item that posts back. No other server code runs for this page.
''' </summary>
Public Class HotKey
    Inherits System.Web.UI.Page
    Protected WithEvents umHK As Bellevia.WebControls.UltimateMenu
    Protected WithEvents lblPostBackValue As System.Web.UI.HtmlControls.HtmlGenericControl

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

    ''' <summary>
    ''' e must be a MenuClickEventArgs, or CType throws InvalidCastException. InnerText is
    ''' HTML-encoded, so markup in PostBackValue appears as plain text.
    ''' </summary>
    Private Sub umHK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles umHK.Click
        lblPostBackValue.InnerText = "PostBackValue: " & CType(e, Bellevia.WebControls.MenuClickEventArgs).PostBackValue
    End Sub
End Class
