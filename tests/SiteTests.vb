Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions

<Collection("Site")>
Public Class SiteTests
    Private ReadOnly _site As SiteFixture

    Public Sub New(ByVal site As SiteFixture)
        _site = site
    End Sub

    <Fact>
    Public Sub MissingPageEndsOnErrorPage()
        ' HttpWebRequest follows redirects by default, so ResponseUri is the address where the
        ' redirected request ended.
        Dim request As HttpWebRequest = CType(WebRequest.Create(_site.BaseUrl & "NoSuchPage.aspx"), HttpWebRequest)
        Using response As WebResponse = request.GetResponse()
            Assert.EndsWith("/BelleviaMenuBuilder/DefaultError.aspx", response.ResponseUri.AbsolutePath)
        End Using
    End Sub

    <Fact>
    Public Sub EveryPageShowsItsMenu()
        ' Every .aspx file in the served folder is fetched. No page may contain color:red, and
        ' every page except DefaultError.aspx must render the NzJLwzbq( call.
        For Each page As String In Directory.GetFiles(_site.Site, "*.aspx")
            Dim name As String = Path.GetFileName(page)
            Dim html As String = _site.Fetch(name)
            Assert.DoesNotContain("color:red", html)
            If name <> "DefaultError.aspx" Then Assert.True(html.Contains("NzJLwzbq("), name)
        Next
    End Sub

    <Fact>
    Public Sub ClickShowsPostBackValueEncoded()
        ' Posting __EVENTTARGET umMO with an argument acts as a click on the menu. The & in the
        ' argument must come back HTML-encoded in the label.
        Dim html As String = _site.PostBack("MouseOver.aspx", "__EVENTTARGET", "umMO", "__EVENTARGUMENT", "Support & Help")
        Assert.Contains("<span id=""lblPostBackValue"">PostBackValue: Support &amp; Help</span>", html)
    End Sub

    <Fact>
    Public Sub HighlightPathMarksItemAndItsPath()
        Dim html As String = _site.Fetch("HighlightPath.aspx?page=menus")
        ' The selected item, the items on its path and the top item on that path each get their
        ' own class, while the top item off the path keeps the plain class.
        Assert.Contains("class=BelleviaItemSelect id=umHPG2I1 ", html)
        Assert.Contains("class=BelleviaItemOnPath id=umHPG1I1 ", html)
        Assert.Contains("class=BelleviaMenuItemOnPath id=umHPI2 ", html)
        Assert.Contains("class=BelleviaMenuItem id=umHPI1 ", html)
        ' With ":" as the separator, each ancestor on the path becomes a link, and the current
        ' item is plain text at the end.
        Assert.Contains("GetNavigationPath("":"", True) returns ""<a href='HighlightPath.aspx?page=products' >Products</a>:<a href='HighlightPath.aspx?page=software' >Software</a>:Menus""", html)
    End Sub

    ''' <summary>
    ''' Group 2 is the argument after the id, two numbers and four quoted strings. For
    ''' NzJLwzbq('umMO',1,2,'a','b','c','d','true' it is true; group 1 holds only the last of the
    ''' four strings. With no match, the result is "".
    ''' </summary>
    Private Shared Function OverlayArgument(ByVal html As String) As String
        Return Regex.Match(html, "NzJLwzbq\('umMO',\d+,\d+(,'[^']*'){4},'([^']*)'").Groups(2).Value
    End Function

    <Fact>
    Public Sub OverlayListSwitchesMenuOverlay()
        Assert.Equal("true", OverlayArgument(_site.Fetch("MenuOverlay.aspx")))
        ' Selecting MenuOverlay Off empties that argument.
        Assert.Equal("", OverlayArgument(_site.PostBack("MenuOverlay.aspx", "__EVENTTARGET", "ddl", "ddl", "MenuOverlay Off")))
    End Sub

    <Fact>
    Public Sub TypedTimeoutsReachMenu()
        ' The defaults are 1000 and 100. Posting both text boxes with the Apply button puts the
        ' typed values into the same two places.
        Assert.Contains("NzJLwzbq('umMT',1000,100,", _site.Fetch("MenuTimeout.aspx"))
        Dim html As String = _site.PostBack("MenuTimeout.aspx", "txtHideTimeout", "1234", "txtShowTimeout", "56", "btnUpdateTimeout", "Apply")
        Assert.Contains("NzJLwzbq('umMT',1234,56,", html)
    End Sub

    <Fact>
    Public Sub ServerControlsReportTheirChanges()
        ' Each postback names the changed control in __EVENTTARGET. Checking cbOptional is
        ' reported as Art, and the typed text comes back HTML-encoded.
        Assert.Contains(">Math is checked.<", _site.PostBack("ServerControl.aspx", "__EVENTTARGET", "cbMath", "cbMath", "on"))
        Assert.Contains(">Art is checked.<", _site.PostBack("ServerControl.aspx", "__EVENTTARGET", "cbOptional", "cbOptional", "on"))
        Assert.Contains(">Optional is set to Music &amp; Art.<", _site.PostBack("ServerControl.aspx", "__EVENTTARGET", "txtOptional", "txtOptional", "Music & Art"))
    End Sub

    <Fact>
    Public Sub DownLevelMenuDrillsDown()
        ' A current Chrome agent gets the link menu, with no NzJLwzbq call. The umMOB query names
        ' the submenu to show, and only a submenu gets a Back link to the level above it.
        Const CurrentBrowser As String = "Mozilla/5.0 (X11; Linux x86_64) AppleWebKit/537.36 (KHTML, like Gecko) Chrome/156.0 Safari/537.36"
        Dim top As String = _site.Fetch("MouseOver.aspx", userAgent:=CurrentBrowser)
        Assert.DoesNotContain("NzJLwzbq(", top)
        Assert.Contains("href='/BelleviaMenuBuilder/MouseOver.aspx?umMOB=Products'", top)
        Assert.DoesNotContain(">Back</a>", top)
        Dim submenu As String = _site.Fetch("MouseOver.aspx?umMOB=More", userAgent:=CurrentBrowser)
        Assert.Contains("<a href='/BelleviaMenuBuilder/MouseOver.aspx?umMOB=Products'>Back</a>", submenu)
        Assert.Contains("href='/BelleviaMenuBuilder/MouseOver.aspx?umMOB=Trees'>", submenu)
        ' Path info containing an apostrophe must be kept in the links but encoded as &#39;, so
        ' that the single-quoted href stays whole.
        Dim pathInfo As String = _site.Fetch("MouseOver.aspx/O'Brien?umMOB=More", userAgent:=CurrentBrowser)
        Assert.Contains("<a href='/BelleviaMenuBuilder/MouseOver.aspx/O&#39;Brien?umMOB=Products'>Back</a>", pathInfo)
        Assert.Contains("href='/BelleviaMenuBuilder/MouseOver.aspx/O&#39;Brien?umMOB=Trees'>", pathInfo)
    End Sub
End Class
