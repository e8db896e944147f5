Imports OpenQA.Selenium
Imports OpenQA.Selenium.Interactions

''' <summary>The scripted menu's context menu, tab view and target frame, on test pages.</summary>
<Collection("TempSite")>
Public Class ScriptPageTests
    Inherits BrowserTest
    Implements IClassFixture(Of BrowserFixture)

    Public Sub New(ByVal site As TempSiteFixture, ByVal browser As BrowserFixture)
        MyBase.New(site, browser)
    End Sub

    ''' <summary>
    ''' This reads only the inline style.visibility, so a value that comes from a stylesheet reads
    ''' back as an empty string.
    ''' </summary>
    Private Function Visibility(ByVal id As String) As String
        Return CStr(Driver.ExecuteScript("return document.getElementById(arguments[0]).style.visibility;", id))
    End Function

    <Fact>
    Public Sub ContextMenuShowsAtPointerOverItsSource()
        Open("ContextMenu.aspx")
        Dim area As IWebElement = Driver.FindElement(By.Id("area"))
        ' The click offset is taken from the area's centre, which is why the expected menu corner
        ' below is that centre plus 20 and 30.
        Call New Actions(Driver).MoveToElement(area, 20, 30).ContextClick().Perform()
        Assert.Equal("visible", Visibility("umCM"))
        ' If the area spans 100 to 300 horizontally, its centre is 200, and the menu's left edge
        ' must then be 220 within 1.5 pixels.
        Near((Box("area")(0) + Box("area")(2)) / 2 + 20, Box("umCM")(0))
        Near((Box("area")(1) + Box("area")(3)) / 2 + 30, Box("umCM")(1))
        Hover("umCMI3")
        WaitFor(Function() Shown("umCMG1"))

        ' A left click outside must close both the menu and its open submenu. A right click on an
        ' element that is not the menu's source must leave the menu hidden.
        Driver.FindElement(By.Id("outside")).Click()
        Assert.Equal("hidden", Visibility("umCM"))
        Assert.False(Shown("umCMG1"))
        Call New Actions(Driver).ContextClick(Driver.FindElement(By.Id("outside"))).Perform()
        Assert.Equal("hidden", Visibility("umCM"))
    End Sub

    <Fact>
    Public Sub TabViewKeepsCurrentTabOpen()
        ' The server's HTML is checked first: for the tab named in the query, the script passes
        ' 'true' together with that tab's group umTVG2.
        Assert.Contains("'true','umTVG2');", Site.Fetch("TabView.aspx?tab=shop"))
        Open("TabView.aspx?tab=shop")
        WaitFor(Function() Shown("umTVG2"))
        ' The open tab's group must start right where item umTVI3 ends: its top lies at that
        ' item's bottom.
        Near(Box("umTVI3")(3), Box("umTVG2")(1))
        Hover("umTVI2")
        ' The 800 ms pause gives a hover time to open umTVG1, so its absence shows that hovering
        ' another tab does not open its group.
        Threading.Thread.Sleep(800)
        Assert.False(Shown("umTVG1"))
        Hover("umTVG2I1")
        ' After the pointer moves into the page content, the current tab's group must stay open.
        Hover(Driver.FindElement(By.Id("content")))
        Threading.Thread.Sleep(800)
        Assert.True(Shown("umTVG2"))
    End Sub

    <Fact>
    Public Sub SubmenuOpensInTargetFrame()
        Open("Frames.htm", "menu")
        Dim item As Double() = Box("umFMI2")
        Hover("umFMI2")
        ' The submenu is drawn in the main frame. Its expected left is the item's left in the menu
        ' frame plus 10, and its expected top is 5, each measured in its own frame's viewport.
        Driver.SwitchTo().ParentFrame().SwitchTo().Frame("main")
        WaitFor(Function() Shown("umFMG1"))
        Near(item(0) + 10, Box("umFMG1")(0))
        Near(5, Box("umFMG1")(1))
        Hover("umFMG1I2")
        WaitFor(Function() Shown("umFMG2"))
        Assert.Equal("BelleviaItemOver", Attribute("umFMG1I2", "class"))

        ' The click loads another page into main. The last steps check that the submenu still
        ' opens there on the new page.
        Driver.FindElement(By.Id("umFMG1I1")).Click()
        WaitFor(Function() Driver.FindElement(By.TagName("body")).Text.Contains("The second page."))
        Driver.SwitchTo().ParentFrame().SwitchTo().Frame("menu")
        Hover("umFMI2")
        Driver.SwitchTo().ParentFrame().SwitchTo().Frame("main")
        WaitFor(Function() Shown("umFMG1"))
    End Sub
End Class
