''' <summary>
''' Fetches test pages from a temporary site and checks the rendered menu HTML for item rules: which
''' users see which items, how a base URL prefixes item links, how hidden and disabled items render,
''' and the messages shown when menu files are missing. Each id is matched unquoted with a trailing
''' space, so "id=umAllI2 " cannot also match an id such as umAllI20. RootSiteTests uses its own
''' copy of the site, served as the root application, to check tilde paths.
''' </summary>
<Collection("TempSite")>
Public Class RuleTests
    Private ReadOnly _site As TempSiteFixture

    Public Sub New(ByVal site As TempSiteFixture)
        _site = site
    End Sub

    <Fact>
    Public Sub AllowedUsersFollowCurrentUser()
        Dim html As String = _site.Fetch("Rules.aspx")
        Assert.Contains("id=umAllI2 ", html)
        Assert.Contains("id=umAllI3 ", html)
        Assert.Contains("id=umAliceI1 ", html)
        Assert.Contains("id=umAliceI2 ", html)
        Assert.DoesNotContain("id=umAliceI3 ", html)
        Assert.Contains("id=umSessionI3 ", html)

        ' The page's class stores the user query value as the session's User, so this request runs
        ' as Carol: umSessionI2 must be gone and umSessionI3 must stay.
        html = _site.Fetch("Rules.aspx?user=Carol")
        Assert.DoesNotContain("id=umSessionI2 ", html)
        Assert.Contains("id=umSessionI3 ", html)
    End Sub

    <Fact>
    Public Sub BaseUrlPrefixesRelativeItemUrls()
        Dim html As String = _site.Fetch("Rules.aspx")
        ' A relative item URL gets the menu's base URL in front of it. A root-relative path and an
        ' absolute URL keep their own form, and a menu without a base URL leaves the link as
        ' written.
        Assert.Contains("id=umBaseI1 onmouseover=""SeNQBeGv('umBaseI1');"" onmouseout=""KvFHSvXn('umBaseI1');"" onclick=""document.location.href='http://example.com/docs/Everyone.aspx';""", html)
        Assert.Contains("id=umBaseI2 onmouseover=""SeNQBeGv('umBaseI2');"" onmouseout=""KvFHSvXn('umBaseI2');"" onclick=""document.location.href='/Alice.aspx';""", html)
        Assert.Contains("onclick=""document.location.href='http://example.org/Carol.aspx';""", html)
        Assert.Contains("onclick=""document.location.href='Everyone.aspx';""", html)
    End Sub

    <Fact>
    Public Sub HiddenAndDisabledItems()
        Dim html As String = _site.Fetch("Rules.aspx")
        Assert.DoesNotContain("id=umAllI4 ", html)
        Assert.DoesNotContain(">Hidden<", html)
        ' A disabled item still carries its hover handlers, but it gets the disabled class and no
        ' onclick.
        Assert.Contains("<TD id=umAllI5 class=BelleviaDisabledItem onmouseover=""SeNQBeGv('umAllI5')"" onmouseout=""KvFHSvXn('umAllI5')"">", html)
        Assert.Contains("z5uw455C('umAllI5','umAll');", html)
        Assert.DoesNotContain("id=umAllG1 ", html)
        Assert.DoesNotContain("Off child", html)
    End Sub

    <Fact>
    Public Sub MissingFilesGiveMessages()
        Dim html As String = _site.Fetch("Missing.aspx")
        Dim menuFile As Integer = html.IndexOf("Menu source XML cannot be loaded.")
        Dim scriptFile As Integer = html.IndexOf("Menu script files not found.")
        Dim styleSheet As Integer = html.IndexOf("Menu css file not found.")
        ' The three messages must appear in this order: menu XML, then scripts, then stylesheet.
        ' The page's HTML is passed as the failure message.
        Assert.True(menuFile >= 0 AndAlso scriptFile > menuFile AndAlso styleSheet > scriptFile, html)
        ' No NzJLwzbq( call may be rendered when the menu's files are missing.
        Assert.DoesNotContain("NzJLwzbq(", html)
    End Sub
End Class

Public Class RootSiteTests
    Implements IClassFixture(Of RootSiteFixture)
    Private ReadOnly _site As RootSiteFixture

    Public Sub New(ByVal site As RootSiteFixture)
        _site = site
    End Sub

    <Fact>
    Public Sub TildePathsStartAtSiteRoot()
        Dim html As String = _site.Fetch("TildePaths.aspx")
        Assert.Contains("SRC=""/Scripts/BelleviaMenuScriptLoader.js""", html)
        Assert.Contains("href=""/BelleviaMenuStyles.css""", html)
    End Sub
End Class
