Public Class MenuOverlay
    Inherits System.Web.UI.Page
    Protected WithEvents umMO As Bellevia.WebControls.UltimateMenu
    Protected WithEvents ddl As System.Web.UI.WebControls.DropDownList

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
        ' Items are added on first load only. View state restores them on postbacks, and adding
        ' them again would duplicate both entries.
        If Not Page.IsPostBack Then
            ddl.Items.Add("MenuOverlay On")
            ddl.Items.Add("MenuOverlay Off")
        End If
    End Sub

    Private Sub ddl_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ddl.SelectedIndexChanged
        ' This compares the item text, so it must match the literal added above exactly. Any other
        ' text falls through to "False".
        If ddl.SelectedItem.Text = "MenuOverlay On" Then
            umMO.MenuOverlay = "True"
        Else
            umMO.MenuOverlay = "False"
        End If
    End Sub

End Class
