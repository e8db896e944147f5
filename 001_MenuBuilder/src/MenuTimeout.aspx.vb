Imports System.Xml

Public Class MenuTimeout
    Inherits System.Web.UI.Page
    Protected WithEvents txtHideTimeout As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtShowTimeout As System.Web.UI.WebControls.TextBox
    Protected WithEvents btnUpdateTimeout As System.Web.UI.WebControls.Button
    Protected WithEvents umMT As Bellevia.WebControls.UltimateMenu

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
    ''' The XML file is read fresh on each click and never saved, so edits affect only this
    ''' response's menu.
    ''' </summary>
    Private Sub btnUpdateTimeout_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUpdateTimeout.Click
        ' Apply the timeout values entered by user to the menu loaded from MenuTimeout.xml
        Dim xd As New XmlDocument
        Dim strSourceFileName As String
        ' Get filename for XML source
        strSourceFileName = Page.MapPath("MenuTimeout.aspx")
        ' Strips the page name from the mapped path and appends the XML name. For example,
        ' ...\demo\MenuTimeout.aspx becomes ...\demo\MenuTimeout.xml.
        strSourceFileName = Left(strSourceFileName, Len(strSourceFileName) - Len("MenuTimeout.aspx")) & "MenuTimeout.xml"
        ' Load XML source
        xd.Load(strSourceFileName)
        ' Change values of those timeout attributes 
        xd.DocumentElement.SetAttribute("HideTimeout", txtHideTimeout.Text)
        ' Box text is written as typed, with no parsing. An empty box writes an empty attribute.
        xd.DocumentElement.SetAttribute("ShowTimeout", txtShowTimeout.Text)
        ' Show (updated) menu
        umMT.MenuSourceXml = xd.OuterXml
    End Sub

End Class
