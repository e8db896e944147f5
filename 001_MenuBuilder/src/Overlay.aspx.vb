''' <summary>
''' Keeps ddl next to umOL. Page_Load gives the list one item on first load (view state keeps it on
''' postbacks) so it renders with content for the overlay page.
''' </summary>
Public Class Overlay
    Inherits System.Web.UI.Page
    Protected WithEvents umOL As Bellevia.WebControls.UltimateMenu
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
        If Not Page.IsPostBack Then
            ddl.Items.Add("Select Box Item")
        End If
    End Sub

End Class
