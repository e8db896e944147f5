Public Class DefaultError
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' These fields bind to controls only when their names match the IDs in the markup; otherwise
    ''' they stay Nothing.
    ''' </summary>
    Protected WithEvents lblError As System.Web.UI.WebControls.Label
    Protected WithEvents imgBellevia As System.Web.UI.WebControls.Image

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

End Class
