' Shows on lblSelection what the user did with checkboxes and a text box held inside the umSC
' menu. CheckSelection and GetOptionalCourse treat the sender as the control that raised the event
' and overwrite the label with one sentence.
Imports System.Web.UI.WebControls

Public Class ServerControl
    Inherits System.Web.UI.Page
    Protected WithEvents umSC As Bellevia.WebControls.UltimateMenu

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents lblSelection As System.Web.UI.WebControls.Label

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

    Sub CheckSelection(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim ControlId As String = (CType(sender, CheckBox)).ID
        ' Assigning the Boolean to a String gives "True" or "False", which the test below compares
        ' against.
        Dim cbIsChecked As String = (CType(sender, CheckBox)).Checked()
        Dim strSelect As String
        If cbIsChecked = "True" Then
            strSelect = " checked."
        Else
            strSelect = " unchecked."
        End If

        ' For cbOptional, the label names the text typed in txtOptional, found inside umSC,
        ' instead of the checkbox caption.
        If ControlId = "cbOptional" Then
            lblSelection.Text = Server.HtmlEncode((CType(umSC.FindControl("txtOptional"), TextBox)).Text) & " is" & strSelect
        Else
            lblSelection.Text = (CType(sender, CheckBox)).Text & " is" & strSelect
        End If
    End Sub

    Sub GetOptionalCourse(ByVal sender As Object, ByVal e As System.EventArgs)
        lblSelection.Text = "Optional is set to " & Server.HtmlEncode((CType(sender, TextBox)).Text) & "."
    End Sub

End Class
