Imports System.Diagnostics
Imports OpenQA.Selenium
Imports OpenQA.Selenium.Chrome
Imports OpenQA.Selenium.Interactions

''' <summary>
''' Debian's headless Chromium under its ChromeDriver, with an IE 6 user agent, which gets the
''' scripted menu.
''' </summary>
Public Class BrowserFixture
    Implements IDisposable

    Public ReadOnly Driver As ChromeDriver

    Public Sub New()
        Dim service As ChromeDriverService = ChromeDriverService.CreateDefaultService("/usr/bin", "chromedriver")
        service.SuppressInitialDiagnosticInformation = True
        Dim options As New ChromeOptions
        options.BinaryLocation = "/usr/bin/chromium"
        options.AddArguments("--headless", "--no-sandbox", "--disable-gpu", "--disable-background-networking", "--disable-component-update", "--disable-sync", "--window-size=1000,700", "--user-agent=" & SiteFixture.IeAgent)
        Driver = New ChromeDriver(service, options)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Driver.Quit()
    End Sub
End Class

''' <summary>What the browser tests do on a page.</summary>
Public MustInherit Class BrowserTest
    Protected ReadOnly Site As SiteFixture
    Protected ReadOnly Driver As ChromeDriver

    Protected Sub New(ByVal site As SiteFixture, ByVal browser As BrowserFixture)
        Me.Site = site
        Driver = browser.Driver
    End Sub

    ''' <summary>Opens the page, again while the menu shows the trial notice in its place.</summary>
    Protected Sub Open(ByVal page As String, Optional ByVal frame As String = Nothing)
        For attempt As Integer = 1 To 40
            Driver.SwitchTo().DefaultContent()
            Driver.Navigate().GoToUrl(Site.BaseUrl & page)
            If frame IsNot Nothing Then Driver.SwitchTo().Frame(frame)
            If Not Driver.PageSource.Contains("to buy the full version") Then Return
        Next
        Throw New InvalidOperationException("The trial notice showed every time.")
    End Sub

    ''' <summary>Does what posts the page back, and waits for the page that answers it.</summary>
    Protected Sub PostBack(ByVal action As Action)
        Driver.ExecuteScript("window.oldPage = true;")
        action()
        WaitFor(Function() CBool(Driver.ExecuteScript("return !window.oldPage && document.readyState == 'complete';")))
    End Sub

    Protected Sub PostBack(ByVal script As String)
        PostBack(Sub() Driver.ExecuteScript(script))
    End Sub

    ''' <summary>Posts the page back again while the menu shows the trial notice.</summary>
    Protected Sub Settle()
        For attempt As Integer = 1 To 40
            If Not Driver.PageSource.Contains("to buy the full version") Then Return
            PostBack("document.forms[0].submit();")
        Next
    End Sub

    Protected Sub Hover(ByVal id As String)
        Hover(Driver.FindElement(By.Id(id)))
    End Sub

    Protected Sub Hover(ByVal element As IWebElement)
        Call New Actions(Driver).MoveToElement(element).Perform()
    End Sub

    ''' <summary>Moves the pointer off the menu, onto the page's heading.</summary>
    Protected Sub Leave()
        Hover(Driver.FindElement(By.TagName("h3")))
    End Sub

    Protected Function Shown(ByVal id As String) As Boolean
        Dim found As ObjectModel.ReadOnlyCollection(Of IWebElement) = Driver.FindElements(By.Id(id))
        Return found.Count > 0 AndAlso found(0).Displayed
    End Function

    Protected Sub WaitFor(ByVal condition As Func(Of Boolean), Optional ByVal seconds As Integer = 5)
        Dim watch As Stopwatch = Stopwatch.StartNew()
        Do Until condition()
            If watch.Elapsed.TotalSeconds > seconds Then Throw New TimeoutException("The page did not get there in time.")
            Threading.Thread.Sleep(50)
        Loop
    End Sub

    ''' <summary>Left, top, right and bottom of an element, in the viewport.</summary>
    Protected Function Box(ByVal id As String) As Double()
        Dim edges As ObjectModel.ReadOnlyCollection(Of Object) = CType(Driver.ExecuteScript("var r = document.getElementById(arguments[0]).getBoundingClientRect(); return [r.left, r.top, r.right, r.bottom];", id), ObjectModel.ReadOnlyCollection(Of Object))
        Return edges.Select(Function(edge) Convert.ToDouble(edge)).ToArray()
    End Function

    Protected Function Attribute(ByVal id As String, ByVal name As String) As String
        Return Driver.FindElement(By.Id(id)).GetAttribute(name)
    End Function

    Protected Shared Sub Near(ByVal expected As Double, ByVal actual As Double)
        Assert.InRange(actual, expected - 1.5, expected + 1.5)
    End Sub
End Class
