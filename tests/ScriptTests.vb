Imports OpenQA.Selenium
Imports OpenQA.Selenium.Interactions

<Collection("Site")>
Public Class ScriptTests
    Inherits BrowserTest
    Implements IClassFixture(Of BrowserFixture)

    Public Sub New(ByVal site As SiteFixture, ByVal browser As BrowserFixture)
        MyBase.New(site, browser)
    End Sub

    <Fact>
    Public Sub SubmenuOpensBelowAndClosesAfterHideTimeout()
        ' The hide timeout is set to 1500 ms through the page's own form. Settle then posts back
        ' again for as long as the trial notice replaces the menu.
        Open("MenuTimeout.aspx")
        Driver.FindElement(By.Id("txtHideTimeout")).Clear()
        Driver.FindElement(By.Id("txtHideTimeout")).SendKeys("1500")
        PostBack("document.getElementById('btnUpdateTimeout').click();")
        Settle()
        Hover("umMTI1")
        WaitFor(Function() Shown("umMTG1"))
        ' The group must open below its item, sharing the item's left edge, with its top on the
        ' item's bottom.
        Near(Box("umMTI1")(0), Box("umMTG1")(0))
        Near(Box("umMTI1")(3), Box("umMTG1")(1))

        ' Timing starts before Leave, so the span covers the whole hide delay. The accepted range
        ' runs from 1450 ms, just under the 1500 set, up to 4000 ms.
        Dim watch As Diagnostics.Stopwatch = Diagnostics.Stopwatch.StartNew()
        Leave()
        WaitFor(Function() Not Shown("umMTG1"))
        Assert.InRange(watch.ElapsedMilliseconds, 1450, 4000)
    End Sub

    <Fact>
    Public Sub SubmenusOpenInTheirDirectionAndAlignment()
        Open("SubmenuOpenDirection.aspx")
        Hover("umAVI1")
        WaitFor(Function() Shown("umAVG1"))
        ' An upward group has its bottom on the item's top. The nested group opens to the left,
        ' with its right edge on its parent item's left edge.
        Near(Box("umAVI1")(1), Box("umAVG1")(3))
        Hover("umAVG1I1")
        WaitFor(Function() Shown("umAVG3"))
        Near(Box("umAVG1I1")(0), Box("umAVG3")(2))

        Open("SubmenuAlign.aspx")
        Hover("umAVI3")
        WaitFor(Function() Shown("umAVG3"))
        ' With right alignment, the right edges line up. The nested group in umAVG2 is compared by
        ' top plus bottom, which compares vertical centres: an item spanning 100 to 120 and a
        ' group spanning 60 to 160 both sum to 220.
        Near(Box("umAVI3")(2), Box("umAVG3")(2))
        Hover("umAVI2")
        WaitFor(Function() Shown("umAVG2"))
        Hover("umAVG2I3")
        WaitFor(Function() Shown("umAVG5"))
        Near(Box("umAVG2I3")(1) + Box("umAVG2I3")(3), Box("umAVG5")(1) + Box("umAVG5")(3))
    End Sub

    <Fact>
    Public Sub OpenOnClickOpensOnlyAfterClick()
        Open("OpenOnClick.aspx")
        Hover("umOCI1")
        ' Hovering alone must not open the group within 800 ms. A click then opens it and gives
        ' the item the click class, and a second click closes it.
        Threading.Thread.Sleep(800)
        Assert.False(Shown("umOCG1"))
        Driver.FindElement(By.Id("umOCI1")).Click()
        WaitFor(Function() Shown("umOCG1"))
        Assert.Equal("BelleviaMenuItemClick", Attribute("umOCI1", "class"))
        Driver.FindElement(By.Id("umOCI1")).Click()
        WaitFor(Function() Not Shown("umOCG1"))
    End Sub

    <Fact>
    Public Sub HotKeyRunsItsItem()
        ' A letter key and a function key are each tried on a freshly opened page, and each must
        ' post back its own item's value.
        For Each key As String In New String() {"x", Keys.F1}
            Open("HotKey.aspx")
            PostBack(Sub() Call New Actions(Driver).SendKeys(key).Perform())
            Assert.Equal(If(key = "x", "PostBackValue: Save & Exit", "PostBackValue: Help"), Driver.FindElement(By.Id("lblPostBackValue")).Text)
        Next
    End Sub

    <Fact>
    Public Sub ImageItemSwapsImageOnHover()
        Open("RoundImages.aspx")
        Hover("umRII2")
        ' On hover, the image's src changes to the Over image, and it changes back on leaving.
        ' EndsWith ignores the site's path prefix.
        WaitFor(Function() Attribute("umRII2M", "src").EndsWith("/RoundProductsOver.gif"))
        Leave()
        WaitFor(Function() Attribute("umRII2M", "src").EndsWith("/RoundProducts.gif"))
    End Sub

    <Fact>
    Public Sub OverlayFrameFollowsList()
        Open("MenuOverlay.aspx")
        Hover("umMOI1")
        WaitFor(Function() Shown("umMOG1"))
        ' The overlay frame, whose id is the group's id plus F, must cover the group exactly, edge
        ' by edge.
        Assert.True(Shown("umMOG1F"))
        For edge As Integer = 0 To 3
            Near(Box("umMOG1")(edge), Box("umMOG1F")(edge))
        Next

        ' Choosing the second list entry posts back with the overlay off. After that, no iframe
        ' may exist while the group is shown.
        PostBack("var list = document.getElementById('ddl'); list.selectedIndex = 1; list.onchange();")
        Settle()
        Hover("umMOI1")
        WaitFor(Function() Shown("umMOG1"))
        Assert.Empty(Driver.FindElements(By.TagName("iframe")))
    End Sub

    <Fact>
    Public Sub ScrollArrowsMoveContentToItsEnd()
        Open("ScrollVertical.aspx")
        Hover("umSVI1")
        WaitFor(Function() Shown("umSVG1"))
        ' Before scrolling, the begin arrow is disabled. Hovering the end arrow scrolls until the
        ' end arrow's image turns disabled.
        Assert.Equal("BelleviaDisabledScrollArrow", Attribute("umSVG1AB", "class"))
        Hover("umSVG1AE")
        WaitFor(Function() Attribute("umSVG1EI", "src").EndsWith("/ScrollDownDisabled.gif"))
        ' At the end, the bottom edges of the S and P elements line up, the two arrows have
        ' swapped classes, and the up image is enabled.
        Near(Box("umSVG1P")(3), Box("umSVG1S")(3))
        Assert.Equal("BelleviaDisabledScrollArrow", Attribute("umSVG1AE", "class"))
        Assert.Equal("BelleviaScrollArrow", Attribute("umSVG1AB", "class"))
        Assert.EndsWith("/ScrollUp.gif", Attribute("umSVG1BI", "src"))
    End Sub
End Class
