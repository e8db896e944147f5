Imports System.IO
Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Xml
Imports System.Text
Imports System.Data.OleDb

''' <summary>
''' Renders a hierarchical menu as HTML plus generated script calls. The XML comes from
''' MenuSourceXml, is loaded from MenuSource, or is built by DataBind from a DataSet or an OleDb
''' query. Render loads and checks the XML and resolves each setting from the control property, then
''' the root attribute, then the DefaultValue table. It writes markup to outStr while queuing group
''' and item script calls in arrStr. Submenu ids come from the shared _groupCount counter, and every
''' method that derives them repeats one walk order. Browsers failing the capability test get a
''' one-level link table, and PostBackValue clicks return through RaisePostBackEvent as Click.
''' </summary>
<ToolboxData("<{0}:UltimateMenu Bitmap=""UltimateMenu.bmp"" runat=server></{0}:UltimateMenu>"), _
 DefaultProperty("MenuSource"), _
 Designer(GetType(Bellevia.WebControls.UltimateMenuDesigner)), DescriptionAttribute("Bellevia UltimateMenu for ASP.NET"), _
 ParseChildren(False)> _
Public Class UltimateMenu
    Inherits WebControl
    Implements IPostBackEventHandler

    ''' <summary>
    ''' These hold the resolved settings for the current render. GetMenuProperties fills most of
    ''' them from the control properties, the root element's attributes or DefaultValue, and the
    ''' rendering methods read these copies rather than the public properties. _menuCssText is set
    ''' only through MenuCssText and is not kept in ViewState, so it has to be set again on every
    ''' request.
    ''' </summary>
    Private _menuCssText As String 'hidden
    Private _menuImagePath As String 'internal
    Private _menuScriptPath As String 'internal
    Private _menuCssFile As String 'internal
    Private _menuBaseURL As String 'internal
    Private _menuCurrentUser As String 'internal
    Private _menuCurrentUserSessionVar As String 'internal
    Private _menuSourceFrame As String 'internal
    Private _menuTargetFrame As String 'internal
    Private _menuTargetFrameOffsetX As String 'internal
    Private _menuTargetFrameOffsetY As String 'internal
    Private _menuUseDefaultRightIcon As String 'internal
    Private _menuUseArrowForNoOnClick As String 'internal
    Private _menuHideTimeout As String 'internal
    Private _menuShowTimeout As String 'internal
    Private _menuScrollTimeout As String 'internal
    Private _menuScrollIncrement As String 'internal
    Private _menuLayout As String 'internal
    Private _menuContextMenu As String 'internal
    Private _menuContextMenuSourceID As String 'internal
    Private _menuContextMenuFadeOverlap As String 'internal
    Private _menuOpenOnClick As String 'internal
    Private _menuHighlightPath As String 'internal
    Private _menuPathFindingMethod As String 'internal
    Private _menuSelectedItemID As String 'internal
    Private _menuDisableSelectedItem As String 'internal
    Private _menuShowPath As String 'internal
    Private _menuTabView As String 'internal
    Private _menuMenuOverlay As String 'internal
    Private _menuMenuCssClass As String 'internal
    Private _menuMenuItemCssClass As String 'internal
    Private _menuMenuItemOverCssClass As String 'internal
    Private _menuMenuItemClickCssClass As String 'internal
    Private _menuMenuItemSelectCssClass As String 'internal
    Private _menuMenuItemOnPathCssClass As String 'internal
    Private _menuMenuItemWidth As String 'internal
    Private _menuMenuItemHeight As String 'internal
    Private _menuMenuItemNowrap As String 'internal
    Private _menuDefaultGroupCssClass As String 'internal
    Private _menuDefaultOffsetX As String 'internal
    Private _menuDefaultOffsetY As String 'internal
    Private _menuDefaultDisabledItemCssClass As String 'internal
    Private _menuDefaultScrollArrowCssClass As String 'internal
    Private _menuDefaultScrollArrowOverCssClass As String 'internal
    Private _menuDefaultDisabledScrollArrowCssClass As String 'internal
    Private _menuDefaultItemCssClass As String 'internal
    Private _menuDefaultItemOverCssClass As String 'internal
    Private _menuDefaultItemSelectCssClass As String 'internal
    Private _menuDefaultItemOnPathCssClass As String 'internal
    Private _menuDefaultItemWidth As String 'internal
    Private _menuDefaultItemHeight As String 'internal
    Private _menuDefaultItemNowrap As String 'internal
    Private _menuDefaultLeftIconWidth As String 'internal
    Private _menuDefaultLeftIconHeight As String 'internal
    Private _menuDefaultRightIconWidth As String 'internal
    Private _menuDefaultRightIconHeight As String 'internal

    ''' <summary>
    ''' Render sets this when an admitted browser is not the first one in its capability test. It
    ''' then selects the window.open click script in CreateItem, status handlers that return true,
    ''' and a tab-view script tag without DEFER.
    ''' </summary>
    Private BrowserNS As Boolean = False
    ''' <summary>
    ''' Running submenu counter; submenu ids are Me.ID &amp; "G" &amp; n. CreateItems advances it
    ''' while numbering the submenus of each group, and CreateFilterAndTransitionScript resets it to
    ''' 0 so that its own walk reproduces the same numbers.
    ''' </summary>
    Private _groupCount As Integer = 0
    ''' <summary>
    ''' Maps "_menu", "_group" or "_item" plus an attribute name to that attribute's fallback value.
    ''' GetAttribute looks names up here; a missing key yields Nothing, which VB string comparisons
    ''' treat like "".
    ''' </summary>
    Private DefaultValue As New Hashtable
    ''' <summary>
    ''' ID of the item standing for the current page, taken from SelectedItemID or found by matching
    ''' _curPagePath against item URLs. While it stays empty, no item gets select or on-path
    ''' classes.
    ''' </summary>
    Private _curPageItemId As String
    Private _curPagePath As String
    ''' <summary>
    ''' Ancestor item IDs of _curPageItemId, nearest parent first. FindNavigationPathToHighlight
    ''' fills it and CheckItemOnPath searches it.
    ''' </summary>
    Private _navPathAL As New ArrayList()
    ''' <summary>
    ''' The code tests only MATCH_PATH_ONLY. Any other PathFindingMethod text, including the default
    ''' MATCH_PATH_AND_QUERY, compares path plus query string.
    ''' </summary>
    Private Const MATCH_PATH_AND_QUERY = "MatchPathAndQuery"
    Private Const MATCH_PATH_ONLY = "MatchPathOnly"
    ''' <summary>
    ''' Positional id (Me.ID &amp; "I" &amp; n) of the top-level item whose tab is opened on load.
    ''' GetInitiallyOpenTabGroupId sets it and AddTabViewScript uses it.
    ''' </summary>
    Private _initiallyOpenTabItemId As String
    ''' <summary>
    ''' Collects hidden anchors for items that have a link target; they are written after the
    ''' top-level DIV. CreateItem's onclick follows the anchor whose id is itemId &amp; "_a".
    ''' </summary>
    Private _targetStr As New StringBuilder
    ''' <summary>
    ''' Main output buffer. Everything is appended here and written to the HtmlTextWriter at the end
    ''' of Render, except when CreateServerControl flushes it early to place a child control.
    ''' </summary>
    Private outStr As New StringBuilder
    ''' <summary>
    ''' Collects the script calls that describe groups, items and scroll arrows during the build.
    ''' AddInsertArrays emits them as one script block after the menu markup.
    ''' </summary>
    Private arrStr As New StringBuilder

    Public Sub New()
        ' Seeds the MenuBuilder view-state entry with a fixed address for every new instance.
        Me.MenuBuilder = "http://localhost/BelleviaMenuBuilder/MenuBuilder.aspx"
    End Sub

    ''' <summary>
    ''' Raised once per postback aimed at this control. The argument comes from the clicked item's
    ''' PostBackValue, which CreateItem passes to GetPostBackEventReference.
    ''' </summary>
    Event Click As EventHandler  'IPostBackEventHandler

    Protected Overridable Sub OnClick(ByVal e As MenuClickEventArgs)
        'Raises the Click event.
        RaiseEvent Click(Me, e)
    End Sub

    ''' <summary>
    ''' The page framework calls this when a postback reference emitted by CreateItem fires.
    ''' eventArgument is that item's PostBackValue; it is wrapped in MenuClickEventArgs and handed
    ''' to Click.
    ''' </summary>
    Sub RaisePostBackEvent(ByVal eventArgument As String) Implements IPostBackEventHandler.RaisePostBackEvent
        'Processes a postback event.
        OnClick(New MenuClickEventArgs(eventArgument))
    End Sub

    '----------------------------------------------------
    '*** Bellevia Enterprise UltimateMenu additions ***

    Private _dataSource As DataSet
    ''' <summary>
    ''' The menu, group and item tables of _dataSource are kept in fields so the recursive
    ''' CreateItemXML can query them without passing them along.
    ''' </summary>
    Private tblMenu As DataTable
    Private tblGroup As DataTable
    Private tblItem As DataTable

    <DescriptionAttribute("Dataset to load the menu from."), BrowsableAttribute(False)> _
        Public Property DataSource() As DataSet
        'Dataset to be used instead of DatabaseMenuID and DatabaseConnStr
        Get
            Return _dataSource
        End Get
        Set(ByVal Value As DataSet)
            _dataSource = Value
        End Set
    End Property

    ''' <summary>
    ''' Turns the menu tables into XML and stores it in MenuSourceXml, which Render prefers over
    ''' MenuSource. The DataSet comes from DataSource if set; otherwise three OleDb queries fill it
    ''' when DatabaseConnStr and DatabaseMenuID are both non-empty. With neither source,
    ''' MenuSourceXml is left as it was. Render calls this before loading, so a DataSource is
    ''' converted again on each render.
    ''' </summary>
    Public Overrides Sub DataBind()
        'generating the XML source file for the menu content dynamically
        MyBase.DataBind()

        ' `And` evaluates every operand. An unset property returns Nothing, which compares equal
        ' to "", so either missing setting skips the database load.
        If _dataSource Is Nothing And DatabaseConnStr <> "" And DatabaseMenuID <> "" Then
            'Get the datasource from the database if no DataSource was set manually
            Dim daMenu As New OleDbDataAdapter("SELECT * FROM BelleviaMenu WHERE (ID = ?)", DatabaseConnStr)
            ' OleDb binds parameters by position to the ? placeholders, so the names given here
            ' are not matched against the SQL.
            daMenu.SelectCommand.Parameters.Add(New OleDbParameter("@ID", DatabaseMenuID))
            Dim daGroup As New OleDbDataAdapter("SELECT * FROM BelleviaMenuGroup WHERE (MenuID = ?)", DatabaseConnStr)
            daGroup.SelectCommand.Parameters.Add(New OleDbParameter("@MenuID", DatabaseMenuID))
            ' Items are loaded ordered by ParentItemID and then SortOrder, which sets the row
            ' order of the table that CreateItemXML selects from.
            Dim daItem As New OleDbDataAdapter("SELECT * FROM BelleviaMenuItem WHERE (MenuID = ?) ORDER BY ParentItemID, SortOrder", DatabaseConnStr)
            daItem.SelectCommand.Parameters.Add(New OleDbParameter("@MenuID", DatabaseMenuID))

            ' The new DataSet is kept in _dataSource, so later DataBind calls on this instance
            ' reuse it instead of querying again.
            _dataSource = New DataSet("UltimateMenu")
            daMenu.Fill(_dataSource, "BelleviaMenu")
            daGroup.Fill(_dataSource, "BelleviaMenuGroup")
            daItem.Fill(_dataSource, "BelleviaMenuItem")
        End If

        If Not _dataSource Is Nothing Then 'dataset prepared. its time to create the XML
            Dim strXmlTag, ColName, ColValue As String
            Dim col As DataColumn
            Dim rowMenu As DataRow
            Dim sbMenu As New StringBuilder

            tblMenu = _dataSource.Tables("BelleviaMenu")
            tblGroup = _dataSource.Tables("BelleviaMenuGroup")
            tblItem = _dataSource.Tables("BelleviaMenuItem")

            ' A missing or empty menu table ends binding before MenuSourceXml is touched, so any
            ' earlier XML stays in force.
            If tblMenu Is Nothing OrElse tblMenu.Rows.Count = 0 Then Exit Sub

            ' Only the first menu row is used; its columns become attributes of the root Menu
            ' element.
            rowMenu = tblMenu.Rows(0)

            ' The xmltag column is optional. If it does not exist, the exception is swallowed and
            ' no declaration line is written.
            Try
                'Place the line <?xml version="1.0" encoding="UTF-8"?> if exists
                If Convert.IsDBNull(rowMenu("xmltag")) Then
                    strXmlTag = ""
                Else
                    strXmlTag = CType(rowMenu("xmltag"), String)
                End If
                If strXmlTag <> "" Then
                    sbMenu.Append(strXmlTag & Environment.NewLine)
                End If
            Catch
            End Try

            sbMenu.Append("<Menu ")

            ' Each non-null, non-empty column except ID and xmltag becomes an attribute named
            ' after the column. For example, a HideTimeout column holding 500 yields
            ' HideTimeout="500", which GetMenuProperty later reads.
            For Each col In tblMenu.Columns

                If Convert.IsDBNull(rowMenu(col)) Then
                    ColValue = ""
                Else
                    ColName = col.ColumnName
                    'Exclude ID and xmltag columns
                    If ColName = "ID" Or ColName = "xmltag" Then
                        ColValue = ""
                    Else
                        ColValue = CType(rowMenu(col), String)
                    End If
                End If

                ' SecurityElement.Escape replaces &, <, >, the double quote and the apostrophe
                ' with entities, so a value cannot break the attribute quoting.
                If ColValue <> "" Then sbMenu.Append(ColName & "=""" & System.Security.SecurityElement.Escape(ColValue) & """ ")

            Next

            sbMenu.Append(">" & Environment.NewLine)

            ' Top-level items are those whose ParentItemID is the literal MenuRoot. The empty
            ' parent group id gives the root Group no group-row attributes.
            CreateItemXML("MenuRoot", "", sbMenu)

            sbMenu.Append("</Menu>")

            ' Setting MenuSourceXml is what makes Render load the database menu instead of
            ' MenuSource. Because it lives in ViewState, it also persists with the page.
            Me.MenuSourceXml = sbMenu.ToString 'temp XML is now available to render
        End If

    End Sub

    ''' <summary>
    ''' Writes one Group element holding every item whose ParentItemID equals parentItemId, puts
    ''' each item's own child Group inside its Item, and recurses by item ID. For example, row A
    ''' (parent MenuRoot, GroupID g1) and row B (parent A) give &lt;Group xmlns=""&gt;&lt;Item
    ''' ID="A"&gt;&lt;Group g1-attributes&gt;&lt;Item
    ''' ID="B"&gt;&lt;/Item&gt;&lt;/Group&gt;&lt;/Item&gt;&lt;/Group&gt;. A leaf gets no Group, so
    ''' HasChildNodes on an Item means it has a submenu, which all the render code relies on.
    ''' </summary>
    Private Sub CreateItemXML(ByVal parentItemId As String, ByVal parentGroupId As String, ByRef sbMenu As StringBuilder)
        'Recursive sub to create the XML for each menu item and group
        Dim ColName, ColValue, ItemID As String
        Dim ChildGroupId As String
        Dim col As DataColumn
        Dim selGroup(), selItem() As DataRow

        ' The parent id is quoted into a DataTable filter expression, so ids are compared as
        ' strings.
        selItem = tblItem.Select("ParentItemID = '" & parentItemId & "'")

        If selItem.Length > 0 Then
            Dim rowItem, rowGroup As DataRow

            sbMenu.Append("<Group ")

            'Add xmlns Attribute even though it's deprecated to correctly display the pregenerated xml text if it contains a SelectedItemID
            If parentItemId = "MenuRoot" Then sbMenu.Append("xmlns=""""" & " ")

            ' Group attributes come from the group row whose ID matches the parent item's GroupID,
            ' minus ID and MenuID. With no matching row the Group has no attributes, and all its
            ' settings fall back to DefaultValue.
            If Not parentGroupId = "" Then 'Add the Attributes of the parent Group Node
                selGroup = tblGroup.Select("ID = '" & parentGroupId & "'")
                If selGroup.Length > 0 Then
                    rowGroup = selGroup(0)
                    For Each col In tblGroup.Columns
                        If Convert.IsDBNull(rowGroup(col)) Then
                            ColValue = ""
                        Else
                            ColName = col.ColumnName
                            'Exclude ID & MenuID columns (MenuID is not a valid XML attribute for a Group Node)
                            If ColName = "ID" Or ColName = "MenuID" Then
                                ColValue = ""
                            Else
                                ColValue = CType(rowGroup(col), String)
                            End If
                        End If

                        If ColValue <> "" Then sbMenu.Append(ColName & "=""" & System.Security.SecurityElement.Escape(ColValue) & """ ")
                    Next
                End If
            End If

            sbMenu.Append(">" & Environment.NewLine)

            ' Item attributes are all non-null, non-empty columns except MenuID, GroupID,
            ' ParentItemID and SortOrder. Columns such as ID, Caption or URL therefore map
            ' directly onto the attributes GetItemProperty reads.
            For Each rowItem In selItem
                sbMenu.Append("<Item ")

                For Each col In tblItem.Columns

                    If Convert.IsDBNull(rowItem(col)) Then
                        ColValue = ""
                    Else
                        ColName = col.ColumnName
                        'Exclude MenuID, GroupID, ParentItemID and SortOrder columns
                        If ColName = "MenuID" Or ColName = "GroupID" Or ColName = "ParentItemID" Or ColName = "SortOrder" Then
                            ColValue = ""
                        Else
                            ColValue = CType(rowItem(col), String)
                        End If
                    End If

                    If ColValue <> "" Then sbMenu.Append(ColName & "=""" & System.Security.SecurityElement.Escape(ColValue) & """ ")
                Next

                sbMenu.Append(">")

                ' The ID column is required, because it becomes the parentItemId of the recursive
                ' call.
                ItemID = CType(rowItem("ID"), String)

                ' A table without a GroupID column throws here, and the catch treats that like a
                ' null GroupID.
                Try
                    If Convert.IsDBNull(rowItem("GroupID")) Then
                        ChildGroupId = ""
                    Else
                        ChildGroupId = CType(rowItem("GroupID"), String)
                    End If
                Catch 'deprecated
                    ChildGroupId = ""
                End Try

                ' The ParentItemID links must form a tree; a cycle back to an ancestor would make
                ' this recursion never end.
                CreateItemXML(ItemID, ChildGroupId, sbMenu)

                sbMenu.Append("</Item>")

            Next

            sbMenu.Append("</Group>" & Environment.NewLine)

        End If
    End Sub

    <CategoryAttribute("Menu Source"), BrowsableAttribute(True), DescriptionAttribute("URL to Bellevia MenuBuilder")> _
        Public Property MenuBuilder() As String
        'URL to the Bellevia MenuBuilder
        Get
            Return CType(Me.ViewState("MenuBuilder"), String)
        End Get
        Set(ByVal Value As String)
            Me.ViewState("MenuBuilder") = Value
        End Set
    End Property

    <CategoryAttribute("Menu Source"), BrowsableAttribute(True), DescriptionAttribute("ID of the menu in the BelleviaMenu table in database")> _
        Public Property DatabaseMenuID() As String
        'Database Menu ID of the menu in the BelleviaMenu table
        Get
            Return CType(Me.ViewState("DatabaseMenuID"), String)
        End Get
        Set(ByVal Value As String)
            Me.ViewState("DatabaseMenuID") = Value
        End Set
    End Property

    <CategoryAttribute("Menu Source"), BrowsableAttribute(True), DescriptionAttribute("Connection string to the database that has the menu tables")> _
        Public Property DatabaseConnStr() As String
        'Database Connection String to the menu tables (BelleviaMenu, BelleviaMenuGroup, BelleviaMenuItem)
        Get
            Return CType(Me.ViewState("DatabaseConnStr"), String)
        End Get
        Set(ByVal Value As String)
            Me.ViewState("DatabaseConnStr") = Value
        End Set
    End Property

    '************************************
    '*** end of Enterprise additions! ***
    '----------------------------------------------------

    <CategoryAttribute("Menu Source"), BrowsableAttribute(True), EditorAttribute(GetType(System.Web.UI.Design.UrlEditor), GetType(System.Drawing.Design.UITypeEditor)), DescriptionAttribute("Source XML File for Bellevia UltimateMenu")> _
        Property MenuSource() As String
        'XML source file to input the menu content
        Get
            Return CType(Me.ViewState("MenuSource"), String)
        End Get
        Set(ByVal Value As String)
            Me.ViewState("MenuSource") = Value
            ' Clearing MenuSourceXml forces Render to load from the new MenuSource instead of XML
            ' cached in ViewState by an earlier render.
            MenuSourceXml = "" 'reset the MenuSourceXml for dynamic
        End Set
    End Property
#Region "Sub-Property for MenuSource"
    'If set and not set in the XML file sets the path for default images
    <CategoryAttribute("Menu Source"), BrowsableAttribute(True), DescriptionAttribute("Image Path for Bellevia UltimateMenu")> _
        Property ImagePath() As String
        Get
            Return CType(Me.ViewState("ImagePath"), String)
        End Get
        Set(ByVal Value As String)
            Me.ViewState("ImagePath") = Value
        End Set
    End Property
    'If set and not set in the XML file sets the path for Bellevia scripts
    <CategoryAttribute("Menu Source"), BrowsableAttribute(True), DescriptionAttribute("Script Path for Bellevia UltimateMenu")> _
        Property ScriptPath() As String
        Get
            Return CType(Me.ViewState("ScriptPath"), String)
        End Get
        Set(ByVal Value As String)
            Me.ViewState("ScriptPath") = Value
        End Set
    End Property
    'If set and not set in the XML file sets the path for Bellevia css file
    <CategoryAttribute("Menu Source"), BrowsableAttribute(True), DescriptionAttribute("Css File for Bellevia UltimateMenu"), EditorAttribute(GetType(System.Web.UI.Design.UrlEditor), GetType(System.Drawing.Design.UITypeEditor))> _
        Property CssFile() As String
        Get
            Return CType(Me.ViewState("CssFile"), String)
        End Get
        Set(ByVal Value As String)
            Me.ViewState("CssFile") = Value
        End Set
    End Property
#End Region

    'Sets the left-position of Bellevia UltimateMenu
    <CategoryAttribute("Menu Position"), BrowsableAttribute(True), DescriptionAttribute("Left Position for Bellevia UltimateMenu")> _
        Property Left() As String
        Get
            ' Left and Top are read directly by CreateTopmenuStyle and take precedence over the
            ' LEFT and TOP entries of the Style collection.
            Return CType(Me.ViewState("Left"), String)
        End Get
        Set(ByVal Value As String)
            Me.ViewState("Left") = Value
        End Set
    End Property
    'Sets the top-position of Bellevia UltimateMenu
    <CategoryAttribute("Menu Position"), BrowsableAttribute(True), DescriptionAttribute("Top Position for Bellevia UltimateMenu")> _
        Property Top() As String
        Get
            Return CType(Me.ViewState("Top"), String)
        End Get
        Set(ByVal Value As String)
            Me.ViewState("Top") = Value
        End Set
    End Property
    'BaseURL to be added as a prefix to every ItemURL
    <CategoryAttribute("Menu Display"), BrowsableAttribute(True), DescriptionAttribute("BaseURL to be added as a prefix to every ItemURL")> _
        Public Property BaseURL() As String
        Get
            Return CType(Me.ViewState("BaseURL"), String)
        End Get
        Set(ByVal Value As String)
            Me.ViewState("BaseURL") = Value
        End Set
    End Property
    'If set only shows the items allowed to the current user
    <CategoryAttribute("Menu Display"), BrowsableAttribute(True), DescriptionAttribute("Current user logged into the system will only see the allowed items")> _
        Public Property CurrentUser() As String
        Get
            ' When set, CurrentUser overrides both the XML attribute and any session variable.
            ' ItemAllowed filters items only when the resolved user name is non-empty.
            Return CType(Me.ViewState("CurrentUser"), String)
        End Get
        Set(ByVal Value As String)
            Me.ViewState("CurrentUser") = Value
        End Set
    End Property
    'If set will be used to find the CurrentUser
    <CategoryAttribute("Menu Display"), BrowsableAttribute(True), DescriptionAttribute("Session variable that holds the current user logged into the system")> _
        Public Property CurrentUserSessionVar() As String
        Get
            Return CType(Me.ViewState("CurrentUserSessionVar"), String)
        End Get
        Set(ByVal Value As String)
            Me.ViewState("CurrentUserSessionVar") = Value
        End Set
    End Property
    '(Optional) Sets the source frame (where the menu to be placed) name for Bellevia UltimateMenu
    <CategoryAttribute("Menu Display"), BrowsableAttribute(True), DescriptionAttribute("Name of the source frame that Bellevia UltimateMenu is placed in")> _
        Property SourceFrame() As String
        Get
            Return CType(Me.ViewState("SourceFrame"), String)
        End Get
        Set(ByVal Value As String)
            Me.ViewState("SourceFrame") = Value
        End Set
    End Property
    '(Optional) Sets the target frame (where the submenu to be opened) name for Bellevia UltimateMenu
    <CategoryAttribute("Menu Display"), BrowsableAttribute(True), DescriptionAttribute("Name of the target frame to open the submenus of Bellevia UltimateMenu")> _
        Property TargetFrame() As String
        Get
            Return CType(Me.ViewState("TargetFrame"), String)
        End Get
        Set(ByVal Value As String)
            Me.ViewState("TargetFrame") = Value
        End Set
    End Property
    '(Optional) Sets the offsetx (where the submenu to be opened) of Bellevia UltimateMenu if target frame is used
    <CategoryAttribute("Menu Display"), BrowsableAttribute(True), DescriptionAttribute("Horizontal offset to open the submenus of Bellevia UltimateMenu in the target frame")> _
        Public Property TargetFrameOffsetX() As String
        Get
            Return CType(Me.ViewState("TargetFrameOffsetX"), String)
        End Get
        Set(ByVal Value As String)
            Me.ViewState("TargetFrameOffsetX") = Value
        End Set
    End Property
    '(Optional) Sets the offsety (where the submenu to be opened) of Bellevia UltimateMenu if target frame is used
    <CategoryAttribute("Menu Display"), BrowsableAttribute(True), DescriptionAttribute("Vertical offset to open the submenus of Bellevia UltimateMenu in the target frame")> _
        Public Property TargetFrameOffsetY() As String
        Get
            Return CType(Me.ViewState("TargetFrameOffsetY"), String)
        End Get
        Set(ByVal Value As String)
            Me.ViewState("TargetFrameOffsetY") = Value
        End Set
    End Property
    '(Optional) Sets Menu as a context menu that when mouse is clicked opens up 
    <CategoryAttribute("Menu Display"), BrowsableAttribute(True), DescriptionAttribute("Boolean to make Bellevia UltimateMenu a context menu that opens up by right-clicking on the mouse")> _
        Property ContextMenu() As String
        Get
            ' Flag properties are strings. The render code treats a flag as on only when its
            ' resolved value is exactly "True"; an empty value means the XML attribute or the
            ' default is used instead.
            Return CType(Me.ViewState("ContextMenu"), String)
        End Get
        Set(ByVal Value As String)
            Me.ViewState("ContextMenu") = Value
        End Set
    End Property
    '(Optional) Sets the ID of the control that the context menu should be attached to 
    <CategoryAttribute("Menu Display"), BrowsableAttribute(True), DescriptionAttribute("ID of the control that the context menu is attached to")> _
        Property ContextMenuSourceID() As String
        Get
            Return CType(Me.ViewState("ContextMenuSourceID"), String)
        End Get
        Set(ByVal Value As String)
            Me.ViewState("ContextMenuSourceID") = Value
        End Set
    End Property
    '(Optional) Sets Fade Overlap Duration for the transition of context menu
    <CategoryAttribute("Menu Display"), BrowsableAttribute(True), DescriptionAttribute("Fade overlap duration for the transition of the context menu")> _
        Property ContextMenuFadeOverlap() As String
        Get
            Return CType(Me.ViewState("ContextMenuFadeOverlap"), String)
        End Get
        Set(ByVal Value As String)
            Me.ViewState("ContextMenuFadeOverlap") = Value
        End Set
    End Property
    '(Optional) Sets to open the topmenu by clicking or hovering
    <CategoryAttribute("Menu Display"), BrowsableAttribute(True), DescriptionAttribute("Boolean to make Bellevia UltimateMenu open up by clicking on the topmenu")> _
        Public Property OpenOnClick() As String
        Get
            Return CType(Me.ViewState("OpenOnClick"), String)
        End Get
        Set(ByVal Value As String)
            Me.ViewState("OpenOnClick") = Value
        End Set
    End Property
    '(Optional) Sets to highlight the navigation path. Does not work when TargetFrame is set.
    <CategoryAttribute("Menu Display"), BrowsableAttribute(True), DescriptionAttribute("Boolean to highlight the navigation path in Bellevia UltimateMenu")> _
        Property HighlightPath() As String
        Get
            Return CType(Me.ViewState("HighlightPath"), String)
        End Get
        Set(ByVal Value As String)
            Me.ViewState("HighlightPath") = Value
        End Set
    End Property
    '(Optional) Sets the path-finding method: MatchPathAndQuery or MatchPathOnly
    <CategoryAttribute("Menu Display"), BrowsableAttribute(True), DescriptionAttribute("Method to find the navigation path in Bellevia UltimateMenu")> _
        Public Property PathFindingMethod() As String
        Get
            ' Only the exact value MatchPathOnly drops the query string when URLs are matched; any
            ' other value keeps it.
            Return CType(Me.ViewState("PathFindingMethod"), String)
        End Get
        Set(ByVal Value As String)
            Me.ViewState("PathFindingMethod") = Value
        End Set
    End Property
    '(Optional) Sets the ID of the selected item. 
    <CategoryAttribute("Menu Display"), BrowsableAttribute(True), DescriptionAttribute("ID of the selected item to manually find the navigation path in Bellevia UltimateMenu")> _
        Property SelectedItemID() As String
        Get
            Return CType(Me.ViewState("SelectedItemID"), String)
        End Get
        Set(ByVal Value As String)
            Me.ViewState("SelectedItemID") = Value
        End Set
    End Property
    '(Optional) Sets whether the selected item is enabled or not. True is disabled.
    <CategoryAttribute("Menu Display"), BrowsableAttribute(True), DescriptionAttribute("Boolean to disable the selected item in Bellevia UltimateMenu")> _
        Property DisableSelectedItem() As String
        Get
            Return CType(Me.ViewState("DisableSelectedItem"), String)
        End Get
        Set(ByVal Value As String)
            Me.ViewState("DisableSelectedItem") = Value
        End Set
    End Property
    '(Optional) Sets whether the navigation path is shown during hover as well as click or not.
    <CategoryAttribute("Menu Display"), BrowsableAttribute(True), DescriptionAttribute("Boolean to show the navigation path while passing the mouse through menu items")> _
        Public Property ShowPath() As String
        Get
            Return CType(Me.ViewState("ShowPath"), String)
        End Get
        Set(ByVal Value As String)
            Me.ViewState("ShowPath") = Value
        End Set
    End Property
    '(Optional) Sets the top level menu Tab View
    <CategoryAttribute("Menu Display"), BrowsableAttribute(True), DescriptionAttribute("Boolean to show the top menu like tab view")> _
        Public Property TabView() As String
        Get
            Return CType(Me.ViewState("TabView"), String)
        End Get
        Set(ByVal Value As String)
            Me.ViewState("TabView") = Value
        End Set
    End Property
    '(Optional) Sets the overlay of the menu. works only for IE.
    <CategoryAttribute("Menu Display"), BrowsableAttribute(True), DescriptionAttribute("Boolean to make Bellevia UltimateMenu open over the select boxes")> _
        Property MenuOverlay() As String
        Get
            Return CType(Me.ViewState("MenuOverlay"), String)
        End Get
        Set(ByVal Value As String)
            Me.ViewState("MenuOverlay") = Value
        End Set
    End Property
    'Source XML to generate Bellevia UltimateMenu
#Region "MenuSourceXml"
    <BrowsableAttribute(False), DescriptionAttribute("Source XML String for Bellevia UltimateMenu")> _
         Property MenuSourceXml() As String
        Get
            ' Holds the whole menu XML in ViewState, filled by DataBind or by Render after loading
            ' MenuSource. It travels with the page and is reused by later renders and by
            ' GetNavigationPath.
            Return CType(Me.ViewState("MenuSourceXml"), String)
        End Get
        Set(ByVal Value As String)
            Me.ViewState("MenuSourceXml") = Value
        End Set
    End Property
#End Region
#Region "Not listed properties"
    'Css text to create css classes hidden from the designer, normally set at runtime
    <BrowsableAttribute(False), DescriptionAttribute("Css Text for Bellevia Menu")> _
    Property MenuCssText() As String
        Get
            ' Not stored in ViewState. When non-empty, CreateMenuStyle writes it inline and Render
            ' skips the CSS file check.
            Return _menuCssText
        End Get
        Set(ByVal Value As String)
            _menuCssText = Value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Returns True by chance, and Render then replaces the whole menu with a notice. CInt rounds
    ''' to nearest with ties to even, so RandomInt is 4 exactly when CInt gives 3, that is when 6·x
    ''' lies in (2.5, 3.5), about one request in six. On the page with the builder ID the factor is
    ''' 12, about one in twelve. Example: x = 0.55 gives 3.3, CInt gives 3, plus 1 is 4, so the
    ''' result is True.
    ''' </summary>
    Private Function RandomDemoAd() As Boolean
        Dim myNumber As Double
        'Create an instance of the random number generator.
        Dim my_Random_Generator As New Random()
        myNumber = my_Random_Generator.NextDouble()
        Dim RandomInt As Integer
        If Page.ID = "BelleviaMenuBuilder" Then
            RandomInt = CInt(12 * myNumber) + 1
        Else
            RandomInt = CInt(6 * myNumber) + 1
        End If
        If RandomInt = 4 Then
            Return True
        Else
            Return False
        End If
    End Function

    'Render the menu
    Protected Overrides Sub Render(ByVal output As System.Web.UI.HtmlTextWriter)
        'Render the menu
        Dim errFlag As Boolean = False
        ' Render runs a chain of checks, each guarded by errFlag: load the XML, resolve settings,
        ' confirm that the loader script and CSS file exist, then pick the scripted or fallback
        ' menu. Any failure writes one red DIV instead, styled like the menu's outer DIV. errMsg
        ' stays empty when the XML only lacks a root or children, so that case shows an empty DIV.
        Dim errMsg As String = ""

        ' Without an HttpContext the control is being drawn in a designer, so only a placeholder
        ' box is written. The DesignMode ViewState entry limits the box to the first render of the
        ' instance.
        If Me.Context Is Nothing Then 'In Visual Studio.Net designer
            If Me.ViewState("DesignMode") Is Nothing Then
                Me.ViewState("DesignMode") = True
                outStr.Append("<DIV style='z-index:999;border-style:outset;border-width:2px;padding-left:4px;valign=middle;FONT-WEIGHT:bold;FONT-SIZE:8pt;WIDTH:100px;HEIGHT:30px;COLOR:#000000;FONT-FAMILY:Verdana;BACKGROUND-COLOR:#cedbf4;'>Bellevia&#8482; UltimateMenu</DIV>")
            End If
        Else 'not In Visual Studio.Net designer

            ' The title script is emitted before any checks, so it appears even when an error
            ' message replaces the menu.
            CreatePageTitle()

            ' When this returns True, none of the loading below runs and the error DIV carries the
            ' notice.
            errFlag = RandomDemoAd()
            If errFlag Then
                errMsg = "Visit <A HREF=""http://www.bellevia.com/"">www.bellevia.com</A> to buy the full version of MenuSuite™. Refresh page to see the menu."
            Else
                ' Must run only once per instance, because Hashtable.Add throws when a key is
                ' already present.
                InitializeDefaultValues()

                Dim MenuXml As New XmlDocument
                Try
                    ' DataBind may set MenuSourceXml from a DataSet, so it must run before
                    ' choosing between MenuSourceXml and MenuSource.
                    DataBind()
                    If MenuSourceXml <> "" Then
                        MenuXml.LoadXml(MenuSourceXml)
                    ElseIf MenuSource <> "" Then
                        Dim prefix As String = MenuSource
                        If prefix.Length >= 7 Then prefix = prefix.Substring(0, 7)
                        prefix = prefix.ToLower
                        If prefix = "file://" Or prefix = "http://" Or prefix = "https:/" _
                            Or MenuSource.IndexOf("\") > -1 Then
                            MenuXml.Load(MenuSource)
                        Else
                            MenuXml.Load(Page.MapPath(MenuSource))
                        End If

                    End If
                Catch
                    errFlag = True
                    errMsg = "Menu source XML cannot be loaded."
                End Try

                ' A load exception, a document with no root, or a root with no children all end
                ' rendering with the error DIV.
                If MenuXml.DocumentElement Is Nothing Then
                    errFlag = True
                ElseIf Not MenuXml.DocumentElement.HasChildNodes Then
                    errFlag = True
                End If

                If Not errFlag Then 'No Errors!
                    ' Caching the loaded document in ViewState lets later renders of this page use
                    ' it without reading the file.
                    If MenuSourceXml = "" Then MenuSourceXml = MenuXml.OuterXml

                    Dim MenuNode As XmlNode = MenuXml.DocumentElement
                    ' Must come before the script and CSS checks, because those paths are resolved
                    ' from the root attributes here.
                    GetMenuProperties(MenuNode)

                    Dim scriptFilePath As String = ""
                    Try
                        ' The loader script must exist on disk under the resolved script path.
                        ' MapPath throws for paths it cannot map, such as a full http URL, and
                        ' that is reported as an invalid URL.
                        scriptFilePath = Page.MapPath(_menuScriptPath & "BelleviaMenuScriptLoader.js")
                        If Not File.Exists(scriptFilePath) Then
                            errFlag = True
                            errMsg = "Menu script files not found."
                        End If
                    Catch
                        errFlag = True
                        errMsg = "Menu script path is not a valid URL."
                    End Try

                    If Not errFlag Then 'Still No Errors!


                        ' The CSS file is checked only when no inline CSS text was supplied.
                        If _menuCssFile <> "" And _menuCssText = "" Then
                            Dim cssFilePath As String = ""
                            Try
                                cssFilePath = Page.MapPath(_menuCssFile)
                                If Not File.Exists(cssFilePath) Then
                                    errFlag = True
                                    errMsg = "Menu css file not found."
                                End If
                            Catch
                                errFlag = True
                                errMsg = "Menu css path is not a valid URL."
                            End Try
                        End If

                        If Not errFlag Then 'Still still No errors

                            'Check if the method is available for the browser capabilities
                            Dim browser As HttpBrowserCapabilities = Page.Request.Browser
                            ' Browsers passing this name and major-version test get the scripted
                            ' menu. All others get the plain table from CreateMenuForDLB, as does
                            ' the first listed browser when its platform string contains "mac".
                            If (browser.Browser = "IE" And browser.MajorVersion >= 5 And browser.Platform.ToLower.IndexOf("mac") < 0) _
                                Or (browser.Browser = "Opera" And browser.MajorVersion >= 7) _
                                Or (browser.Browser = "Netscape" And browser.MajorVersion >= 5) Then

                                If browser.Browser <> "IE" Then BrowserNS = True

                                ' Highlighting needs _curPageItemId. A SelectedItemID supplies it
                                ' directly and skips the URL search.
                                If _menuHighlightPath = "True" Then
                                    If Not _menuSelectedItemID = "" Then 'get curPageItemId straight from selectedItemId
                                        _curPageItemId = _menuSelectedItemID
                                    Else 'we have to find the curPageItemId by parsing the menu source xml
                                        If _menuPathFindingMethod = MATCH_PATH_ONLY Then
                                            ' The request's physical path is lowercased so
                                            ' FindCurrentPageItemId can compare it with each
                                            ' item's mapped URL. The default method appends the
                                            ' query, e.g. c:\site\a.aspx?id=3.
                                            _curPagePath = Page.Request.PhysicalPath.ToLower
                                        Else
                                            _curPagePath = _
                                                String.Concat(Page.Request.PhysicalPath, Page.Request.Url.Query).ToLower
                                        End If
                                        ' The search starts at the root Group, the first child of
                                        ' the Menu element.
                                        FindCurrentPageItemId(MenuNode.FirstChild)
                                    End If

                                    ' The ancestor list is built only when a current item was
                                    ' found.
                                    If _curPageItemId <> "" Then
                                        FindNavigationPathToHighlight(MenuXml)
                                    End If
                                End If

                                ' The order of these calls matters. Styles and the script loader
                                ' come first, then the markup. The array script follows, since
                                ' AddInsertArrays emits everything CreateMenu queued. The tab and
                                ' filter scripts come last, because they address elements that
                                ' must already be in the page.
                                CreateMenuStyle()
                                AddScriptLoader(MenuNode)
                                CreateMenu(output, MenuNode.FirstChild)
                                AddInsertArrays()
                                AddTabViewScript()
                                CreateFilterAndTransitionScript(MenuNode)

                                ' With a target frame, a timer runs every 500 ms. Whenever that
                                ' frame's readyState is complete, it calls m664AflK with the frame
                                ' name, CSS file, wrapper DIV id, control id, layout letter and
                                ' frame offsets.
                                If browser.Browser = "IE" And _
                                    _menuTargetFrame <> "" And _
                                    Page.ID <> "BelleviaMenuBuilder" Then
                                    outStr.Append("<SCRIPT LANGUAGE=javascript>" & Environment.NewLine)
                                    outStr.Append("<!--" & Environment.NewLine)
                                    Dim strHV As String
                                    If Not _menuLayout = "vertical" Then
                                        strHV = "h"
                                    Else
                                        strHV = "v"
                                    End If
                                    outStr.Append("setInterval(""if (window.parent.frames['" & _menuTargetFrame & "'].document.readyState == 'complete') m664AflK('" & _menuTargetFrame & "','" & _menuCssFile & "','" & Me.ID & "D','" & Me.ID & "','" & strHV & "'," & _menuTargetFrameOffsetX & "," & _menuTargetFrameOffsetY & ");"", 500);" & Environment.NewLine)
                                    outStr.Append("//-->" & Environment.NewLine)
                                    outStr.Append("</SCRIPT>" & Environment.NewLine)
                                End If

                            Else

                                ' Fallback path: the CSS file is inlined, because the
                                ' stylesheet-loading script is not emitted here.
                                CreateMenuStyleForDLB()

                                ' The query parameter named Me.ID & "B" carries the item ID chosen
                                ' in the previous request; CreateMenuForDLB writes it into every
                                ' link.
                                Dim itemId As String = Page.Request.QueryString(Me.ID & "B")
                                Dim itemNode As XmlNode = Nothing
                                If itemId <> "" Then
                                    itemNode = FindItemNodeById(MenuXml, itemId)
                                End If
                                ' A missing or unknown id shows the top level. An item with
                                ' children shows its own submenu, and a leaf shows the group it
                                ' belongs to, which counts as top level when that group sits
                                ' directly under Menu.
                                If itemNode Is Nothing Then
                                    CreateMenuForDLB(output, MenuNode.FirstChild, Me.ID, "true")
                                Else
                                    If itemNode.HasChildNodes Then
                                        CreateMenuForDLB(output, itemNode.FirstChild, Me.ID, "")
                                    Else
                                        If itemNode.ParentNode.ParentNode.Name = "Menu" Then
                                            CreateMenuForDLB(output, itemNode.ParentNode, Me.ID, "true")
                                        Else
                                            CreateMenuForDLB(output, itemNode.ParentNode, Me.ID, "")
                                        End If
                                    End If
                                End If

                            End If
                        End If
                    End If 'Failed in tests
                End If 'empty or size=0
            End If 'If DemoVer then
        End If 'If Me.Context is nothing then

        If errFlag Then 'error during initialization of properties
            Dim strControlStyle As String
            strControlStyle = CreateTopmenuStyle()
            strControlStyle = strControlStyle & " color:red;font-family:Verdana;font-size:11px;"
            outStr.Append("<DIV style='" & strControlStyle & "'>")
            outStr.Append(errMsg)
            outStr.Append("</DIV>")
        End If

        ' Cleanup sees only what is still in outStr; text already flushed by CreateServerControl
        ' is not cleaned.
        CleanupOutput()
        output.Write(outStr.ToString)

    End Sub

    ''' <summary>
    ''' Strips trailing empty string arguments from the generated calls. Replacements run from the
    ''' longest run to the shortest, so any run collapses. For example, a call ending ,'','','')
    ''' loses ,'','') and becomes ,''), and the last pass turns that into ).
    ''' </summary>
    Private Sub CleanupOutput()
        'Removes the extra unnecessary strings in the JS init calls
        outStr.Replace(",'','','','','','','','','','','','','','','','')", ")")
        outStr.Replace(",'','','','','','','','')", ")")
        outStr.Replace(",'','','','')", ")")
        outStr.Replace(",'','')", ")")
        outStr.Replace(",'')", ")")
    End Sub

    ''' <summary>
    ''' Keys follow the pattern that GetMenuProperty, GetGroupProperty and GetItemProperty build:
    ''' "_menu", "_group" or "_item" followed by the attribute name. An attribute whose key is
    ''' missing here reads as Nothing when absent.
    ''' </summary>
    Private Sub InitializeDefaultValues()
        'Pre-calculated default values so we don't need to check for the IsSet or SupportsDefaultValue tests each time
        DefaultValue.Add("_menuScriptPath", "/BelleviaMenuBuilder/Scripts")
        DefaultValue.Add("_menuImagePath", "/BelleviaMenuBuilder/Images/UltimateMenu")
        DefaultValue.Add("_menuCssFile", "/BelleviaMenuBuilder/BelleviaMenuStyles.css")
        DefaultValue.Add("_menuBaseURL", "")
        DefaultValue.Add("_menuCurrentUser", "")
        DefaultValue.Add("_menuCurrentUserSessionVar", "")
        DefaultValue.Add("_menuSourceFrame", "")
        DefaultValue.Add("_menuTargetFrame", "")
        DefaultValue.Add("_menuTargetFrameOffsetX", "0")
        DefaultValue.Add("_menuTargetFrameOffsetY", "0")
        DefaultValue.Add("_menuUseDefaultRightIcon", "True")
        DefaultValue.Add("_menuUseArrowForNoOnClick", "True")
        DefaultValue.Add("_menuHideTimeout", "300")
        DefaultValue.Add("_menuShowTimeout", "300")
        DefaultValue.Add("_menuScrollTimeout", "10")
        DefaultValue.Add("_menuScrollIncrement", "3")
        DefaultValue.Add("_menuLayout", "Horizontal")
        DefaultValue.Add("_menuContextMenu", "False")
        DefaultValue.Add("_menuContextMenuSourceID", "")
        DefaultValue.Add("_menuContextMenuFadeOverlap", "0.50")
        DefaultValue.Add("_menuOpenOnClick", "False")
        DefaultValue.Add("_menuHighlightPath", "False")
        DefaultValue.Add("_menuPathFindingMethod", MATCH_PATH_AND_QUERY)
        DefaultValue.Add("_menuSelectedItemID", "")
        DefaultValue.Add("_menuDisableSelectedItem", "True")
        DefaultValue.Add("_menuShowPath", "True")
        DefaultValue.Add("_menuTabView", "False")
        DefaultValue.Add("_menuMenuOverlay", "True")
        DefaultValue.Add("_menuMenuCssClass", "BelleviaMenu")
        DefaultValue.Add("_menuMenuItemCssClass", "BelleviaMenuItem")
        DefaultValue.Add("_menuMenuItemOverCssClass", "BelleviaMenuItemOver")
        DefaultValue.Add("_menuMenuItemClickCssClass", "BelleviaMenuItemClick")
        DefaultValue.Add("_menuMenuItemSelectCssClass", "BelleviaMenuItemSelect")
        DefaultValue.Add("_menuMenuItemOnPathCssClass", "BelleviaMenuItemOnPath")
        DefaultValue.Add("_menuMenuItemWidth", "")
        DefaultValue.Add("_menuMenuItemHeight", "")
        DefaultValue.Add("_menuMenuItemNowrap", "Default")
        DefaultValue.Add("_menuDefaultGroupCssClass", "BelleviaGroup")
        DefaultValue.Add("_menuDefaultOffsetX", "0")
        DefaultValue.Add("_menuDefaultOffsetY", "0")
        DefaultValue.Add("_menuDefaultDisabledItemCssClass", "BelleviaDisabledItem")
        DefaultValue.Add("_menuDefaultScrollArrowCssClass", "BelleviaScrollArrow")
        DefaultValue.Add("_menuDefaultScrollArrowOverCssClass", "BelleviaScrollArrowOver")
        DefaultValue.Add("_menuDefaultDisabledScrollArrowCssClass", "BelleviaDisabledScrollArrow")
        DefaultValue.Add("_menuDefaultItemCssClass", "BelleviaItem")
        DefaultValue.Add("_menuDefaultItemOverCssClass", "BelleviaItemOver")
        DefaultValue.Add("_menuDefaultItemSelectCssClass", "BelleviaItemSelect")
        DefaultValue.Add("_menuDefaultItemOnPathCssClass", "BelleviaItemOnPath")
        DefaultValue.Add("_menuDefaultItemWidth", "")
        DefaultValue.Add("_menuDefaultItemHeight", "")
        DefaultValue.Add("_menuDefaultItemNowrap", "Default")
        DefaultValue.Add("_menuDefaultLeftIconWidth", "")
        DefaultValue.Add("_menuDefaultLeftIconHeight", "")
        DefaultValue.Add("_menuDefaultRightIconWidth", "")
        DefaultValue.Add("_menuDefaultRightIconHeight", "")


        ' Group defaults apply to every submenu Group element; the top-level layout comes from the
        ' menu-level Layout instead.
        DefaultValue.Add("_groupLayout", "Vertical")
        DefaultValue.Add("_groupVerticalOpenDirection", "Auto")
        DefaultValue.Add("_groupHorizontalAlign", "Auto")
        DefaultValue.Add("_groupHorizontalOpenDirection", "Auto")
        DefaultValue.Add("_groupVerticalAlign", "Auto")
        DefaultValue.Add("_groupScrolling", "False")
        DefaultValue.Add("_groupAutoScrollHeight", "False")
        DefaultValue.Add("_groupScrollWidth", "150")
        DefaultValue.Add("_groupScrollHeight", "50")
        DefaultValue.Add("_groupScrollArrowCssClass", "")
        DefaultValue.Add("_groupScrollArrowOverCssClass", "")
        DefaultValue.Add("_groupDisabledScrollArrowCssClass", "")
        DefaultValue.Add("_groupFilter", "None")
        DefaultValue.Add("_groupTransition", "None")
        DefaultValue.Add("_groupOffsetX", "")
        DefaultValue.Add("_groupOffsetY", "")
        DefaultValue.Add("_groupGroupCssClass", "")
        DefaultValue.Add("_groupDisabledItemCssClass", "")
        DefaultValue.Add("_groupDefaultItemCssClass", "")
        DefaultValue.Add("_groupDefaultItemOverCssClass", "")
        DefaultValue.Add("_groupDefaultItemSelectCssClass", "")
        DefaultValue.Add("_groupDefaultItemOnPathCssClass", "")
        DefaultValue.Add("_groupDefaultItemWidth", "")
        DefaultValue.Add("_groupDefaultItemHeight", "")
        DefaultValue.Add("_groupDefaultItemNowrap", "Default")
        DefaultValue.Add("_groupDefaultLeftIconWidth", "")
        DefaultValue.Add("_groupDefaultLeftIconHeight", "")
        DefaultValue.Add("_groupDefaultRightIconWidth", "")
        DefaultValue.Add("_groupDefaultRightIconHeight", "")

        ' Filter and transition parameters are keyed by effect name plus parameter name, e.g.
        ' Filter_Transparent_Opacity, matching the names CreateFilterAndTransitionStyles asks for.
        DefaultValue.Add("_groupFilter_Transparent_Opacity", "50")
        DefaultValue.Add("_groupFilter_Rotation_Rotation", "3")
        DefaultValue.Add("_groupFilter_DropShadow_Color", "#999999")
        DefaultValue.Add("_groupFilter_DropShadow_OffsetX", "5")
        DefaultValue.Add("_groupFilter_DropShadow_OffsetY", "5")
        DefaultValue.Add("_groupFilter_Gradient_GradientType", "0")
        DefaultValue.Add("_groupFilter_Gradient_StartColor", "#6699ff")
        DefaultValue.Add("_groupFilter_Gradient_EndColor", "#ccffcc")
        DefaultValue.Add("_groupFilter_Shadow_Direction", "135")
        DefaultValue.Add("_groupFilter_Shadow_Color", "#999999")
        DefaultValue.Add("_groupFilter_Shadow_Strength", "5")

        DefaultValue.Add("_groupTransition_Fade_Overlap", "0.50")
        DefaultValue.Add("_groupTransition_GradientWipe_GradientSize", "0.50")
        DefaultValue.Add("_groupTransition_GradientWipe_WipeStyle", "0")
        DefaultValue.Add("_groupTransition_GradientWipe_Motion", "Forward")
        DefaultValue.Add("_groupTransition_Iris_IrisStyle", "Circle")
        DefaultValue.Add("_groupTransition_Iris_Motion", "Out")
        DefaultValue.Add("_groupTransition_Pixelate_MaxSquare", "5")
        DefaultValue.Add("_groupTransition_RandomDissolve_Duration", "0.50")
        DefaultValue.Add("_groupTransition_Wheel_Spokes", "2")

        DefaultValue.Add("_itemID", "")
        DefaultValue.Add("_itemCaption", "")
        DefaultValue.Add("_itemType", "Text")
        DefaultValue.Add("_itemAllowedUsers", "")
        DefaultValue.Add("_itemServerControlID", "")
        DefaultValue.Add("_itemImagePath", "")
        DefaultValue.Add("_itemImageOverPath", "")
        DefaultValue.Add("_itemImageToolTip", "")
        DefaultValue.Add("_itemImageWidth", "")
        DefaultValue.Add("_itemImageHeight", "")
        DefaultValue.Add("_itemHotKey", "")
        DefaultValue.Add("_itemClientCall", "")
        DefaultValue.Add("_itemPostBackValue", "")
        DefaultValue.Add("_itemURL", "")
        DefaultValue.Add("_itemTarget", "")
        DefaultValue.Add("_itemItemCssClass", "")
        DefaultValue.Add("_itemItemOverCssClass", "")
        DefaultValue.Add("_itemItemSelectCssClass", "")
        DefaultValue.Add("_itemItemOnPathCssClass", "")
        DefaultValue.Add("_itemItemWidth", "")
        DefaultValue.Add("_itemItemHeight", "")
        DefaultValue.Add("_itemItemNowrap", "Default")
        DefaultValue.Add("_itemItemToolTip", "")
        DefaultValue.Add("_itemItemStatus", "")
        DefaultValue.Add("_itemItemOverClientCall", "")
        DefaultValue.Add("_itemItemOutClientCall", "")
        DefaultValue.Add("_itemLeftIcon", "")
        DefaultValue.Add("_itemLeftIconOver", "")
        DefaultValue.Add("_itemLeftIconWidth", "")
        DefaultValue.Add("_itemLeftIconHeight", "")
        DefaultValue.Add("_itemRightIcon", "")
        DefaultValue.Add("_itemRightIconOver", "")
        DefaultValue.Add("_itemRightIconWidth", "")
        DefaultValue.Add("_itemRightIconHeight", "")
        ' The separator default is a bare file name, so AddBasePathToItemPath prefixes it with the
        ' resolved image path.
        DefaultValue.Add("_itemSeparatorImage", "SeparatorDarkGray.gif")
        DefaultValue.Add("_itemSeparatorCssClass", "")
        DefaultValue.Add("_itemSeparatorWidth", "")
        DefaultValue.Add("_itemSeparatorHeight", "")
        DefaultValue.Add("_itemEnabled", "True")
        DefaultValue.Add("_itemVisible", "True")

    End Sub

    ''' <summary>
    ''' Each setting comes from the control property when non-empty, otherwise from the root
    ''' attribute, otherwise from DefaultValue. Some settings override others: a context menu forces
    ''' OpenOnClick off, and a target frame forces HighlightPath off. Paths are normalised so later
    ''' code can append file names directly.
    ''' </summary>
    Private Sub GetMenuProperties(ByVal menuNode As XmlNode)
        'Determine the menu-level properties for the ultimate menu 
        'If not set explicitly, set them from the xml file
        _menuUseDefaultRightIcon = GetMenuProperty("UseDefaultRightIcon", menuNode)
        _menuUseArrowForNoOnClick = GetMenuProperty("UseArrowForNoOnClick", menuNode)
        _menuHideTimeout = GetMenuProperty("HideTimeout", menuNode)
        _menuShowTimeout = GetMenuProperty("ShowTimeout", menuNode)
        _menuScrollTimeout = GetMenuProperty("ScrollTimeout", menuNode)
        _menuScrollIncrement = GetMenuProperty("ScrollIncrement", menuNode)
        ' Layout is lowercased because the rendering code compares it with "horizontal" and
        ' "vertical".
        _menuLayout = GetMenuProperty("Layout", menuNode).ToLower

        _menuMenuCssClass = GetMenuProperty("MenuCssClass", menuNode)
        _menuMenuItemCssClass = GetMenuProperty("MenuItemCssClass", menuNode)
        _menuMenuItemWidth = GetMenuProperty("MenuItemWidth", menuNode)
        _menuMenuItemHeight = GetMenuProperty("MenuItemHeight", menuNode)
        _menuMenuItemNowrap = GetMenuProperty("MenuItemNowrap", menuNode)
        _menuMenuItemOverCssClass = GetMenuProperty("MenuItemOverCssClass", menuNode)
        _menuMenuItemClickCssClass = GetMenuProperty("MenuItemClickCssClass", menuNode)
        _menuMenuItemSelectCssClass = GetMenuProperty("MenuItemSelectCssClass", menuNode)
        _menuMenuItemOnPathCssClass = GetMenuProperty("MenuItemOnPathCssClass", menuNode)

        _menuDefaultGroupCssClass = GetMenuProperty("DefaultGroupCssClass", menuNode)
        _menuDefaultOffsetX = GetMenuProperty("DefaultOffsetX", menuNode)
        _menuDefaultOffsetY = GetMenuProperty("DefaultOffsetY", menuNode)
        _menuDefaultDisabledItemCssClass = GetMenuProperty("DefaultDisabledItemCssClass", menuNode)
        _menuDefaultScrollArrowCssClass = GetMenuProperty("DefaultScrollArrowCssClass", menuNode)
        _menuDefaultScrollArrowOverCssClass = GetMenuProperty("DefaultScrollArrowOverCssClass", menuNode)
        _menuDefaultDisabledScrollArrowCssClass = GetMenuProperty("DefaultDisabledScrollArrowCssClass", menuNode)
        _menuDefaultItemCssClass = GetMenuProperty("DefaultItemCssClass", menuNode)
        _menuDefaultItemOverCssClass = GetMenuProperty("DefaultItemOverCssClass", menuNode)
        _menuDefaultItemSelectCssClass = GetMenuProperty("DefaultItemSelectCssClass", menuNode)
        _menuDefaultItemOnPathCssClass = GetMenuProperty("DefaultItemOnPathCssClass", menuNode)
        _menuDefaultItemWidth = GetMenuProperty("DefaultItemWidth", menuNode)
        _menuDefaultItemHeight = GetMenuProperty("DefaultItemHeight", menuNode)
        _menuDefaultItemNowrap = GetMenuProperty("DefaultItemNowrap", menuNode)
        _menuDefaultLeftIconWidth = GetMenuProperty("DefaultLeftIconWidth", menuNode)
        _menuDefaultLeftIconHeight = GetMenuProperty("DefaultLeftIconHeight", menuNode)
        _menuDefaultRightIconWidth = GetMenuProperty("DefaultRightIconWidth", menuNode)
        _menuDefaultRightIconHeight = GetMenuProperty("DefaultRightIconHeight", menuNode)

        If ScriptPath = "" Then
            _menuScriptPath = GetMenuProperty("ScriptPath", menuNode)
        Else
            'If ScriptPath is passed as a control parameter, use it
            _menuScriptPath = ScriptPath
        End If

        If _menuScriptPath <> "" Then 'not set. it is okay.
            ' A leading "~" becomes the application path without its trailing slash, and a slash
            ' is appended when missing. With application path /app, "~/Scripts" becomes
            ' "/app/Scripts/"; at the site root "/" trims to "", giving "/Scripts/".
            If _menuScriptPath.StartsWith("~") Then
                _menuScriptPath = _menuScriptPath.Replace("~", Page.Request.ApplicationPath.TrimEnd("/"c))
            End If
            ' Render and AddScriptLoader concatenate script file names onto this path, so it must
            ' end in "/".
            If Not _menuScriptPath.EndsWith("/") Then
                _menuScriptPath = _menuScriptPath & "/"
            End If
        End If

        If ImagePath = "" Then
            _menuImagePath = GetMenuProperty("ImagePath", menuNode)
        Else
            _menuImagePath = ImagePath
        End If

        ' The image path gets the same normalisation; CreateScrollArrow and AddBasePathToItemPath
        ' append image names to it.
        If _menuImagePath <> "" Then 'not set. it is okay.
            If _menuImagePath.StartsWith("~") Then
                _menuImagePath = _menuImagePath.Replace("~", Page.Request.ApplicationPath.TrimEnd("/"c))
            End If
            If Not _menuImagePath.EndsWith("/") Then
                _menuImagePath = _menuImagePath & "/"
            End If
        End If

        If CssFile = "" Then
            _menuCssFile = GetMenuProperty("CssFile", menuNode)
        Else
            _menuCssFile = CssFile
        End If

        ' The CSS file gets no trailing slash, because it names a file rather than a folder.
        If _menuCssFile <> "" _
                            AndAlso _menuCssFile.StartsWith("~") Then
            _menuCssFile = _menuCssFile.Replace("~", Page.Request.ApplicationPath.TrimEnd("/"c))
        End If

        If BaseURL = "" Then
            _menuBaseURL = GetMenuProperty("BaseURL", menuNode)
        Else
            _menuBaseURL = BaseURL
        End If

        ' A trailing slash lets AddBasePathToItemPath prefix relative item URLs directly.
        If _menuBaseURL <> "" Then
            If Not _menuBaseURL.EndsWith("/") Then
                _menuBaseURL = _menuBaseURL & "/"
            End If
        End If

        ' The user is resolved from the CurrentUser property, then the CurrentUser attribute, then
        ' the session variable named by the CurrentUserSessionVar property or attribute. A missing
        ' session entry leaves _menuCurrentUser as Nothing, and ItemAllowed then shows every item.
        If CurrentUser = "" Then
            _menuCurrentUser = GetMenuProperty("CurrentUser", menuNode)
            If _menuCurrentUser = "" Then
                If CurrentUserSessionVar = "" Then
                    _menuCurrentUserSessionVar = GetMenuProperty("CurrentUserSessionVar", menuNode)
                    If _menuCurrentUserSessionVar <> "" Then
                        _menuCurrentUser = CType(Page.Session(_menuCurrentUserSessionVar), String)
                    End If
                Else
                    _menuCurrentUser = CType(Page.Session(CurrentUserSessionVar), String)
                End If
            End If
        Else
            _menuCurrentUser = CurrentUser
        End If

        If SourceFrame = "" Then
            _menuSourceFrame = GetMenuProperty("SourceFrame", menuNode)
        Else
            _menuSourceFrame = SourceFrame
        End If

        If TargetFrame = "" Then
            _menuTargetFrame = GetMenuProperty("TargetFrame", menuNode)
        Else
            _menuTargetFrame = TargetFrame
        End If

        If TargetFrameOffsetX = "" Then
            _menuTargetFrameOffsetX = GetMenuProperty("TargetFrameOffsetX", menuNode)
        Else
            _menuTargetFrameOffsetX = TargetFrameOffsetX
        End If

        If TargetFrameOffsetY = "" Then
            _menuTargetFrameOffsetY = GetMenuProperty("TargetFrameOffsetY", menuNode)
        Else
            _menuTargetFrameOffsetY = TargetFrameOffsetY
        End If

        If ContextMenu = "" Then
            _menuContextMenu = GetMenuProperty("ContextMenu", menuNode)
        Else
            _menuContextMenu = ContextMenu
        End If

        If ContextMenuSourceID = "" Then
            _menuContextMenuSourceID = GetMenuProperty("ContextMenuSourceID", menuNode)
        Else
            _menuContextMenuSourceID = ContextMenuSourceID
        End If

        If ContextMenuFadeOverlap = "" Then
            _menuContextMenuFadeOverlap = GetMenuProperty("ContextMenuFadeOverlap", menuNode)
        Else
            _menuContextMenuFadeOverlap = ContextMenuFadeOverlap
        End If

        ' A context menu never opens on click: OpenOnClick is forced to "False" whatever the
        ' property or XML say.
        If _menuContextMenu = "True" Then
            _menuOpenOnClick = "False"
        Else
            If OpenOnClick = "" Then
                _menuOpenOnClick = GetMenuProperty("OpenOnClick", menuNode)
            Else
                _menuOpenOnClick = OpenOnClick
            End If
        End If

        ' With a target frame, highlighting is forced off. For tab view,
        ' GetInitiallyOpenTabGroupId then runs its own current-item search.
        If _menuTargetFrame <> "" Then
            _menuHighlightPath = "False" 'override highlightpath with this situation 
        Else 'targetframe is not set
            If HighlightPath = "" Then
                _menuHighlightPath = GetMenuProperty("HighlightPath", menuNode)
            Else
                _menuHighlightPath = HighlightPath
            End If
        End If

        If PathFindingMethod = "" Then
            _menuPathFindingMethod = GetMenuProperty("PathFindingMethod", menuNode)
        Else
            _menuPathFindingMethod = PathFindingMethod
        End If

        If SelectedItemID = "" Then
            _menuSelectedItemID = GetMenuProperty("SelectedItemID", menuNode)
        Else
            _menuSelectedItemID = SelectedItemID
        End If

        If DisableSelectedItem = "" Then
            _menuDisableSelectedItem = GetMenuProperty("DisableSelectedItem", menuNode)
        Else
            _menuDisableSelectedItem = DisableSelectedItem
        End If

        If ShowPath = "" Then
            _menuShowPath = GetMenuProperty("ShowPath", menuNode)
        Else
            _menuShowPath = ShowPath
        End If

        If TabView = "" Then
            _menuTabView = GetMenuProperty("TabView", menuNode)
        Else
            _menuTabView = TabView
        End If

        If MenuOverlay = "" Then
            _menuMenuOverlay = GetMenuProperty("MenuOverlay", menuNode)
        Else
            _menuMenuOverlay = MenuOverlay
        End If

    End Sub

    ''' <summary>
    ''' These three wrappers read an attribute from a Menu, Group or Item node and pick the
    ''' DefaultValue key by prefix. For example, GetItemProperty("Visible", n) falls back to the
    ''' "_itemVisible" entry, "True".
    ''' </summary>
    Private Function GetMenuProperty(ByVal name As String, ByVal menuNode As XmlNode) As String
        Return GetAttribute(name, menuNode, "_menu" & name)
    End Function

    Private Function GetGroupProperty(ByVal name As String, ByVal groupNode As XmlNode) As String
        Return GetAttribute(name, groupNode, "_group" & name)
    End Function

    Private Function GetItemProperty(ByVal name As String, ByVal itemNode As XmlNode) As String
        Return GetAttribute(name, itemNode, "_item" & name)
    End Function

    ''' <summary>
    ''' An attribute that exists but is empty returns "" rather than the default, so an empty
    ''' attribute falls back only where a caller tests for "" itself.
    ''' </summary>
    Private Function GetAttribute(ByVal name As String, ByVal node As XmlNode, ByVal defaultName As String) As String
        Dim atnode As XmlNode = node.Attributes.GetNamedItem(name)
        If Not atnode Is Nothing Then
            Return atnode.InnerText
        Else
            'Return the default value
            Return CType(DefaultValue(defaultName), String)
        End If
    End Function

    ''' <summary>
    ''' Builds the scripted menu. It wraps the menu in a DIV when a target frame is used and queues
    ''' the menu-level NzJLwzbq call. It then renders the top group through CreateItems, which also
    ''' renders every submenu, and writes the hidden target anchors.
    ''' </summary>
    Private Sub CreateMenu(ByVal output As System.Web.UI.HtmlTextWriter, ByRef menuNode As XmlNode)
        'Create the menu for the topmenu group
        'points every menu item, hooks up scripts in css classes

        Dim strDIVId As String
        ' The wrapper DIV id is Me.ID & "D". Without a frame strDIVId stays Nothing and is sent as
        ' an empty argument.
        If Not _menuTargetFrame = "" And Not Page.ID = "BelleviaMenuBuilder" Then 'remove the clutter when we are using the iframe on menu open
            strDIVId = Me.ID & "D"
            outStr.Append("<DIV id=" & strDIVId & ">")
        End If
        'DIV controls the visibility after being closed by onclick

        Dim strContextMenu, strInitiallyOpenTabGroupId, strOverlay As String

        Dim strOpenOnClick As String
        ' Without open-on-click the click CSS class is blanked, so the script receives an empty
        ' class.
        If _menuOpenOnClick = "True" Then
            strOpenOnClick = "true"
        Else
            _menuMenuItemClickCssClass = ""
        End If

        If _menuContextMenu = "True" Then
            strContextMenu = "true"
        End If

        Dim strShowPath As String
        If _menuShowPath = "True" Then strShowPath = "true"

        Dim strTabView As String
        If _menuTabView = "True" Then
            strTabView = "true"
            ' In tab view only, this finds the tab to open on load. It also sets
            ' _initiallyOpenTabItemId for AddTabViewScript.
            strInitiallyOpenTabGroupId = GetInitiallyOpenTabGroupId(menuNode)
        End If

        If _menuMenuOverlay = "True" Then
            strOverlay = "true"
        End If

        ' On the page with the builder ID, frames are ignored and the menu is written as a normal
        ' in-page menu.
        If Page.ID = "BelleviaMenuBuilder" Then
            _menuSourceFrame = ""
            _menuTargetFrame = ""
        End If

        ' "''" is a JavaScript empty-string literal. Offsets are written unquoted into the call,
        ' so this keeps the argument list valid.
        If _menuTargetFrame = "" Then
            _menuTargetFrameOffsetX = "''"
            _menuTargetFrameOffsetY = "''"
        End If

        ' The argument order here is the contract with the script. Nothing-valued strings
        ' concatenate as empty, and trailing empties are removed later by CleanupOutput.
        arrStr.Append("NzJLwzbq('" & Me.ID & "'," & _
                    _menuHideTimeout & "," & _
                    _menuShowTimeout & ",'" & _
                    strOpenOnClick & "','" & _
                    _menuMenuItemClickCssClass & "','" & _
                    strContextMenu & "','" & _
                    _menuContextMenuSourceID & "','")
        arrStr.Append(strOverlay & "','" & _
                    strShowPath & "','" & _
                    _menuSourceFrame & "','" & _
                    _menuTargetFrame & "','" & _
                    _menuCssFile & "','" & _
                    strDIVId & "'," & _
                    _menuTargetFrameOffsetX & "," & _
                    _menuTargetFrameOffsetY & ",'" & _
                    strTabView & "','" & _
                    strInitiallyOpenTabGroupId & "');")

        ' The top group's id is Me.ID itself. Filter "None" and scroll "False" keep the top level
        ' unscrolled and unfiltered.
        CreateItems(output, menuNode, Me.ID, "true", _menuLayout, "None", "False") 'begin creating Topmenu Group

        ' Anchors collected while rendering items go in one span after the top-level DIV, so each
        ' onclick can find its itemId & "_a" element.
        If _targetStr.ToString <> "" Then 'a target frame was set
            outStr.Append("<span>")
            outStr.Append(_targetStr.ToString)
            outStr.Append("</span>")
        End If

        If Not _menuTargetFrame = "" And Page.ID <> "BelleviaMenuBuilder" Then 'remove the clutter when we are using the iframe on menu open
            outStr.Append("</DIV>")
        End If
    End Sub

    ''' <summary>
    ''' Finds which top-level tab starts open and returns the id of its submenu. With highlighting
    ''' off, Render has not located the current item, so this searches here. It runs
    ''' FindNavigationPathToHighlight on a temporary document that holds just this group.
    ''' </summary>
    Private Function GetInitiallyOpenTabGroupId(ByRef groupNode As XmlNode) As String

        Dim tabgroupId As String

        If _menuHighlightPath <> "True" Then
            If Not _menuSelectedItemID = "" Then 'get curPageItemId straight from selectedItemId
                _curPageItemId = _menuSelectedItemID
            Else 'we have to find the curPageItemId by parsing the menu source xml
                If _menuPathFindingMethod = MATCH_PATH_ONLY Then
                    _curPagePath = Page.Request.PhysicalPath.ToLower
                Else
                    _curPagePath = _
                        String.Concat(Page.Request.PhysicalPath, Page.Request.Url.Query).ToLower
                End If
                FindCurrentPageItemId(groupNode)
                If _curPageItemId <> "" Then
                    Dim groupXml As New XmlDocument
                    ' Wrapping the group in a Menu element gives the same Menu/Group/Item shape as
                    ' the full document, so the parent walk stops at Menu.
                    groupXml.LoadXml("<Menu>" & groupNode.OuterXml & "</Menu>")
                    FindNavigationPathToHighlight(groupXml)
                End If
            End If
        End If

        Dim childNodes As XmlNodeList = groupNode.ChildNodes
        Dim itemCount As Integer = childNodes.Count
        Dim itemNode As XmlNode
        Dim itemId As String
        Dim i, groupCount As Integer

        ' The first top-level item that is current or on the path wins. Item numbers count all
        ' children, while group numbers count only items that will get a submenu, matching
        ' CreateItems. Example: items A (no submenu), B (submenu) and C (submenu, current) under
        ' control M1 give tab item M1I3 and group M1G2.
        For i = 0 To itemCount - 1
            itemNode = childNodes(i)
            itemId = GetItemProperty("ID", itemNode)
            If itemId = _curPageItemId OrElse CheckItemOnPath(itemId) Then
                _initiallyOpenTabItemId = Me.ID & "I" & i + 1
                If itemNode.HasChildNodes Then
                    ' A current item without a submenu still marks its tab but returns no group
                    ' id.
                    tabgroupId = Me.ID & "G" & groupCount + 1
                End If
                Exit For
            End If
            'groups are numbered over the items that get a submenu
            If GetItemProperty("Visible", itemNode) <> "False" And GetItemProperty("Enabled", itemNode) <> "False" And ItemAllowed(itemNode) AndAlso itemNode.HasChildNodes Then
                groupCount = groupCount + 1
            End If
        Next i

        Return tabgroupId

    End Function

    ''' <summary>
    ''' Renders one level as a plain table of links for browsers that fail the capability test. Each
    ''' link carries Me.ID &amp; "B" = item ID so the next request knows which level to show, and
    ''' sub-levels begin with a Back link. The menu-level layout is used at every depth.
    ''' </summary>
    Private Sub CreateMenuForDLB(ByVal output As System.Web.UI.HtmlTextWriter, ByRef groupNode As XmlNode, ByVal groupId As String, ByVal topLevel As String)
        'Used only when DHTML is not supported

        Dim itemId, pageURL, itemURL, target As String
        Dim GroupCssClass As String
        ' The top level falls back to the WebControl CssClass when no menu class resolves.
        If topLevel = "true" Then
            GroupCssClass = _menuMenuCssClass
            If GroupCssClass = "" Then GroupCssClass = CssClass 'CssClass is set
        Else
            GroupCssClass = GetGroupProperty("GroupCssClass", groupNode)
            If GroupCssClass = "" Then GroupCssClass = _menuDefaultGroupCssClass
        End If
        Dim itemNode As XmlNode
        Dim itemNodes As XmlNodeList
        Dim i, intItems As Integer
        Dim image, itemCssClass, itemOverCssClass, itemEnabled, itemVisible, leftIconId, leftIcon, leftIconOver, rightIconId, rightIcon, rightIconOver, cellStyle, itemType, separatorImage, itemToolTip As String
        Dim separatorWidth, separatorHeight, itemSeparatorCssClass, imageToolTip As String

        Dim layout As String = _menuLayout

        Dim itemWidth, itemHeight, itemNowrap, imageWidth, imageHeight, leftIconWidth, leftIconHeight, rightIconWidth, rightIconHeight As String

        Dim controlStyle As String = CreateTopmenuStyle()

        outStr.Append("<DIV class=" & GroupCssClass & " style='" & controlStyle & "'>")

        outStr.Append("<TABLE border=0 cellspacing=0 cellpadding=0>")

        If layout = "horizontal" Then
            outStr.Append("<TR>")
        End If

        itemNodes = groupNode.ChildNodes
        intItems = itemNodes.Count
        For i = 0 To intItems - 1 'All the menu items on topmenu

            itemNode = itemNodes(i)
            ' This positional id names separator cells; enabled items later replace it with their
            ' ID attribute for use in links.
            itemId = groupId & "I" & i + 1

            itemVisible = GetItemProperty("Visible", itemNode)
            If itemVisible <> "False" And ItemAllowed(itemNode) Then

                itemType = GetItemProperty("Type", itemNode)

                If itemType = "ServerControl" Then

                    GetItemCssClasses(topLevel, itemNode, groupNode, itemCssClass, itemOverCssClass)

                    If layout = "horizontal" Then
                        outStr.Append("<TD class=" & itemCssClass & ">")
                    Else 'layout can only be vertical or horizontal
                        outStr.Append("<TR><TD class=" & itemCssClass & ">")
                    End If

                    CreateServerControl(output, itemNode)

                    If layout = "horizontal" Then
                        outStr.Append("</TD>")
                    Else
                        outStr.Append("</TD></TR>")
                    End If

                ElseIf itemType = "Separator" Then

                    separatorImage = GetItemProperty("SeparatorImage", itemNode)
                    separatorWidth = GetItemProperty("SeparatorWidth", itemNode)
                    separatorHeight = GetItemProperty("SeparatorHeight", itemNode)
                    itemSeparatorCssClass = GetItemProperty("SeparatorCssClass", itemNode)
                    If itemSeparatorCssClass <> "" Then itemSeparatorCssClass = " class=" & itemSeparatorCssClass

                    separatorImage = AddBasePathToItemPath(separatorImage, _menuImagePath)

                    If layout = "horizontal" Then

                        ' In a horizontal menu, a separator is forced to 1×20 unless its group is
                        ' horizontal; otherwise missing sizes still default to 1×20. The vertical
                        ' branch below mirrors this with 100×1.
                        If GetGroupProperty("Layout", groupNode).ToLower <> "horizontal" Then
                            separatorWidth = "1"
                            separatorHeight = "20"
                        Else
                            If separatorWidth = "" Then
                                separatorWidth = "1"
                            End If
                            If separatorHeight = "" Then
                                separatorHeight = "20"
                            End If
                        End If

                        outStr.Append("<TD id=" & itemId & "><IMG src='" & separatorImage & "' width=" & separatorWidth & " height=" & separatorHeight & itemSeparatorCssClass & "></TD>" & Environment.NewLine)

                    Else 'layout can only be vertical or horizontal

                        If GetGroupProperty("Layout", groupNode).ToLower = "horizontal" Then
                            separatorWidth = "100"
                            separatorHeight = "1"
                        Else
                            If separatorWidth = "" Then
                                separatorWidth = "100"
                            End If
                            If separatorHeight = "" Then
                                separatorHeight = "1"
                            End If
                        End If

                        outStr.Append("<TR>")
                        outStr.Append("<TD colspan=3 id=" & itemId & "><IMG src='" & separatorImage & "' width=" & separatorWidth & " height=" & separatorHeight & itemSeparatorCssClass & "></TD>" & Environment.NewLine)
                        outStr.Append("</TR>")
                    End If

                Else

                    GetItemSizes(topLevel, itemNode, groupNode, itemWidth, itemHeight, itemNowrap)

                    If itemType = "Image" Then
                        image = GetItemProperty("ImagePath", itemNode)
                    End If

                    GetIconProperties(itemNode, groupNode, "Left", leftIcon, leftIconOver, leftIconWidth, leftIconHeight)
                    GetIconProperties(itemNode, groupNode, "Right", rightIcon, rightIconOver, rightIconWidth, rightIconHeight)

                    itemEnabled = GetItemProperty("Enabled", itemNode)

                    SetIconIds(itemNode, itemId, itemEnabled, layout, leftIconId, leftIcon, leftIconOver, rightIconId, rightIcon, rightIconOver)

                    If itemEnabled <> "False" Then

                        GetItemCssClasses(topLevel, itemNode, groupNode, itemCssClass, itemOverCssClass)

                        itemId = GetItemProperty("ID", itemNode)
                        ' With a target frame, an item with a submenu links back to this page with
                        ' its ID, so the fallback shows its children in place.
                        If itemNode.HasChildNodes And _menuTargetFrame <> "" Then 'it is a Sub Menu and/or we need to open the Target Frame
                            pageURL = HttpUtility.HtmlAttributeEncode(Page.Request.Url.AbsolutePath)
                            itemURL = pageURL & "?" & Me.ID & "B=" & itemId
                            target = ""
                        Else
                            itemURL = GetItemProperty("URL", itemNode)
                            'replace " " char with %20 in the itemurl
                            itemURL = itemURL.Replace(" ", "%20")
                            ' Relative URLs get the level parameter appended after ? or &, while
                            ' absolute ones are left alone. Example: "list.aspx?cat=2" on control
                            ' M1 for item P becomes "list.aspx?cat=2&M1B=P", and with BaseURL
                            ' "/shop/" it becomes "/shop/list.aspx?cat=2&M1B=P".
                            If itemURL <> "" Then
                                Dim prefix As String = itemURL
                                If prefix.Length >= 7 Then prefix = prefix.Substring(0, 7)
                                prefix = prefix.ToLower
                                If Not (prefix = "file://" Or prefix = "http://" _
                                   Or prefix = "https:/" Or itemURL.IndexOf("\") > -1) Then
                                    If itemURL.IndexOf("?") > -1 Then
                                        itemURL = itemURL & "&" & Me.ID & "B=" & itemId
                                    Else
                                        itemURL = itemURL & "?" & Me.ID & "B=" & itemId
                                    End If
                                End If
                            Else
                                ' An item without a URL links to this page, which then shows that
                                ' item's level.
                                pageURL = HttpUtility.HtmlAttributeEncode(Page.Request.Url.AbsolutePath)
                                itemURL = pageURL & "?" & Me.ID & "B=" & itemId
                            End If

                            itemURL = AddBasePathToItemPath(itemURL, _menuBaseURL)
                            target = GetItemProperty("Target", itemNode)
                            ' An item without its own Target opens in the menu's target frame,
                            ' when one is set.
                            If target = "" And _menuTargetFrame <> "" Then target = _menuTargetFrame
                            If target <> "" Then target = " target='" & target & "'"
                        End If

                    Else 'it is disabled

                        ' Disabled items get the group's disabled class, or the menu default, and
                        ' no link.
                        itemCssClass = GetGroupProperty("DisabledItemCssClass", groupNode)
                        If itemCssClass = "" Then itemCssClass = _menuDefaultDisabledItemCssClass
                        itemURL = ""

                    End If

                    If layout = "horizontal" Then
                        outStr.Append("<TD>" & Environment.NewLine)
                        outStr.Append("<TABLE border=0 cellpadding=0 cellspacing=0>")
                    End If

                    itemToolTip = GetItemProperty("ItemToolTip", itemNode)
                    If itemToolTip <> "" Then itemToolTip = " title='" & itemToolTip & "'"

                    outStr.Append("<TR" & itemToolTip & ">")

                    ' Only the first item of a sub-level carries the Back link, placed in the same
                    ' row before that item's cells.
                    If topLevel = "" And i = 0 Then 'only for sub-sub menus (back link)

                        ' Four steps up reach the Group, the parent Item, that item's Group, and
                        ' then the grandparent Item or the Menu element. Linking to the
                        ' grandparent's ID makes the next request show the level that contains the
                        ' parent item. Directly under the top level the grandparent is Menu, so
                        ' the link returns to the top level without a parameter.
                        Dim parentItemNode As XmlNode = itemNode.ParentNode.ParentNode.ParentNode.ParentNode
                        Dim currentPageURL As String = HttpUtility.HtmlAttributeEncode(Page.Request.Url.AbsolutePath)
                        Dim backItemURL As String

                        If parentItemNode.Name = "Menu" Then
                            backItemURL = currentPageURL
                        Else
                            backItemURL = GetItemProperty("URL", parentItemNode)
                            Dim backItemId As String = GetItemProperty("ID", parentItemNode)
                            If backItemURL <> "" Then
                                If backItemURL.IndexOf("?") > -1 Then
                                    backItemURL = backItemURL & "&" & Me.ID & "B=" & backItemId
                                Else
                                    backItemURL = backItemURL & "?" & Me.ID & "B=" & backItemId
                                End If
                                backItemURL = AddBasePathToItemPath(backItemURL, _menuBaseURL)
                            Else
                                backItemURL = currentPageURL & "?" & Me.ID & "B=" & backItemId
                            End If
                        End If

                        cellStyle = CreateCellStyle(leftIconWidth, leftIconHeight)
                        outStr.Append("<TD class=" & itemCssClass & cellStyle & ">" & Environment.NewLine)
                        outStr.Append("&nbsp;") 'put an invisible left icon
                        outStr.Append("</TD>" & Environment.NewLine)
                        outStr.Append("<TD " & itemNowrap & "class=" & itemCssClass & ">" & Environment.NewLine)
                        outStr.Append("<a href='" & backItemURL & "'>Back</a>")
                        outStr.Append("</TD>" & Environment.NewLine)
                        cellStyle = CreateCellStyle(rightIconWidth, rightIconHeight)
                        outStr.Append("<TD class=" & itemCssClass & cellStyle & ">" & Environment.NewLine)
                        outStr.Append("&nbsp;") 'put an invisible Right Icon
                        outStr.Append("</TD>" & Environment.NewLine)
                        If layout = "vertical" Then
                            outStr.Append("</TR><TR>")
                        End If
                    End If

                    ' Each item takes three cells: left icon, caption or image, and right icon.
                    ' Text items fill empty icon cells with a non-breaking space.
                    cellStyle = CreateCellStyle(leftIconWidth, leftIconHeight)
                    outStr.Append("<TD class=" & itemCssClass & cellStyle & ">" & Environment.NewLine)
                    If leftIcon <> "" Then
                        leftIcon = AddBasePathToItemPath(leftIcon, _menuImagePath)
                        outStr.Append("<IMG src='" & leftIcon & "'>")
                    ElseIf itemType = "Text" Then
                        outStr.Append("&nbsp;")
                    End If

                    outStr.Append("</TD>" & Environment.NewLine)

                    cellStyle = CreateCellStyle(itemWidth, itemHeight)
                    outStr.Append("<TD " & itemNowrap & "class=" & itemCssClass & cellStyle & ">" & Environment.NewLine)

                    If itemURL <> "" Then
                        outStr.Append("<a href='" & itemURL & "'" & target & ">")
                    End If

                    If itemType = "Text" Then
                        Dim itemCaption As String = GetItemProperty("Caption", itemNode)
                        If itemCaption <> "" Then
                            outStr.Append(itemCaption)
                        Else
                            outStr.Append("&nbsp;")
                        End If
                    Else

                        Dim imageSize As String = ""
                        imageWidth = GetItemProperty("ImageWidth", itemNode)
                        imageHeight = GetItemProperty("ImageHeight", itemNode)
                        imageToolTip = GetItemProperty("ImageToolTip", itemNode)
                        If imageWidth <> "" Then imageSize = imageSize & "width=" & imageWidth & " "
                        If imageHeight <> "" Then imageSize = imageSize & "height=" & imageHeight & " "
                        If imageToolTip <> "" Then imageSize = imageSize & "title='" & imageToolTip & "' "

                        If image <> "" Then
                            image = AddBasePathToItemPath(image, _menuImagePath)
                            outStr.Append("<IMG border=0 src='" & image & "' " & imageSize & ">")
                        Else
                            outStr.Append("&nbsp;")
                        End If
                    End If

                    If itemURL <> "" Then
                        outStr.Append("</a>")
                    End If

                    outStr.Append("</TD>" & Environment.NewLine)
                    cellStyle = CreateCellStyle(rightIconWidth, rightIconHeight)
                    outStr.Append("<TD" & cellStyle & ">" & Environment.NewLine)
                    If rightIcon <> "" Then
                        rightIcon = AddBasePathToItemPath(rightIcon, _menuImagePath)
                        outStr.Append("<IMG src='" & rightIcon & "'>")
                    ElseIf itemType = "Text" Then
                        outStr.Append("&nbsp;")
                    End If
                    outStr.Append("</TD>" & Environment.NewLine)

                    outStr.Append("</TR>")

                    If layout = "horizontal" Then
                        outStr.Append("</TABLE></TD>" & Environment.NewLine)
                    End If

                End If
            End If
        Next i


        If layout = "horizontal" Then
            outStr.Append("</TR>")
        End If

        outStr.Append("</TABLE>")

        outStr.Append("</DIV>")

    End Sub

    ''' <summary>
    ''' Reads the layout, scrolling and filter settings from the group element and renders it as a
    ''' hidden submenu through CreateItems.
    ''' </summary>
    Private Sub CreateGroup(ByVal output As System.Web.UI.HtmlTextWriter, ByRef groupNode As XmlNode, ByVal groupId As String, ByVal topLevel As String)

        'Creates a group other than the Topmenu Group

        Dim layout, filter, scroll As String

        layout = GetGroupProperty("Layout", groupNode).ToLower
        scroll = GetGroupProperty("Scrolling", groupNode)
        filter = GetGroupProperty("Filter", groupNode)

        CreateItems(output, groupNode, groupId, "", layout, filter, scroll)

    End Sub

    ''' <summary>
    ''' Builds the inline style of the outer DIV. A context menu is hidden at absolute 0,0 and
    ''' leaves through Exit Try, so Left, Top and the sizes are ignored for it. Otherwise the Left
    ''' and Top properties beat the Style entries, while Style WIDTH and HEIGHT beat the Width and
    ''' Height properties. An empty Unit prints as "" and adds nothing, and an exception returns
    ''' whatever was built so far.
    ''' </summary>
    Private Function CreateTopmenuStyle() As String
        'Create the Topmenu Style string

        Dim controlStyle As String
        Try
            If _menuContextMenu = "True" Then
                controlStyle = "z-index:999;position:absolute;left:0;top:0;visibility:hidden;"
                Exit Try
            ElseIf Style("POSITION") <> "" AndAlso Style("POSITION").ToUpper = "ABSOLUTE" Then
                controlStyle = "z-index:999;position:absolute;"
            ElseIf _menuTargetFrame <> "" Then
                controlStyle = "z-index:999;"
            Else
                controlStyle = "z-index:999;position:relative;"
            End If

            If Left <> "" Then
                controlStyle = controlStyle & "left:" & Left & ";"
            ElseIf Style("LEFT") <> "" Then
                controlStyle = controlStyle & "left:" & Style("LEFT") & ";"
            End If

            If Top <> "" Then
                controlStyle = controlStyle & "top:" & Top & ";"
            ElseIf Style("TOP") <> "" Then
                controlStyle = controlStyle & "top:" & Style("TOP") & ";"
            End If

            If Style("WIDTH") <> "" Then
                controlStyle = controlStyle & "width:" & Style("WIDTH") & ";"
            ElseIf Width.ToString <> "" Then
                controlStyle = controlStyle & "width:" & Width.ToString & ";"
            End If

            If Style("HEIGHT") <> "" Then
                controlStyle = controlStyle & "height:" & Style("HEIGHT") & ";"
            ElseIf Height.ToString <> "" Then
                controlStyle = controlStyle & "height:" & Height.ToString & ";"
            End If
        Catch e As Exception
        End Try

        Return controlStyle

    End Function

    ''' <summary>
    ''' Top-level items fall back from the item attribute to the menu's MenuItem classes. Submenu
    ''' items fall back through the group's Default classes to the menu's Default classes.
    ''' </summary>
    Private Sub GetItemCssClasses(ByVal topLevel As String, ByRef itemNode As XmlNode, ByRef groupNode As XmlNode, ByRef itemCssClass As String, ByRef itemOverCssClass As String)
        If topLevel = "true" Then
            itemCssClass = GetItemProperty("ItemCssClass", itemNode)
            If itemCssClass = "" Then itemCssClass = _menuMenuItemCssClass
            itemOverCssClass = GetItemProperty("ItemOverCssClass", itemNode)
            If itemOverCssClass = "" Then itemOverCssClass = _menuMenuItemOverCssClass
        Else
            itemCssClass = GetItemProperty("ItemCssClass", itemNode)
            If itemCssClass = "" Then itemCssClass = GetGroupProperty("DefaultItemCssClass", groupNode)
            If itemCssClass = "" Then itemCssClass = _menuDefaultItemCssClass
            itemOverCssClass = GetItemProperty("ItemOverCssClass", itemNode)
            If itemOverCssClass = "" Then itemOverCssClass = GetGroupProperty("DefaultItemOverCssClass", groupNode)
            If itemOverCssClass = "" Then itemOverCssClass = _menuDefaultItemOverCssClass
        End If
    End Sub

    ''' <summary>
    ''' Uses the same fallback chain as GetItemCssClasses, with "Default" as the unset marker for
    ''' nowrap. The result is "" only when the chain ends in "False"; otherwise it is "nowrap " with
    ''' a trailing space, ready to insert into a TD tag. A chain that still ends in "Default" also
    ''' yields nowrap.
    ''' </summary>
    Private Sub GetItemSizes(ByVal topLevel As String, ByRef itemNode As XmlNode, ByRef groupNode As XmlNode, ByRef itemWidth As String, ByRef itemHeight As String, ByRef itemNowrap As String)
        If topLevel = "true" Then
            itemWidth = GetItemProperty("ItemWidth", itemNode)
            If itemWidth = "" Then itemWidth = _menuMenuItemWidth
            itemHeight = GetItemProperty("ItemHeight", itemNode)
            If itemHeight = "" Then itemHeight = _menuMenuItemHeight
            itemNowrap = GetItemProperty("ItemNowrap", itemNode)
            If itemNowrap = "Default" Then itemNowrap = _menuMenuItemNowrap
        Else
            itemWidth = GetItemProperty("ItemWidth", itemNode)
            If itemWidth = "" Then itemWidth = GetGroupProperty("DefaultItemWidth", groupNode)
            If itemWidth = "" Then itemWidth = _menuDefaultItemWidth
            itemHeight = GetItemProperty("ItemHeight", itemNode)
            If itemHeight = "" Then itemHeight = GetGroupProperty("DefaultItemHeight", groupNode)
            If itemHeight = "" Then itemHeight = _menuDefaultItemHeight
            itemNowrap = GetItemProperty("ItemNowrap", itemNode)
            If itemNowrap = "Default" Then itemNowrap = GetGroupProperty("DefaultItemNowrap", groupNode)
            If itemNowrap = "Default" Then itemNowrap = _menuDefaultItemNowrap
        End If
        If itemNowrap = "False" Then
            itemNowrap = ""
        Else
            itemNowrap = "nowrap "
        End If
    End Sub

    ''' <summary>
    ''' Icon images come only from the item. Width and height fall back from the item to the group's
    ''' DefaultLeft or DefaultRight values, then to the menu-level defaults.
    ''' </summary>
    Private Sub GetIconProperties(ByRef itemNode As XmlNode, ByRef groupNode As XmlNode, ByVal iconType As String, ByRef icon As String, ByRef iconOver As String, ByRef iconWidth As String, ByRef iconHeight As String)
        icon = GetItemProperty(iconType & "Icon", itemNode)
        iconOver = GetItemProperty(iconType & "IconOver", itemNode)
        iconWidth = GetItemProperty(iconType & "IconWidth", itemNode)
        If iconWidth = "" Then iconWidth = GetGroupProperty("Default" & iconType & "IconWidth", groupNode)
        If iconWidth = "" Then
            If iconType = "Left" Then
                iconWidth = _menuDefaultLeftIconWidth
            Else
                iconWidth = _menuDefaultRightIconWidth
            End If
        End If
        iconHeight = GetItemProperty(iconType & "IconHeight", itemNode)
        If iconHeight = "" Then iconHeight = GetGroupProperty("Default" & iconType & "IconHeight", groupNode)
        If iconHeight = "" Then
            If iconType = "Left" Then
                iconHeight = _menuDefaultLeftIconHeight
            Else
                iconHeight = _menuDefaultRightIconHeight
            End If
        End If
    End Sub

    ''' <summary>
    ''' An icon id is assigned only when a distinct over-image exists, since the script swaps images
    ''' through that id. For example, item M1G2I3 with left.gif and leftOver.gif gets M1G2I3L. A
    ''' vertical item with a submenu and no right icon gets a default arrow, or its disabled
    ''' variant, when UseDefaultRightIcon is "True".
    ''' </summary>
    Private Sub SetIconIds(ByRef itemNode As XmlNode, ByRef itemId As String, ByVal itemEnabled As String, ByVal layout As String, ByRef leftIconId As String, ByRef leftIcon As String, ByRef leftIconOver As String, ByRef rightIconId As String, ByRef rightIcon As String, ByRef rightIconOver As String)
        If leftIcon <> "" And leftIconOver <> "" And leftIcon <> leftIconOver Then
            leftIconId = itemId & "L"
        Else : leftIconId = ""
        End If

        If rightIcon = "" And itemNode.HasChildNodes And _
           _menuUseDefaultRightIcon = "True" Then
            If itemEnabled <> "False" Then
                If layout = "vertical" Then _
                    rightIcon = "DefaultRightIcon.gif"
            Else
                If layout = "vertical" Then _
                    rightIcon = "DefaultRightIconDisabled.gif"
            End If
        End If

        If rightIcon <> "" And rightIconOver <> "" And rightIcon <> rightIconOver Then
            rightIconId = itemId & "R"
        Else : rightIconId = ""
        End If
    End Sub

    ''' <summary>
    ''' Renders one group's DIV and table and queues its script calls, then recurses into every
    ''' submenu. Submenu ids are assigned twice: in the item loop through _groupCount, and in the
    ''' closing loop through parentGroupCount, which starts from _groupCount's value on entry. Both
    ''' count the same items in the same order, so the id an item passes to CreateItem matches the
    ''' DIV its group is rendered under. A group's submenus are all numbered before any of them is
    ''' rendered.
    ''' </summary>
    Private Sub CreateItems(ByVal output As System.Web.UI.HtmlTextWriter, ByRef groupNode As XmlNode, ByVal groupId As String, ByVal topLevel As String, ByVal layout As String, ByVal filter As String, ByVal scroll As String)
        'Create the menu items with the group specified
        'Points every menu item, hooks up scripts in css classes

        Dim parentGroupCount As Integer = _groupCount 'to know the sub groupIds at the end of the loop

        Dim GroupCssClass As String

        Dim itemNode As XmlNode
        Dim itemNodes As XmlNodeList
        Dim i, intItems As Integer
        Dim itemId, imageId, image, imageOver, itemCssClass, itemOverCssClass As String
        Dim itemVisible, itemEnabled, itemWidth, itemHeight, itemNowrap As String
        Dim separatorWidth, separatorHeight, itemSeparatorCssClass As String
        Dim leftIconWidth, leftIconHeight, rightIconWidth, rightIconHeight As String
        Dim imageWidth, imageHeight, imageToolTip As String

        Dim h_or_v As String
        If layout = "vertical" Then
            h_or_v = "v"
        Else
            h_or_v = "h"
        End If

        Dim target, leftIconId, leftIcon, leftIconOver, rightIconId, rightIcon, rightIconOver, subGroupId, cellStyle, itemType, separatorImage, itemToolTip As String

        ' The top-level DIV is visible and placed by CreateTopmenuStyle. Submenu DIVs start hidden
        ' (display:none) and absolutely positioned with a higher z-index.
        If topLevel = "true" Then 'Creating the Topmenu DIV
            arrStr.Append("d6zbm6r4('" & groupId & "','" & Me.ID & "','" & h_or_v & "');") 'set groupId's layout to array
            GroupCssClass = _menuMenuCssClass
            If GroupCssClass = "" Then GroupCssClass = CssClass 'CssClass is set
            Dim controlStyle As String = CreateTopmenuStyle()
            outStr.Append("<DIV id=" & groupId & " class=" & GroupCssClass & " style='" & controlStyle & "'>")
        Else 'Creating a group DIV
            Dim groupStyle As String = "z-index:1000;position:absolute;display:none;"
            GroupCssClass = GetGroupProperty("GroupCssClass", groupNode)
            If GroupCssClass = "" Then GroupCssClass = _menuDefaultGroupCssClass
            Dim dimValue, autoScroll, scrollSize As String

            ' A scrolling group is three nested DIVs. The outer id clips with overflow hidden, id
            ' & "P" is the clipped viewport sized by ScrollWidth or ScrollHeight, and id & "S"
            ' holds the moving content, with begin and end arrows on either side.
            ' CreateScrollArrow queues its layout call instead of this method.
            If scroll = "True" Then

                outStr.Append("<DIV id=" & groupId & " class=" & GroupCssClass & " style='" & groupStyle & "overflow:hidden;'>")
                CreateScrollArrow(groupNode, groupId, layout, "Begin")

                dimValue = "auto"
                If layout = "horizontal" Then
                    If autoScroll = "true" Then
                        outStr.Append("<DIV id=" & groupId & "P style='position:absolute;'>")
                    Else
                        scrollSize = GetGroupProperty("ScrollWidth", groupNode)
                        outStr.Append("<DIV id=" & groupId & "P style='position:absolute;width:" & scrollSize & ";clip:rect(0 " & scrollSize & " " & dimValue & " 0);'>")
                    End If
                Else
                    autoScroll = GetGroupProperty("AutoScrollHeight", groupNode).ToLower
                    If autoScroll = "true" Then
                        outStr.Append("<DIV id=" & groupId & "P style='position:absolute;'>")
                    Else
                        scrollSize = GetGroupProperty("ScrollHeight", groupNode)
                        outStr.Append("<DIV id=" & groupId & "P style='position:absolute;height:" & scrollSize & ";clip:rect(0 " & dimValue & " " & scrollSize & " 0);'>")
                    End If
                End If

                outStr.Append("<DIV id=" & groupId & "S style='position:absolute;left:0;top:0;'>")

            Else
                arrStr.Append("d6zbm6r4('" & groupId & "','" & Me.ID & "','" & h_or_v & "');") 'set groupId's layout to array

                outStr.Append("<DIV id=" & groupId & " class=" & GroupCssClass & " style='" & groupStyle & "'>")
            End If

        End If

        outStr.Append("<TABLE border=0 cellpadding=0 cellspacing=0>")

        If layout = "horizontal" Then
            outStr.Append("<TR>")
        End If

        itemNodes = groupNode.ChildNodes
        intItems = itemNodes.Count

        For i = 0 To intItems - 1 'All the menu items in the group

            itemNode = itemNodes(i)

            ' Item ids are positional, e.g. the third child of M1G2 is M1G2I3. Hidden and
            ' disallowed children are counted too, so the numbering does not shift when items are
            ' filtered out.
            itemId = groupId & "I" & i + 1
            itemVisible = GetItemProperty("Visible", itemNode)

            If itemVisible <> "False" And ItemAllowed(itemNode) Then

                If Page.ID <> "BelleviaMenuBuilder" Then
                    target = _menuSourceFrame
                Else
                    target = ""
                End If

                itemType = GetItemProperty("Type", itemNode)

                If itemType = "ServerControl" Then

                    GetItemCssClasses(topLevel, itemNode, groupNode, itemCssClass, itemOverCssClass)

                    ' Server-control items are registered with their classes but never with a
                    ' submenu.
                    arrStr.Append("z5uw455C('" & itemId & "','" & groupId & "','" & itemCssClass & "','" & itemOverCssClass & "');")

                    If layout = "vertical" Then outStr.Append("<TR>")

                    ' Top-level items of a frame menu use the frame handlers k8fh789N and
                    ' g72e678J; all other items use SeNQBeGv and KvFHSvXn.
                    If topLevel = "true" And Not _menuTargetFrame = "" And Not Page.ID = "BelleviaMenuBuilder" Then

                        outStr.Append("<TD id=" & itemId & " class=" & itemCssClass & " onmouseover=""k8fh789N('" & itemId & "')"" onmouseout=""g72e678J('" & itemId & "')"">" & Environment.NewLine)

                    Else

                        outStr.Append("<TD id=" & itemId & " class=" & itemCssClass & " onmouseover=""SeNQBeGv('" & itemId & "')"" onmouseout=""KvFHSvXn('" & itemId & "')"">" & Environment.NewLine)

                    End If

                    CreateServerControl(output, itemNode)

                    outStr.Append("</TD>")

                    If layout = "vertical" Then outStr.Append("</TR>")

                ElseIf itemType = "Separator" Then

                    separatorImage = GetItemProperty("SeparatorImage", itemNode)
                    separatorWidth = GetItemProperty("SeparatorWidth", itemNode)
                    separatorHeight = GetItemProperty("SeparatorHeight", itemNode)
                    itemSeparatorCssClass = GetItemProperty("SeparatorCssClass", itemNode)
                    If itemSeparatorCssClass <> "" Then itemSeparatorCssClass = " class=" & itemSeparatorCssClass

                    separatorImage = AddBasePathToItemPath(separatorImage, _menuImagePath)

                    If layout = "vertical" Then
                        If separatorWidth = "" Then
                            separatorWidth = "100"
                        End If
                        If separatorHeight = "" Then
                            separatorHeight = "1"
                        End If
                        outStr.Append("<TR>")
                    Else
                        If separatorWidth = "" Then
                            separatorWidth = "1"
                        End If
                        If separatorHeight = "" Then
                            separatorHeight = "20"
                        End If
                    End If

                    ' Separators are registered with only their item and group ids.
                    arrStr.Append("z5uw455C('" & itemId & "','" & groupId & "');")

                    If topLevel = "true" And Not _menuTargetFrame = "" And Not Page.ID = "BelleviaMenuBuilder" Then

                        outStr.Append("<TD id=" & itemId & " onmouseover=""k8fh789N('" & itemId & "')"" onmouseout=""g72e678J('" & itemId & "')""><IMG src='" & separatorImage & "' width=" & separatorWidth & " height=" & separatorHeight & itemSeparatorCssClass & "></TD>" & Environment.NewLine)

                    Else

                        outStr.Append("<TD id=" & itemId & " onmouseover=""SeNQBeGv('" & itemId & "')"" onmouseout=""KvFHSvXn('" & itemId & "')""><IMG src='" & separatorImage & "' width=" & separatorWidth & " height=" & separatorHeight & itemSeparatorCssClass & "></TD>" & Environment.NewLine)

                    End If

                    If layout = "vertical" Then outStr.Append("</TR>")

                Else

                    GetItemSizes(topLevel, itemNode, groupNode, itemWidth, itemHeight, itemNowrap)

                    If itemType = "Image" Then
                        image = GetItemProperty("ImagePath", itemNode)
                        imageOver = GetItemProperty("ImageOverPath", itemNode)
                        ' An image swap id is given only when a distinct over-image exists.
                        If image <> "" And imageOver <> "" And image <> imageOver Then
                            imageId = itemId & "M"
                        Else
                            imageId = ""
                        End If
                    Else
                        imageId = ""
                    End If

                    GetIconProperties(itemNode, groupNode, "Left", leftIcon, leftIconOver, leftIconWidth, leftIconHeight)
                    GetIconProperties(itemNode, groupNode, "Right", rightIcon, rightIconOver, rightIconWidth, rightIconHeight)

                    itemEnabled = GetItemProperty("Enabled", itemNode)

                    SetIconIds(itemNode, itemId, itemEnabled, layout, leftIconId, leftIcon, leftIconOver, rightIconId, rightIcon, rightIconOver)

                    itemToolTip = GetItemProperty("ItemToolTip", itemNode)
                    If itemToolTip <> "" Then itemToolTip = " title='" & itemToolTip & "'"

                    If itemEnabled <> "False" Then

                        GetItemCssClasses(topLevel, itemNode, groupNode, itemCssClass, itemOverCssClass)

                        ' Highlight classes replace the normal ones when the item is current or on
                        ' the path. CreateItem applies the same check again for its onclick
                        ' handling.
                        If _menuHighlightPath = "True" Then 'Push the path highlight to the next lower level
                            Dim itemHighlightCssClass As String
                            Dim itemHighlightOverCssClass As String
                            GetItemHighlightCssClass(topLevel, groupNode, itemNode, itemHighlightCssClass, itemHighlightOverCssClass)
                            If itemHighlightCssClass <> "" Then
                                itemCssClass = itemHighlightCssClass
                            End If
                            If itemHighlightOverCssClass <> "" Then
                                itemOverCssClass = itemHighlightOverCssClass
                            End If
                        End If

                        target = GetItemProperty("Target", itemNode)

                        ' Top-level items of a frame menu default to the target frame.
                        If target = "" And topLevel = "true" And Not _menuTargetFrame = "" And Not Page.ID = "BelleviaMenuBuilder" Then target = _menuTargetFrame

                        ' Items with both a target and a URL get a hidden anchor, which the
                        ' onclick built by CreateItem then follows.
                        If target <> "" Then
                            Dim targetURL As String = GetItemProperty("URL", itemNode)
                            If targetURL <> "" Then
                                targetURL = AddBasePathToItemPath(targetURL, _menuBaseURL)
                                _targetStr.Append("<a id=" & itemId & "_a href='" & targetURL & "' target='" & target & "'></a>")
                            End If
                        End If

                        If layout = "horizontal" Then
                            outStr.Append("<TD class=" & itemCssClass & " ")
                        Else
                            outStr.Append("<TR>")
                            outStr.Append("<TD class=" & itemCssClass & " ")
                        End If

                        Dim subgroupNode As XmlNode
                        ' The submenu id is assigned here, before CreateItem runs. The closing
                        ' loop of this method must reach the same number for the same item.
                        If itemNode.HasChildNodes Then
                            _groupCount = _groupCount + 1
                            subGroupId = Me.ID & "G" & _groupCount
                            subgroupNode = itemNode.FirstChild
                        Else
                            subGroupId = ""
                            subgroupNode = Nothing
                        End If

                        ' CreateItem writes the TD's id, event handlers and onclick into the open
                        ' tag, which the next line closes.
                        CreateItem(groupId, itemId, itemNode, subGroupId, layout, itemCssClass, itemOverCssClass, imageId, image, imageOver, leftIconId, leftIcon, leftIconOver, rightIconId, rightIcon, rightIconOver, subgroupNode, topLevel)

                        outStr.Append(">" & Environment.NewLine)

                        Dim strCursor As String
                        ' An enabled item with no ClientCall, PostBackValue or URL shows the
                        ' default arrow cursor.
                        If _menuUseArrowForNoOnClick = "True" _
                            And GetItemProperty("ClientCall", itemNode) = "" _
                            And GetItemProperty("PostBackValue", itemNode) = "" _
                            And GetItemProperty("URL", itemNode) = "" Then
                            strCursor = " style='cursor:default;'"
                        Else
                            strCursor = ""
                        End If

                        outStr.Append("<TABLE border=0 cellpadding=0 cellspacing=0>")

                        outStr.Append("<TR class=" & itemCssClass & strCursor & itemToolTip & ">")

                    Else 'disabled

                        itemCssClass = GetGroupProperty("DisabledItemCssClass", groupNode)
                        If itemCssClass = "" Then itemCssClass = _menuDefaultDisabledItemCssClass

                        ' Disabled items are registered without classes or a submenu, and the
                        ' closing loop skips their submenus as well.
                        arrStr.Append("z5uw455C('" & itemId & "','" & groupId & "');")

                        If layout = "vertical" Then
                            outStr.Append("<TR>")
                        End If

                        If topLevel = "true" And Not _menuTargetFrame = "" And Not Page.ID = "BelleviaMenuBuilder" Then

                            outStr.Append("<TD id=" & itemId & " class=" & itemCssClass & " onmouseover=""k8fh789N('" & itemId & "')"" onmouseout=""g72e678J('" & itemId & "')"">" & Environment.NewLine)

                        Else

                            outStr.Append("<TD id=" & itemId & " class=" & itemCssClass & " onmouseover=""SeNQBeGv('" & itemId & "')"" onmouseout=""KvFHSvXn('" & itemId & "')"">" & Environment.NewLine)

                        End If

                        outStr.Append("<TABLE border=0 cellpadding=0 cellspacing=0>")

                        outStr.Append("<TR class=" & itemCssClass & itemToolTip & ">")

                    End If

                    cellStyle = CreateCellStyle(leftIconWidth, leftIconHeight)

                    outStr.Append("<TD" & cellStyle & ">" & Environment.NewLine)

                    If leftIcon <> "" Then
                        leftIcon = AddBasePathToItemPath(leftIcon, _menuImagePath)
                        If leftIconId <> "" Then
                            outStr.Append("<IMG id=" & leftIconId & " src='" & leftIcon & "'>")
                        Else
                            outStr.Append("<IMG src='" & leftIcon & "'>")
                        End If
                    ElseIf leftIconOver <> "" Then
                        leftIconOver = AddBasePathToItemPath(leftIconOver, _menuImagePath)
                        If leftIconId <> "" Then
                            outStr.Append("<IMG id=" & leftIconId & " src='" & leftIconOver & "'>")
                        Else
                            outStr.Append("<IMG src='" & leftIconOver & "'>")
                        End If
                    ElseIf itemType = "Text" Then
                        outStr.Append("&nbsp;")
                    End If

                    outStr.Append("</TD>" & Environment.NewLine)

                    cellStyle = CreateCellStyle(itemWidth, itemHeight)

                    outStr.Append("<TD " & itemNowrap & cellStyle & ">")

                    If itemType = "Text" Then
                        Dim itemCaption As String = GetItemProperty("Caption", itemNode)
                        If itemCaption <> "" Then
                            outStr.Append(itemCaption)
                        Else
                            outStr.Append("&nbsp;")
                        End If
                    Else

                        Dim imageSize As String = ""
                        imageWidth = GetItemProperty("ImageWidth", itemNode)
                        imageHeight = GetItemProperty("ImageHeight", itemNode)
                        imageToolTip = GetItemProperty("ImageToolTip", itemNode)
                        If imageWidth <> "" Then imageSize = imageSize & "width=" & imageWidth & " "
                        If imageHeight <> "" Then imageSize = imageSize & "height=" & imageHeight & " "
                        If imageToolTip <> "" Then imageSize = imageSize & "title='" & imageToolTip & "' "

                        If image <> "" Then
                            image = AddBasePathToItemPath(image, _menuImagePath)
                            If imageId <> "" Then
                                outStr.Append("<IMG id=" & imageId & " src='" & image & "' border=0 " & imageSize & ">")
                            Else
                                outStr.Append("<IMG src='" & image & "' border=0 " & imageSize & ">")
                            End If
                        ElseIf imageOver <> "" Then
                            imageOver = AddBasePathToItemPath(imageOver, _menuImagePath)
                            If imageId <> "" Then
                                outStr.Append("<IMG id=" & imageId & " src='" & imageOver & "' border=0 " & imageSize & ">")
                            Else
                                outStr.Append("<IMG src='" & imageOver & "' border=0 " & imageSize & ">")
                            End If
                        Else
                            outStr.Append("&nbsp;")
                        End If

                    End If

                    outStr.Append("</TD>" & Environment.NewLine)

                    cellStyle = CreateCellStyle(rightIconWidth, rightIconHeight)

                    outStr.Append("<TD" & cellStyle & ">" & Environment.NewLine)
                    If rightIcon <> "" Then
                        rightIcon = AddBasePathToItemPath(rightIcon, _menuImagePath)
                        If rightIconId <> "" Then
                            outStr.Append("<IMG id=" & rightIconId & " src='" & rightIcon & "'>")
                        Else
                            outStr.Append("<IMG src='" & rightIcon & "'>")
                        End If
                    ElseIf rightIconOver <> "" Then
                        rightIconOver = AddBasePathToItemPath(rightIconOver, _menuImagePath)
                        If rightIconId <> "" Then
                            outStr.Append("<IMG id=" & rightIconId & " src='" & rightIconOver & "'>")
                        Else
                            outStr.Append("<IMG src='" & rightIconOver & "'>")
                        End If
                    ElseIf itemType = "Text" Then
                        outStr.Append("&nbsp;")
                    End If

                    outStr.Append("</TD>" & Environment.NewLine)
                    outStr.Append("</TR></TABLE></TD>" & Environment.NewLine)

                    If layout = "vertical" Then outStr.Append("</TR>")
                End If
            End If
        Next i

        If layout = "horizontal" Then
            outStr.Append("</TR>")
        End If

        outStr.Append("</TABLE>")

        ' The closing tags mirror the opening: one DIV for the top level or a plain group, and
        ' three DIVs plus the end arrow for a scrolling group.
        If topLevel = "true" Then

            outStr.Append("</DIV>")

        ElseIf scroll = "True" Then

            outStr.Append("</DIV>")
            outStr.Append("</DIV>")

            CreateScrollArrow(groupNode, groupId, layout, "End")

            outStr.Append("</DIV>")

        Else

            outStr.Append("</DIV>")

        End If

        'recursively call the grandchildren groups
        For i = 0 To intItems - 1 'All the menu items in the group

            itemNode = itemNodes(i)

            itemVisible = GetItemProperty("Visible", itemNode)
            itemEnabled = GetItemProperty("Enabled", itemNode)

            ' This test has to match the numbering conditions used above and in
            ' CreateFilterAndTransitionStyles; otherwise the submenu ids drift apart.
            If itemVisible <> "False" And itemEnabled <> "False" And ItemAllowed(itemNode) Then
                If itemNode.HasChildNodes Then
                    parentGroupCount = parentGroupCount + 1
                    subGroupId = Me.ID & "G" & parentGroupCount
                    CreateGroup(output, itemNode.FirstChild, subGroupId, "")
                End If
            End If
        Next i

    End Sub

    ''' <summary>
    ''' Renders a nested child control whose ID equals the item's ServerControlID; with
    ''' ParseChildren False, nested markup becomes child controls. The control writes straight to
    ''' the HtmlTextWriter, so outStr is flushed first and then emptied, which lands the control at
    ''' the right position. Every child with a matching ID is rendered.
    ''' </summary>
    Private Sub CreateServerControl(ByVal output As System.Web.UI.HtmlTextWriter, ByVal itemNode As XmlNode)
        Dim controlID As String = _
            GetItemProperty("ServerControlID", itemNode)
        Dim controlCount, i As Integer
        controlCount = Me.Controls.Count
        For i = 0 To controlCount - 1
            If Me.Controls(i).ID = controlID Then
                output.Write(outStr.ToString)
                Me.Controls(i).RenderControl(output)
                outStr.Length = 0
            End If
        Next
    End Sub
    ''' <summary>
    ''' Emits every queued call in one script block, placed after the markup the calls refer to.
    ''' </summary>
    Private Sub AddInsertArrays()
        'Add the script that will put the menu attributes in Javascript arrays so menu functions will work
        If arrStr.Length > 0 Then
            outStr.Append("<SCRIPT LANGUAGE=javascript>" & Environment.NewLine)
            outStr.Append("<!--" & Environment.NewLine)
            outStr.Append(arrStr.ToString & Environment.NewLine)
            outStr.Append("//-->" & Environment.NewLine)
            outStr.Append("</SCRIPT>" & Environment.NewLine)
        End If
    End Sub

    ''' <summary>
    ''' Opens the tab found by GetInitiallyOpenTabGroupId by calling the hover handler on its item.
    ''' Nothing is written when tab view is off or no tab matched, and DEFER is added only when
    ''' BrowserNS is False.
    ''' </summary>
    Private Sub AddTabViewScript()
        'Add the tab juggler script
        If Not _menuTabView = "True" Then Exit Sub
        If _initiallyOpenTabItemId = "" Then Exit Sub

        If BrowserNS Then
            outStr.Append("<SCRIPT LANGUAGE=javascript>" & Environment.NewLine)
        Else
            outStr.Append("<SCRIPT LANGUAGE=javascript DEFER>" & Environment.NewLine)
        End If

        outStr.Append("<!--" & Environment.NewLine)
        outStr.Append("SeNQBeGv('" & _initiallyOpenTabItemId & "');" & Environment.NewLine)
        outStr.Append("//-->" & Environment.NewLine)
        outStr.Append("</SCRIPT>" & Environment.NewLine)
    End Sub

    ''' <summary>
    ''' Builds per-group filter assignments for the submenus, plus a fade on the context-menu DIV.
    ''' It wraps them in a script guarded by a document.all and user-agent check.
    ''' </summary>
    Private Sub CreateFilterAndTransitionScript(ByRef menuNode As XmlNode)

        Dim strFilterTransScript As New StringBuilder
        ' Reset so that the walk below reproduces the ids CreateItems assigned.
        _groupCount = 0 'counter for the nth group in addition to the topmost group (0)
        strFilterTransScript.Append(CreateFilterAndTransitionStyles(menuNode.FirstChild).ToString)

        ' An overlap of "0" suppresses the fade. Any other value, including the default 0.50, is
        ' applied to the element whose id is Me.ID.
        If _menuContextMenu = "True" And Not _menuContextMenuFadeOverlap = "0" Then
            strFilterTransScript.Append("document.all." & Me.ID & ".style.filter=""progid:DXImageTransform.Microsoft.Fade(Overlap=" & _menuContextMenuFadeOverlap & ") "";" & Environment.NewLine)
        End If

        If strFilterTransScript.Length > 0 Then

            outStr.Append("<SCRIPT LANGUAGE=javascript>" & Environment.NewLine)

            outStr.Append("<!--" & Environment.NewLine)
            'Check that the browser supports these features
            outStr.Append("if (document.all && navigator.userAgent.indexOf(""Opera"") == -1) {" & Environment.NewLine)
            outStr.Append(strFilterTransScript.ToString & Environment.NewLine)
            outStr.Append("}" & Environment.NewLine)
            outStr.Append("//-->" & Environment.NewLine)

            outStr.Append("</SCRIPT>" & Environment.NewLine)

        End If

    End Sub

    ''' <summary>
    ''' Uses the same two-pass order as CreateItems: it numbers this group's submenus first, then
    ''' recurses into each, so groupId matches the DIV rendered for that submenu. Filter and
    ''' transition strings are joined into one style.filter value. For example, Transparent plus
    ''' Fade with defaults gives "progid:DXImageTransform.Microsoft.Alpha(Style=0,Opacity=50)
    ''' progid:DXImageTransform.Microsoft.Fade(Overlap=0.50) ".
    ''' </summary>
    Private Function CreateFilterAndTransitionStyles(ByRef groupNode As XmlNode) As StringBuilder
        Dim itemNode, subGroupNode As XmlNode
        Dim filterTransitionScript As New StringBuilder
        Dim filter, filterStyle, transition, transitionStyle As String
        Dim childNodes As XmlNodeList = groupNode.ChildNodes
        Dim itemCount As Integer = childNodes.Count
        Dim groupId As String
        Dim itemVisible, itemEnabled As String
        Dim opacity, rotation, dropShadowColor, dropShadowOffsetX, dropShadowOffsetY As String
        Dim gradientType, gradientStartColor, gradientEndColor, shadowDirection, shadowColor, shadowStrength As String
        Dim fadeOverlap, wipeGradientSize, wipeStyle, wipeMotion, irisStyle, irisMotion, maxSquare, dissolveDuration, spokes As String
        Dim i As Integer

        For i = 0 To itemCount - 1
            'if the item done't have a child AND (the item is not visible or not enabled) then skip it completely
            itemNode = childNodes(i)
            itemVisible = GetItemProperty("Visible", itemNode)
            itemEnabled = GetItemProperty("Enabled", itemNode)
            If itemVisible <> "False" And itemEnabled <> "False" And ItemAllowed(itemNode) AndAlso itemNode.HasChildNodes Then
                _groupCount = _groupCount + 1
                groupId = Me.ID & "G" & _groupCount
                subGroupNode = itemNode.FirstChild

                filter = GetGroupProperty("Filter", subGroupNode)
                filterStyle = ""
                ' A name that matches no case adds nothing.
                Select Case filter
                    Case "None"
                    Case "Transparent"
                        opacity = GetGroupProperty("Filter_Transparent_Opacity", subGroupNode)
                        filterStyle = "progid:DXImageTransform.Microsoft.Alpha(Style=0,Opacity=" & opacity & ") "
                    Case "Rotation"
                        rotation = GetGroupProperty("Filter_Rotation_Rotation", subGroupNode)
                        filterStyle = "progid:DXImageTransform.Microsoft.BasicImage(Rotation=" & rotation & ") "
                    Case "DropShadow"
                        dropShadowColor = GetGroupProperty("Filter_DropShadow_Color", subGroupNode)
                        dropShadowOffsetX = GetGroupProperty("Filter_DropShadow_OffsetX", subGroupNode)
                        dropShadowOffsetY = GetGroupProperty("Filter_DropShadow_OffsetY", subGroupNode)
                        filterStyle = "progid:DXImageTransform.Microsoft.DropShadow(Color=" & dropShadowColor & ",OffX=" & dropShadowOffsetX & ",OffY=" & dropShadowOffsetY & ",Positive=true) "
                    Case "Gradient"
                        gradientType = GetGroupProperty("Filter_Gradient_GradientType", subGroupNode)
                        gradientStartColor = GetGroupProperty("Filter_Gradient_StartColor", subGroupNode)
                        gradientEndColor = GetGroupProperty("Filter_Gradient_EndColor", subGroupNode)
                        filterStyle = "progid:DXImageTransform.Microsoft.Gradient(GradientType=" & gradientType & ",StartColorStr=" & gradientStartColor & ",EndColorStr=" & gradientEndColor & ") "
                    Case "Shadow"
                        shadowDirection = GetGroupProperty("Filter_Shadow_Direction", subGroupNode)
                        shadowColor = GetGroupProperty("Filter_Shadow_Color", subGroupNode)
                        shadowStrength = GetGroupProperty("Filter_Shadow_Strength", subGroupNode)
                        filterStyle = "progid:DXImageTransform.Microsoft.Shadow(Direction=" & shadowDirection & ",Color=" & shadowColor & ",Strength=" & shadowStrength & ") "
                End Select

                transition = GetGroupProperty("Transition", subGroupNode)
                transitionStyle = ""
                Select Case transition
                    Case "None"
                    Case "Fade"
                        fadeOverlap = GetGroupProperty("Transition_Fade_Overlap", subGroupNode)
                        transitionStyle = "progid:DXImageTransform.Microsoft.Fade(Overlap=" & fadeOverlap & ") "
                    Case "GradientWipe"
                        wipeGradientSize = GetGroupProperty("Transition_GradientWipe_GradientSize", subGroupNode)
                        wipeStyle = GetGroupProperty("Transition_GradientWipe_WipeStyle", subGroupNode)
                        wipeMotion = GetGroupProperty("Transition_GradientWipe_Motion", subGroupNode)
                        transitionStyle = "progid:DXImageTransform.Microsoft.GradientWipe(GradientSize=" & wipeGradientSize & ",WipeStyle=" & wipeStyle & ",Motion=" & wipeMotion & ") "
                    Case "Iris"
                        irisStyle = GetGroupProperty("Transition_Iris_IrisStyle", subGroupNode)
                        irisMotion = GetGroupProperty("Transition_Iris_Motion", subGroupNode)
                        transitionStyle = "progid:DXImageTransform.Microsoft.Iris(IrisStyle=" & irisStyle & ",Motion=" & irisMotion & ") "
                    Case "Pixelate"
                        maxSquare = GetGroupProperty("Transition_Pixelate_MaxSquare", subGroupNode)
                        transitionStyle = "progid:DXImageTransform.Microsoft.Pixelate(MaxSquare=" & maxSquare & ") "
                    Case "RandomDissolve"
                        dissolveDuration = GetGroupProperty("Transition_RandomDissolve_Duration", subGroupNode)
                        transitionStyle = "progid:DXImageTransform.Microsoft.RandomDissolve(Duration=" & dissolveDuration & ") "
                    Case "Wheel"
                        spokes = GetGroupProperty("Transition_Wheel_Spokes", subGroupNode)
                        transitionStyle = "progid:DXImageTransform.Microsoft.Wheel(Spokes=" & spokes & ") "
                End Select

                ' Groups with neither a filter nor a transition emit no line.
                If filterStyle <> "" Or transitionStyle <> "" Then
                    filterTransitionScript.Append("document.all." & groupId & ".style.filter=""" & filterStyle & transitionStyle & """;" & Environment.NewLine)
                End If
            End If
        Next i

        For i = 0 To itemCount - 1
            'if the item done't have a child AND (the item is not visible or not enabled) then skip it completely
            itemNode = childNodes(i)
            itemVisible = GetItemProperty("Visible", itemNode)
            itemEnabled = GetItemProperty("Enabled", itemNode)
            If itemVisible <> "False" And itemEnabled <> "False" And ItemAllowed(itemNode) AndAlso itemNode.HasChildNodes Then
                filterTransitionScript.Append(CreateFilterAndTransitionStyles(itemNode.FirstChild).ToString)
            End If
        Next i

        Return filterTransitionScript
    End Function

    ''' <summary>
    ''' Returns attribute text with a leading space, ready to insert after a tag name. ("120", "")
    ''' gives " width=120", and ("", "") gives "".
    ''' </summary>
    Private Function CreateCellStyle(ByVal width As String, ByVal height As String) As String
        Dim strCellStyle As String = ""
        If width <> "" Then
            strCellStyle = strCellStyle & " width=" & width
        End If
        If height <> "" Then
            strCellStyle = strCellStyle & " height=" & height
        End If
        Return strCellStyle
    End Function

    ''' <summary>
    ''' Writes one scroll-arrow DIV and, for the begin arrow, queues the group's scroll
    ''' registration. Ids derive from the group id: AB and AE for the arrow DIVs, BI and EI for
    ''' their images, P and S for the viewport and content. The begin arrow starts with the disabled
    ''' class while the content sits at its first position, and the end arrow starts active.
    ''' Direction letters are u/d for vertical and l/r for horizontal.
    ''' </summary>
    Private Sub CreateScrollArrow(ByRef groupNode As XmlNode, ByVal groupId As String, ByVal layout As String, ByVal arrowType As String)
        Dim arrowDivId As String

        Dim beginArrowImage, beginArrowImageDisabled, endArrowImage, endArrowImageDisabled, scrollDirection, endScrollDirection, dimStyle As String
        Dim dimProperty As String
        If layout = "vertical" Then
            dimProperty = "v"
            scrollDirection = "u"
            beginArrowImage = _menuImagePath & "ScrollUp.gif"
            beginArrowImageDisabled = _menuImagePath & "ScrollUpDisabled.gif"
            endScrollDirection = "d"
            endArrowImage = _menuImagePath & "ScrollDown.gif"
            endArrowImageDisabled = _menuImagePath & "ScrollDownDisabled.gif"
            dimStyle = "height:20px"
        Else
            dimProperty = "h"
            scrollDirection = "l"
            beginArrowImage = _menuImagePath & "ScrollLeft.gif"
            beginArrowImageDisabled = _menuImagePath & "ScrollLeftDisabled.gif"
            endScrollDirection = "r"
            endArrowImage = _menuImagePath & "ScrollRight.gif"
            endArrowImageDisabled = _menuImagePath & "ScrollRightDisabled.gif"
            dimStyle = "width:20px"
        End If

        Dim arrowCssClass, arrScrollCssClass, arrScrollOverCssClass, arrScrollDisabledCssClass, arrowId, arrowImage As String
        If arrowType = "Begin" Then
            arrowDivId = groupId & "AB"
            arrowId = groupId & "BI"
            arrowImage = beginArrowImage
            arrowCssClass = GetGroupProperty("DisabledScrollArrowCssClass", groupNode)
            If arrowCssClass = "" Then arrowCssClass = _menuDefaultDisabledScrollArrowCssClass
        Else
            scrollDirection = endScrollDirection
            arrowDivId = groupId & "AE"
            arrowId = groupId & "EI"
            arrowImage = endArrowImage
            arrowCssClass = GetGroupProperty("ScrollArrowCssClass", groupNode)
            If arrowCssClass = "" Then arrowCssClass = _menuDefaultScrollArrowCssClass
        End If

        arrScrollCssClass = GetGroupProperty("ScrollArrowCssClass", groupNode)
        If arrScrollCssClass = "" Then arrScrollCssClass = _menuDefaultScrollArrowCssClass
        arrScrollOverCssClass = GetGroupProperty("ScrollArrowOverCssClass", groupNode)
        If arrScrollOverCssClass = "" Then arrScrollOverCssClass = _menuDefaultScrollArrowOverCssClass
        arrScrollDisabledCssClass = GetGroupProperty("DisabledScrollArrowCssClass", groupNode)
        If arrScrollDisabledCssClass = "" Then arrScrollDisabledCssClass = _menuDefaultDisabledScrollArrowCssClass

        ' Only the begin arrow queues these calls, so the group and both arrows are registered
        ' once.
        If arrowType = "Begin" Then

            arrStr.Append("d6zbm6r4('" & groupId & "','" & Me.ID & "','" & dimProperty & "','")
            arrStr.Append(dimProperty & "','" & groupId & "P','" & groupId & "AB','" & groupId & "AE','" & groupId & "S','")
            arrStr.Append(groupId & "BI','" & beginArrowImage & "','" & beginArrowImageDisabled & "','")
            arrStr.Append(groupId & "EI','" & endArrowImage & "','" & endArrowImageDisabled & "','")
            arrStr.Append(arrScrollOverCssClass & "','" & arrScrollCssClass & "','" & arrScrollDisabledCssClass & "',")
            arrStr.Append(_menuScrollIncrement & "," & _menuScrollTimeout & ");")
            arrStr.Append("z5uw455C('" & groupId & "AB','" & groupId & "');")
            arrStr.Append("z5uw455C('" & groupId & "AE','" & groupId & "');")

        End If

        ' Hovering calls QclOzce8 with the group and direction; leaving calls GsBEOsUj with the
        ' arrow DIV id.
        outStr.Append("<DIV id=" & arrowDivId & " class=" & arrowCssClass & " style='position:absolute;" & dimStyle & "' ")
        outStr.Append("onMouseover=""QclOzce8('" & groupId & "','" & scrollDirection & "')"" ")
        outStr.Append("onMouseout=""GsBEOsUj('" & arrowDivId & "')"">")

        outStr.Append("<TABLE width=100% height=100% align=center valign=middle border=0 cellpadding=0 cellspacing=0><TR><TD style='" & dimStyle & "' align=center>")
        outStr.Append("<IMG border=0 id=" & arrowId & " src='" & arrowImage & "'></TD>" & Environment.NewLine)
        outStr.Append("</TR></TABLE></DIV>")

    End Sub

    ''' <summary>
    ''' Without a swap id both images are sent as empty arguments. With an id, both get the base
    ''' path so the script can swap them.
    ''' </summary>
    Private Sub SetIconProperties(ByRef iconId As String, ByRef icon As String, ByRef iconOver As String)
        If iconId = "" Then
            icon = ""
            iconOver = ""
        Else
            If icon <> "" Then
                icon = AddBasePathToItemPath(icon, _menuImagePath)
            End If
            If iconOver <> "" Then
                iconOver = AddBasePathToItemPath(iconOver, _menuImagePath)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Finishes an enabled item's TD tag and queues its z5uw455C call with submenu placement,
    ''' icons, images and hot key. Direction and alignment are single letters chosen by the layout
    ''' of the item's own group. A horizontal parent gives u/d and l/c/r, a vertical parent gives
    ''' l/r and t/m/b, and "Auto" or any other value gives "".
    ''' </summary>
    Private Sub CreateItem(ByVal groupId As String, ByVal itemId As String, ByVal itemNode As XmlNode, ByVal subGroupId As String, ByVal layout As String, ByVal itemCssClass As String, ByVal itemOverCssClass As String, ByVal imageId As String, ByVal image As String, ByVal imageOver As String, ByVal leftIconId As String, ByVal leftIcon As String, ByVal leftIconOver As String, ByVal rightIconId As String, ByVal rightIcon As String, ByVal rightIconOver As String, ByVal subGroupNode As XmlNode, ByVal topLevel As String)
        'GroupId, ItemId, subGroupId, layout, cssClass, Image, ImageOver, ImageId, LeftIcon, LeftIconOver, LeftIconId, rightIcon, rightIconOver as parameters 
        Dim itemClientCall, itemPostBackValue, align, openDirection, offsetX, offsetY, hotKey, itemUrl, target, itemStatus, itemOverClientCall, itemOutClientCall, onClick, strOverStatus, strOutStatus As String

        Dim layoutSub As String 'to contain the layout for "the sub-parent group" in case of the offsets are not set
        Dim itemHighlightCssClass, itemHighlightOverCssClass As String

        If Not subGroupNode Is Nothing Then
            If topLevel = "true" Then
                layoutSub = _menuLayout
            Else
                layoutSub = GetGroupProperty("Layout", itemNode.ParentNode).ToLower
            End If

            If layoutSub = "horizontal" Then
                openDirection = GetGroupProperty("VerticalOpenDirection", subGroupNode).ToLower
                If openDirection = "up" Then
                    openDirection = "u"
                ElseIf openDirection = "down" Then
                    openDirection = "d"
                Else
                    openDirection = ""
                End If
                align = GetGroupProperty("HorizontalAlign", subGroupNode).ToLower
                If align = "left" Then
                    align = "l"
                ElseIf align = "center" Then
                    align = "c"
                ElseIf align = "right" Then
                    align = "r"
                Else
                    align = ""
                End If
            Else 'groupLayout = vertical
                openDirection = GetGroupProperty("HorizontalOpenDirection", subGroupNode).ToLower
                If openDirection = "left" Then
                    openDirection = "l"
                ElseIf openDirection = "right" Then
                    openDirection = "r"
                Else
                    openDirection = ""
                End If
                align = GetGroupProperty("VerticalAlign", subGroupNode).ToLower
                If align = "top" Then
                    align = "t"
                ElseIf align = "middle" Then
                    align = "m"
                ElseIf align = "bottom" Then
                    align = "b"
                Else
                    align = ""
                End If
            End If

            offsetX = GetGroupProperty("OffsetX", subGroupNode)
            If offsetX = "" Then offsetX = _menuDefaultOffsetX
            offsetY = GetGroupProperty("OffsetY", subGroupNode)
            If offsetY = "" Then offsetY = _menuDefaultOffsetY
        Else
            offsetX = _menuDefaultOffsetX
            offsetY = _menuDefaultOffsetY
        End If

        ' Zero offsets are sent as '' like other unset numeric arguments.
        If offsetX = "0" Then offsetX = "''"
        If offsetY = "0" Then offsetY = "''"


        ' onclick joins, in order, the client call, the postback reference, the navigation and the
        ' open-on-click call. For example, ClientCall "track()" plus URL "a.aspx" with BaseURL
        ' "/s/" gives onclick="track();document.location.href='/s/a.aspx';".
        onClick = "onclick=""" 'beginnings of the javascript string calls in click event
        itemClientCall = GetItemProperty("ClientCall", itemNode)
        If itemClientCall <> "" Then onClick = onClick & itemClientCall & ";"
        itemPostBackValue = GetItemProperty("PostBackValue", itemNode)
        If itemPostBackValue <> "" Then onClick = onClick & Page.GetPostBackEventReference(Me, itemPostBackValue) & ";"
        itemUrl = GetItemProperty("URL", itemNode)
        If itemUrl <> "" Then
            target = GetItemProperty("Target", itemNode)
            ' With a target, navigation goes through the hidden anchor written into _targetStr:
            ' either window.open on its href and target, or a click on the anchor.
            If target <> "" Or (topLevel = "true" And Not _menuTargetFrame = "" And Not Page.ID = "BelleviaMenuBuilder") Then
                If BrowserNS Then
                    onClick = onClick & "window.open(document.getElementById('" & itemId & "_a').href, document.getElementById('" & itemId & "_a').target);"
                Else
                    onClick = onClick & itemId & "_a.click();"
                End If
            Else
                itemUrl = AddBasePathToItemPath(itemUrl, _menuBaseURL)
                onClick = onClick & "document.location.href='" & itemUrl & "';"
            End If
        End If

        ' Open-on-click top-level items call a58y456T() and then re-run their own onmouseover
        ' handler.
        If topLevel = "true" And _menuOpenOnClick = "True" Then
            onClick = onClick & "a58y456T();onmouseover();"
        End If

        ' An item with no actions gets no onclick attribute at all.
        If onClick = "onclick=""" Then
            onClick = ""
        Else
            onClick = onClick & """"
        End If

        SetIconProperties(imageId, image, imageOver)
        SetIconProperties(leftIconId, leftIcon, leftIconOver)
        SetIconProperties(rightIconId, rightIcon, rightIconOver)

        ' Only the current item gets a non-empty over class, so with DisableSelectedItem "True"
        ' only it loses its onclick. On-path items keep theirs, because their over class comes
        ' back empty.
        If _menuHighlightPath = "True" Then
            GetItemHighlightCssClass(topLevel, itemNode.ParentNode, itemNode, itemHighlightCssClass, itemHighlightOverCssClass)
            If itemHighlightCssClass <> "" Then
                itemCssClass = itemHighlightCssClass
            End If
            If itemHighlightOverCssClass <> "" Then
                itemOverCssClass = itemHighlightOverCssClass
                If _menuDisableSelectedItem = "True" Then
                    onClick = ""
                End If
            End If
        End If

        itemStatus = GetItemProperty("ItemStatus", itemNode)
        If itemStatus <> "" Then
            ' When BrowserNS is set, the status handlers end with return true.
            If BrowserNS Then
                strOverStatus = "window.status='" & itemStatus & "';return true;"
                strOutStatus = "window.status='';return true;"
            Else
                strOverStatus = "window.status='" & itemStatus & "';"
                strOutStatus = "window.status='';"
            End If
        End If
        itemOverClientCall = GetItemProperty("ItemOverClientCall", itemNode)
        itemOutClientCall = GetItemProperty("ItemOutClientCall", itemNode)
        hotKey = GetItemProperty("HotKey", itemNode)

        ' The argument order is the script contract; trailing empty arguments are trimmed by
        ' CleanupOutput.
        arrStr.Append("z5uw455C('" & itemId & "','" & groupId & "','" & itemCssClass & "','" & itemOverCssClass & "','")
        arrStr.Append(subGroupId & "'," & offsetX & "," & offsetY & ",'" & openDirection & "','" & align & "','")
        arrStr.Append(rightIconId & "','" & rightIcon & "','" & rightIconOver & "','")
        arrStr.Append(leftIconId & "','" & leftIcon & "','" & leftIconOver & "','")
        arrStr.Append(imageId & "','" & image & "','" & imageOver & "','" & hotKey & "');")
        ' The event wiring depends on the case: frame-menu top-level items use the frame handlers,
        ' tab-view top-level items get no hover calls (only optional status and client-call
        ' handlers), and all others use the normal hover handlers.
        If topLevel = "true" And Not _menuTargetFrame = "" And Not Page.ID = "BelleviaMenuBuilder" Then
            outStr.Append("id=" & itemId & " onmouseover=""k8fh789N('" & itemId & "');" & strOverStatus & itemOverClientCall & """ ")
            outStr.Append("onmouseout=""g72e678J('" & itemId & "');" & strOutStatus & itemOutClientCall & """ ")
            outStr.Append(onClick)
        ElseIf _menuTabView = "True" AndAlso topLevel = "true" Then
            outStr.Append("id=" & itemId & " ")
            If strOverStatus <> "" Then outStr.Append("onmouseover=""" & strOverStatus & itemOverClientCall & """ ")
            If strOutStatus <> "" Then outStr.Append("onmouseout=""" & strOutStatus & itemOutClientCall & """ ")
            outStr.Append(onClick)
        Else
            outStr.Append("id=" & itemId & " onmouseover=""SeNQBeGv('" & itemId & "');" & strOverStatus & itemOverClientCall & """ ")
            outStr.Append("onmouseout=""KvFHSvXn('" & itemId & "');" & strOutStatus & itemOutClientCall & """ ")
            outStr.Append(onClick)
        End If
    End Sub


    ''' <summary>
    ''' Leaves absolute references unchanged: file, http and https URLs, paths starting with "/" and
    ''' paths containing a backslash. A leading "~" becomes the application path, and any other
    ''' relative path gets basePath in front. So "a.gif" with "/img/" gives "/img/a.gif", "~/a.gif"
    ''' under /app gives "/app/a.gif", and "/x/a.gif" stays as it is.
    ''' </summary>
    Private Function AddBasePathToItemPath(ByVal itemPath As String, ByVal basePath As String) As String
        If itemPath <> "" Then
            Dim prefix As String
            If itemPath.Length >= 7 Then
                prefix = itemPath.Substring(0, 7).ToLower
            Else
                prefix = itemPath
            End If
            If Not (prefix = "file://" Or prefix = "http://" _
                Or prefix = "https:/" Or prefix.StartsWith("/") Or _
                itemPath.IndexOf("\") > -1) Then
                If prefix.StartsWith("~") Then
                    itemPath = itemPath.Replace("~", Page.Request.ApplicationPath.TrimEnd("/"c))
                ElseIf basePath <> "" Then
                    itemPath = basePath & itemPath
                End If
            End If
        End If
        Return itemPath
    End Function

    ''' <summary>
    ''' Sets the document title, but only on the page with the builder ID.
    ''' </summary>
    Private Sub CreatePageTitle()
        If Page.ID = "BelleviaMenuBuilder" Then
            outStr.Append("<SCRIPT LANGUAGE=javascript>" & Environment.NewLine)
            outStr.Append("<!--" & Environment.NewLine)
            outStr.Append("document.title = ""Bellevia Menu Builder"";" & Environment.NewLine)
            outStr.Append("//-->" & Environment.NewLine)
            outStr.Append("</SCRIPT>" & Environment.NewLine)
        End If
    End Sub

    ''' <summary>
    ''' Inline CSS text wins; otherwise a script loads the CSS file.
    ''' </summary>
    Private Sub CreateMenuStyle()
        If _menuCssText = "" Then
            CreateMenuStyleFromFile()
        Else
            CreateMenuStyleFromText(_menuCssText)
        End If
    End Sub

    ''' <summary>
    ''' Browsers exposing document.all (with the user-agent exclusion) get createStyleSheet; the
    ''' others get a link element appended to head.
    ''' </summary>
    Private Sub CreateMenuStyleFromFile()
        If _menuCssFile <> "" Then
            outStr.Append("<SCRIPT LANGUAGE=javascript>" & Environment.NewLine)
            outStr.Append("<!--" & Environment.NewLine)
            outStr.Append("if (document.all && navigator.userAgent.indexOf(""Opera"") == -1) {" & Environment.NewLine)
            outStr.Append(" document.createStyleSheet(""" & _menuCssFile & """);}" & Environment.NewLine)
            outStr.Append("else if (document.getElementById) {" & Environment.NewLine)
            outStr.Append(" document.getElementsByTagName(""head"")[0].innerHTML += '<link rel=""stylesheet"" type=""text/css"" href=""" & _menuCssFile & """>';}" & Environment.NewLine)
            outStr.Append("//-->" & Environment.NewLine)
            outStr.Append("</SCRIPT>" & Environment.NewLine)
        End If
    End Sub

    Private Sub CreateMenuStyleFromText(ByVal cssText As String)
        If cssText <> "" Then
            outStr.Append("<style type=""text/css"">" & Environment.NewLine)
            outStr.Append(cssText & Environment.NewLine)
            outStr.Append("</style>" & Environment.NewLine)
        End If
    End Sub

    'Used only when DHTML is not supported
    Private Sub CreateMenuStyleForDLB()
        ' The fallback reads the CSS file from disk and inlines it. Any error is swallowed, and
        ' the menu then renders unstyled.
        If _menuCssFile <> "" Then
            Try
                Dim cssFile As String = Page.MapPath(_menuCssFile)
                If File.Exists(cssFile) Then
                    Dim reader As New StreamReader(cssFile)
                    Dim s As String
                    s = reader.ReadToEnd()
                    reader.Close()
                    CreateMenuStyleFromText(s)
                End If
            Catch
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Writes the script block that defines ScriptPath before the loader script tag, so the global
    ''' exists when the loader runs. The frame loader is used when a target frame is set outside the
    ''' builder page.
    ''' </summary>
    Private Sub AddScriptLoader(ByRef menuNode As XmlNode)
        'adds the include scriptloader and sets it up with the path
        outStr.Append("<!--" & Environment.NewLine)
        outStr.Append(" Bellevia UltimateMenu™ for ASP.NET" & Environment.NewLine)
        outStr.Append(" © 2004 Bellevia LLC. All rights reserved." & Environment.NewLine)
        outStr.Append("-->" & Environment.NewLine)
        outStr.Append("<SCRIPT LANGUAGE=javascript>" & Environment.NewLine)
        outStr.Append("<!--" & Environment.NewLine)
        outStr.Append("var ScriptPath = """ & _menuScriptPath & """;" & Environment.NewLine)
        ' Context menus hook document.onmouseup, which replaces any earlier handler assigned to
        ' that property.
        If _menuContextMenu = "True" Then
            outStr.Append("function V8gSt9j6(YFj7wFMm) {s33q733L(YFj7wFMm);}" & Environment.NewLine)
            outStr.Append("document.onmouseup = V8gSt9j6;" & Environment.NewLine)

        End If
        ' This is a plain substring search of the lowercased XML, so any attribute name or text
        ' containing "hotkey" turns the key handler on.
        If menuNode.OuterXml.ToLower.IndexOf("hotkey") > -1 Then 'Sets only when at least one item has a hotkey
            outStr.Append("function n9ik892Q(YFj7wFMm) {v47s344Y(YFj7wFMm);}" & Environment.NewLine)
            outStr.Append("document.onkeydown = n9ik892Q;" & Environment.NewLine)
        End If
        outStr.Append("//-->" & Environment.NewLine)
        outStr.Append("</SCRIPT>" & Environment.NewLine)
        If Not _menuTargetFrame = "" And Not Page.ID = "BelleviaMenuBuilder" Then
            outStr.Append("<SCRIPT LANGUAGE=javascript SRC=""" & _menuScriptPath & "BelleviaMenuFrameScriptLoader.js"">" & Environment.NewLine)
            outStr.Append("<!--" & Environment.NewLine)
            outStr.Append("//-->" & Environment.NewLine)
            outStr.Append("</SCRIPT>" & Environment.NewLine)
        Else
            outStr.Append("<SCRIPT LANGUAGE=javascript SRC=""" & _menuScriptPath & "BelleviaMenuScriptLoader.js"">" & Environment.NewLine)
            outStr.Append("<!--" & Environment.NewLine)
            outStr.Append("//-->" & Environment.NewLine)
            outStr.Append("</SCRIPT>" & Environment.NewLine)
        End If

    End Sub

    'Finds the Current Page ItemId, if not already found
    Private Sub FindCurrentPageItemId(ByRef menuNode As XmlNode)
        ' Searches depth-first in document order. The guard makes every remaining call a no-op
        ' once an ID is found, so the first matching item wins. Hidden, disabled or disallowed
        ' items are skipped together with their submenus.
        If _curPageItemId = "" Then
            Dim menuItemNode As XmlNode
            Dim menuItems As XmlNodeList = menuNode.ChildNodes
            Dim menuItemCount As Integer = menuItems.Count
            Dim menuItemVisible, itemEnabled, itemURL As String
            Dim i As Integer

            For i = 0 To menuItemCount - 1

                menuItemNode = menuItems(i)

                menuItemVisible = GetItemProperty("Visible", menuItemNode)
                itemEnabled = GetItemProperty("Enabled", menuItemNode)

                If menuItemVisible <> "False" And itemEnabled <> "False" And ItemAllowed(menuItemNode) Then

                    itemURL = GetItemProperty("URL", menuItemNode)
                    itemURL = AddBasePathToItemPath(itemURL, _menuBaseURL)

                    ' Both sides are lowercased physical paths, with or without the query string
                    ' according to _menuPathFindingMethod.
                    If GetItemPath(itemURL) = _curPagePath Then
                        _curPageItemId = GetItemProperty("ID", menuItemNode)
                        Exit For
                    End If

                    If menuItemNode.HasChildNodes Then
                        'find the current page item at the sub groups
                        FindCurrentPageItemId(menuItemNode.FirstChild)
                    End If

                End If
            Next i
        End If
    End Sub

    ''' <summary>
    ''' Splits off the query at the first "?", maps the path part with MapPath and lowercases the
    ''' result; spaces become %20 first. For example, "/app/a.aspx?id=3" might give
    ''' "c:\site\a.aspx?id=3", or "c:\site\a.aspx" under MatchPathOnly. URLs MapPath rejects, such
    ''' as full http URLs, are kept as text and cannot equal a physical path. An empty URL returns
    ''' Nothing.
    ''' </summary>
    Private Function GetItemPath(ByVal itemURL As String) As String
        Dim qmIndex As Integer

        If itemURL <> "" Then
            'replace " " char with %20 in the itemurl
            itemURL = itemURL.Replace(" ", "%20")
            qmIndex = itemURL.IndexOf("?")
            Dim ItemPageUrl, ItemPageQuery, itemPath As String
            If qmIndex > -1 Then
                ItemPageUrl = itemURL.Substring(0, qmIndex)
                ItemPageQuery = itemURL.Substring(qmIndex, itemURL.Length - qmIndex)
            Else
                ItemPageUrl = itemURL
                ItemPageQuery = ""
            End If
            Try
                itemPath = Page.MapPath(ItemPageUrl)
            Catch
                itemPath = ItemPageUrl
            End Try
            If _menuPathFindingMethod = MATCH_PATH_ONLY Then
                Return itemPath.ToLower
            Else 'match path and query
                Return String.Concat(itemPath, ItemPageQuery).ToLower
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns the first Item in document order whose ID attribute equals itemId exactly
    ''' (case-sensitive), or Nothing.
    ''' </summary>
    Private Function FindItemNodeById(ByVal menuXml As XmlDocument, ByVal itemId As String) As XmlNode
        Dim node As XmlNode
        For Each node In menuXml.SelectNodes("//Item")
            Dim idNode As XmlNode = node.Attributes.GetNamedItem("ID")
            If Not idNode Is Nothing AndAlso idNode.Value = itemId Then
                Return node
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Climbs from the current item two levels at a time, Item to Group to Item, adding each
    ''' ancestor item's ID. For C under B under A, it adds B and then A. At the root Group the next
    ''' parent is Menu, whose missing ID reads as "", and the loop ends at the document node.
    ''' </summary>
    Private Sub FindNavigationPathToHighlight(ByRef menuXml As XmlDocument)
        Dim node As XmlNode = FindItemNodeById(menuXml, _curPageItemId)
        Dim itemId As String
        If Not node Is Nothing Then
            Do While Not node Is Nothing And Not node.ParentNode Is Nothing
                'loop until the top level of the menu
                node = node.ParentNode
                If node Is Nothing Or node.ParentNode Is Nothing Then Exit Do
                node = node.ParentNode
                itemId = GetItemProperty("ID", node)
                If Not itemId = "" Then
                    _navPathAL.Add(itemId)
                End If
            Loop
        End If
    End Sub

    ''' <summary>
    ''' Linear search of _navPathAL, which is only as long as the menu is deep.
    ''' </summary>
    Private Function CheckItemOnPath(ByVal itemId As String) As Boolean
        Dim onPath As Boolean = False
        Dim e As System.Collections.IEnumerator = _navPathAL.GetEnumerator
        Dim pathItem As String
        While e.MoveNext
            pathItem = CType(e.Current, String)
            If pathItem = itemId Then
                onPath = True
                Exit While
            End If
        End While
        Return onPath
    End Function

    ''' <summary>
    ''' Chooses replacement classes. The current item gets its select class for both normal and
    ''' hover, and an on-path item gets its on-path class with an empty hover class, which callers
    ''' read as keeping the usual hover class. Other items get "" for both. The classes fall back
    ''' the same way as in GetItemCssClasses.
    ''' </summary>
    Private Function GetItemHighlightCssClass(ByVal topLevel As String, ByRef groupNode As XmlNode, ByRef itemNode As XmlNode, ByRef itemHighlightCssClass As String, ByRef itemHighlightOverCssClass As String) As String
        Dim tmpItemId As String = GetItemProperty("ID", itemNode)
        itemHighlightCssClass = "" 'these two need to be cleared, otherwise do not work
        itemHighlightOverCssClass = ""
        Dim onPathCssClass, selectCssClass As String
        If topLevel = "true" Then
            selectCssClass = GetItemProperty("ItemSelectCssClass", itemNode)
            If selectCssClass = "" Then selectCssClass = _menuMenuItemSelectCssClass
            onPathCssClass = GetItemProperty("ItemOnPathCssClass", itemNode)
            If onPathCssClass = "" Then onPathCssClass = _menuMenuItemOnPathCssClass
        Else
            selectCssClass = GetItemProperty("ItemSelectCssClass", itemNode)
            If selectCssClass = "" Then selectCssClass = GetGroupProperty("DefaultItemSelectCssClass", groupNode)
            If selectCssClass = "" Then selectCssClass = _menuDefaultItemSelectCssClass
            onPathCssClass = GetItemProperty("ItemOnPathCssClass", itemNode)
            If onPathCssClass = "" Then onPathCssClass = GetGroupProperty("DefaultItemOnPathCssClass", groupNode)
            If onPathCssClass = "" Then onPathCssClass = _menuDefaultItemOnPathCssClass
        End If
        If tmpItemId = _curPageItemId Then
            'found itemId
            itemHighlightCssClass = selectCssClass
            itemHighlightOverCssClass = selectCssClass
        ElseIf CheckItemOnPath(tmpItemId) Then 'on the path
            itemHighlightCssClass = onPathCssClass
            itemHighlightOverCssClass = "" 'this will take out the overcssclass for this item
        End If
        Return itemHighlightCssClass
    End Function

    ''' <summary>
    ''' Items are hidden only when a current user is known and the item lists AllowedUsers. The list
    ''' is comma-separated and compared trimmed and case-insensitively, so "admin, Editor" allows
    ''' "editor". A hidden item disappears together with its submenus in every walk.
    ''' </summary>
    Private Function ItemAllowed(ByRef itemNode As XmlNode) As Boolean
        Dim menuItemAllowed As Boolean = True 'Default menuItemAllowed for the user
        If _menuCurrentUser <> "" Then
            Dim allowedUsers As String = GetItemProperty("AllowedUsers", itemNode)
            If allowedUsers <> "" Then 'if the user is allowed then exit the loop with enabled true
                menuItemAllowed = False
                Dim allowedUsersTokens() As String = allowedUsers.Split(","c)
                Dim i As Integer
                For i = 0 To allowedUsersTokens.GetUpperBound(0)
                    If allowedUsersTokens(i).Trim.ToLower = _
                        _menuCurrentUser.Trim.ToLower Then
                        menuItemAllowed = True
                        Exit For
                    End If
                Next
            End If
        End If
        Return menuItemAllowed
    End Function

    ''' <summary>
    ''' Returns the captions from the top level down to the current item, joined by PathDelimiter,
    ''' optionally as links with LinkParameters inside each a tag. The XML is loaded and the current
    ''' item found the same way Render does. Returns Nothing when the XML cannot be loaded or no
    ''' current item is found.
    ''' </summary>
    Public Function GetNavigationPath(ByVal PathDelimiter As String, Optional ByVal DisplayItemsAsLinks As Boolean = False, Optional ByVal DisplayLastItemAsLink As Boolean = False, Optional ByVal LinkParameters As String = "") As String
        'Navigation path on the same group (sub pages not implemented)
        Dim errFlag As Boolean

        Dim menuXml As New XmlDocument
        Try
            If Not MenuSourceXml = "" Then
                menuXml.LoadXml(MenuSourceXml)
            ElseIf MenuSource <> "" Then
                Dim prefix As String = MenuSource
                If prefix.Length >= 7 Then prefix = prefix.Substring(0, 7)
                prefix = prefix.ToLower
                If prefix = "file://" Or prefix = "http://" Or prefix = "https:/" _
                    Or MenuSource.IndexOf("\") > -1 Then
                    menuXml.Load(MenuSource)
                Else
                    menuXml.Load(Page.MapPath(MenuSource))
                End If
            End If
        Catch
            errFlag = True
        End Try

        If menuXml.DocumentElement Is Nothing Then
            errFlag = True
        ElseIf Not menuXml.DocumentElement.HasChildNodes Then
            errFlag = True
        End If

        If Not errFlag Then 'no errors
            Dim MenuNode As XmlNode = menuXml.DocumentElement

            'Get the Path Finding Method and the Selected Item Id (for finding the Navigation Path)
            If PathFindingMethod = "" Then
                ' The method and selected ID are resolved here, because this can run without
                ' Render's GetMenuProperties.
                _menuPathFindingMethod = GetMenuProperty("PathFindingMethod", MenuNode)
            Else
                _menuPathFindingMethod = PathFindingMethod
            End If

            If SelectedItemID = "" Then
                _menuSelectedItemID = GetMenuProperty("SelectedItemID", MenuNode)
            Else
                _menuSelectedItemID = SelectedItemID
            End If

            If _menuSelectedItemID <> "" Then 'get curPageItemId straight from selectedItemId
                _curPageItemId = _menuSelectedItemID
            Else 'we have to find the curPageItemId by parsing the menu source xml
                If _menuPathFindingMethod = MATCH_PATH_ONLY Then
                    _curPagePath = Page.Request.PhysicalPath.ToLower
                Else
                    _curPagePath = _
                        String.Concat(Page.Request.PhysicalPath, Page.Request.Url.Query).ToLower
                End If
                FindCurrentPageItemId(MenuNode.FirstChild)
            End If


            'Now, find and create the navigation path

            If _curPageItemId <> "" Then
                FindNavigationPathToHighlight(menuXml)

                ' _navPathAL is nearest-first, so each caption is prepended. With path [B, A],
                ' current item C and delimiter " > ", the text grows to "B > ", then "A > B > ",
                ' and finally "A > B > C".
                Dim e As System.Collections.IEnumerator = _navPathAL.GetEnumerator
                Dim itemNode As XmlNode
                Dim tmpItemId, tmpItemCaption, appliedPathDelimiter, tmpItemURL As String
                While e.MoveNext
                    tmpItemId = CType(e.Current, String)
                    itemNode = FindItemNodeById(menuXml, tmpItemId)

                    If DisplayItemsAsLinks Then
                        ' Link URLs are used as written in the XML, without BaseURL.
                        tmpItemURL = GetItemProperty("URL", itemNode)
                        If tmpItemURL = "" Then
                            tmpItemCaption = GetItemProperty("Caption", itemNode)
                        Else
                            tmpItemCaption = "<a href='" & tmpItemURL & "' " & LinkParameters & ">" & _
                                GetItemProperty("Caption", itemNode) & "</a>"
                        End If
                    Else
                        tmpItemCaption = GetItemProperty("Caption", itemNode)
                    End If

                    appliedPathDelimiter = tmpItemCaption & PathDelimiter

                    ' The function value starts as Nothing, which concatenates as an empty string.
                    GetNavigationPath = appliedPathDelimiter & GetNavigationPath

                End While

                ' The current item's caption ends the path; it is linked only when
                ' DisplayLastItemAsLink is set and the item has a URL.
                itemNode = FindItemNodeById(menuXml, _curPageItemId)
                If Not itemNode Is Nothing Then
                    If DisplayLastItemAsLink Then
                        tmpItemURL = GetItemProperty("URL", itemNode)
                        If tmpItemURL = "" Then
                            tmpItemCaption = GetItemProperty("Caption", itemNode)
                        Else
                            tmpItemCaption = "<a href='" & tmpItemURL & "' " & LinkParameters & ">" & _
                                GetItemProperty("Caption", itemNode) & "</a>"
                        End If
                    Else
                        tmpItemCaption = GetItemProperty("Caption", itemNode)
                    End If

                    GetNavigationPath = GetNavigationPath & tmpItemCaption
                End If
            End If
        End If

    End Function

End Class
