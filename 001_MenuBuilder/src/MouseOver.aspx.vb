''' <summary>
''' Shows the value of a menu item that posts back. Nothing else runs here beyond designer setup.
''' </summary>
Public Class MouseOver
    Inherits System.Web.UI.Page
    Protected WithEvents umMO As Bellevia.WebControls.UltimateMenu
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
    ''' CType throws InvalidCastException unless e is a MenuClickEventArgs. InnerText encodes the
    ''' value, so its markup never renders as HTML.
    ''' </summary>
    Private Sub umMO_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles umMO.Click
        lblPostBackValue.InnerText = "PostBackValue: " & CType(e, Bellevia.WebControls.MenuClickEventArgs).PostBackValue
    End Sub
End Class
