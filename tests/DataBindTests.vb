Imports Bellevia.WebControls

Public Class DataBindTests
    <Fact>
    Public Sub DataSetBecomesMenuXml()
        ' The three tables are linked by their ID, MenuID, GroupID and ParentItemID columns, and
        ' the assertions expect DataBind to nest them into one Menu/Group/Item tree.
        Dim data As New DataSet
        Dim menu As DataTable = data.Tables.Add("BelleviaMenu")
        menu.Columns.Add("ID")
        menu.Columns.Add("xmltag")
        menu.Columns.Add("Layout")
        menu.Rows.Add("1", "<?xml version=""1.0""?>", "Vertical")
        Dim group As DataTable = data.Tables.Add("BelleviaMenuGroup")
        group.Columns.Add("ID")
        group.Columns.Add("MenuID")
        group.Columns.Add("GroupCssClass")
        group.Rows.Add("G1", "1", "SubGroup")
        Dim item As DataTable = data.Tables.Add("BelleviaMenuItem")
        For Each column As String In New String() {"ID", "MenuID", "GroupID", "ParentItemID", "SortOrder", "Caption", "URL"}
            item.Columns.Add(column)
        Next
        ' Products' GroupID G1 names the group that holds its children, so Tools, whose parent is
        ' Products, must come out inside a Group carrying G1's GroupCssClass.
        item.Rows.Add("Home", "1", Nothing, "MenuRoot", "1", "Home", "Default.aspx")
        item.Rows.Add("Products", "1", "G1", "MenuRoot", "2", "Products", Nothing)
        ' The & in this URL checks that the value is escaped in the XML and reads back unchanged.
        item.Rows.Add("Tools", "1", Nothing, "Products", "1", "Tools", "Tools.aspx?a=1&b=2")

        Dim um As New UltimateMenu
        um.DataSource = data
        um.DataBind()

        Dim xml As New Xml.XmlDocument
        xml.LoadXml(um.MenuSourceXml)
        Assert.Equal("Vertical", xml.DocumentElement.GetAttribute("Layout"))
        ' Linking keys such as ID, GroupID and MenuID are expected to be dropped from the XML,
        ' while Layout and GroupCssClass are carried over as attributes.
        Assert.False(xml.DocumentElement.HasAttribute("ID"))
        Dim products As Xml.XmlElement = CType(xml.SelectSingleNode("/Menu/Group/Item[@ID='Products']"), Xml.XmlElement)
        Assert.False(products.HasAttribute("GroupID"))
        Dim subGroup As Xml.XmlElement = CType(products.SelectSingleNode("Group"), Xml.XmlElement)
        Assert.Equal("SubGroup", subGroup.GetAttribute("GroupCssClass"))
        Assert.False(subGroup.HasAttribute("MenuID"))
        Assert.Equal("Tools.aspx?a=1&b=2", CType(subGroup.SelectSingleNode("Item"), Xml.XmlElement).GetAttribute("URL"))
        ' Only Home and Products sit at the top level, because Tools is nested inside Products'
        ' group, so two items are expected.
        Assert.Equal(2, xml.SelectNodes("/Menu/Group/Item").Count)
    End Sub
End Class
