Imports System.Collections.Specialized
Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Serves the site by the README's start command (start.sh) on a free loopback port, and ends
''' every process it started.
''' </summary>
Public Class SiteFixture
    Implements IDisposable

    ''' <summary>
    ''' Fetch and BrowserFixture use this agent by default, so pages render the scripted menu.
    ''' SiteTests.DownLevelMenuDrillsDown shows that a current agent gets link markup instead.
    ''' </summary>
    Public Const IeAgent As String = "Mozilla/4.0 (compatible; MSIE 6.0; Windows NT 5.1)"
    ''' <summary>
    ''' This is computed once, when the class is first used, by walking up from the test binaries'
    ''' folder.
    ''' </summary>
    Public Shared ReadOnly RepoRoot As String = FindRepoRoot()
    Public ReadOnly BaseUrl As String
    Public ReadOnly Site As String
    Private ReadOnly _server As Process

    Public Sub New()
        Me.New(Path.Combine(RepoRoot, "001_MenuBuilder", "src"))
    End Sub

    Protected Sub New(ByVal site As String, Optional ByVal app As String = "/BelleviaMenuBuilder")
        Me.Site = site
        ' Port 0 lets the system pick a free port. The listener is stopped straight away so the
        ' server can bind that port.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        BaseUrl = "http://127.0.0.1:" & port & app.TrimEnd("/"c) & "/"
        ' start.sh reads PORT, SITE and APP from its environment. EnvironmentVariables only
        ' applies when UseShellExecute is False.
        Dim info As New ProcessStartInfo("bash", Path.Combine(RepoRoot, "start.sh"))
        info.UseShellExecute = False
        info.EnvironmentVariables("PORT") = port.ToString
        info.EnvironmentVariables("SITE") = site
        info.EnvironmentVariables("APP") = app
        _server = Process.Start(info)
        ' This polls DefaultError.aspx every 500 ms until it answers. The When filter lets the
        ' WebException escape once two minutes have passed or the server has exited, so a failed
        ' start fails the fixture instead of looping forever.
        Dim deadline As DateTime = DateTime.Now.AddMinutes(2)
        Do
            Try
                Using client As New WebClient
                    client.DownloadString(BaseUrl & "DefaultError.aspx")
                End Using
                Exit Do
            Catch ex As WebException When DateTime.Now < deadline AndAlso Not _server.HasExited
                Threading.Thread.Sleep(500)
            End Try
        Loop
    End Sub

    ''' <summary>
    ''' This walks up parent folders until one holds start.sh. TrimEnd drops a trailing separator so
    ''' GetDirectoryName returns the parent, not the same folder. If no folder up to the root has
    ''' the file, folder becomes Nothing and Path.Combine throws.
    ''' </summary>
    Private Shared Function FindRepoRoot() As String
        Dim folder As String = AppDomain.CurrentDomain.BaseDirectory
        Do Until File.Exists(Path.Combine(folder, "start.sh"))
            folder = Path.GetDirectoryName(folder.TrimEnd(Path.DirectorySeparatorChar))
        Loop
        Return folder
    End Function

    ''' <summary>
    ''' The page (posted with form, if given), asked for again while the menu shows the trial
    ''' notice in its place.
    ''' </summary>
    Public Function Fetch(ByVal page As String, Optional ByVal form As NameValueCollection = Nothing, Optional ByVal userAgent As String = IeAgent) As String
        ' Each of up to 40 tries uses a fresh WebClient. A page that shows the trial notice is
        ' asked for again, and 40 notices in a row throw.
        For attempt As Integer = 1 To 40
            Using client As New WebClient
                ' UTF-8 is used both by DownloadString and to decode the bytes that UploadValues
                ' returns.
                client.Encoding = Encoding.UTF8
                client.Headers(HttpRequestHeader.UserAgent) = userAgent
                Dim html As String
                If form Is Nothing Then
                    html = client.DownloadString(BaseUrl & page)
                Else
                    html = Encoding.UTF8.GetString(client.UploadValues(BaseUrl & page, form))
                End If
                If Not html.Contains("to buy the full version") Then Return html
            End Using
        Next
        Throw New InvalidOperationException("The trial notice showed every time.")
    End Function

    ''' <summary>Posts the page back with its hidden fields and the given ones.</summary>
    Public Function PostBack(ByVal page As String, ByVal ParamArray fields As String()) As String
        Dim form As New NameValueCollection
        ' The pattern only matches hidden inputs written with type, name, id and value in that
        ' order. Each value is HTML-decoded so that it is posted back as the page held it.
        For Each hidden As Match In Regex.Matches(Fetch(page), "<input type=""hidden"" name=""([^""]*)"" id=""[^""]*"" value=""([^""]*)""")
            form(hidden.Groups(1).Value) = WebUtility.HtmlDecode(hidden.Groups(2).Value)
        Next
        ' fields alternate name and value: ("a", "1", "b", "2") sets a=1 and b=2, and a given name
        ' overrides a hidden field of the same name. An odd count throws on the last index.
        For i As Integer = 0 To fields.Length - 1 Step 2
            form(fields(i)) = fields(i + 1)
        Next
        Return Fetch(page, form)
    End Function

    ''' <summary>
    ''' This sends SIGTERM through kill to the process that ran start.sh, then waits up to 30
    ''' seconds for it to end.
    ''' </summary>
    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        If Not _server.HasExited Then
            Process.Start("kill", "-TERM " & _server.Id).WaitForExit()
            _server.WaitForExit(30000)
        End If
    End Sub
End Class

''' <summary>
''' Serves a temporary copy of the site with the test pages and menu files of tests/Pages, and this
''' assembly in its bin for their page classes.
''' </summary>
Public Class TempSiteFixture
    Inherits SiteFixture

    Public Sub New()
        MyBase.New(CopySite())
    End Sub

    Protected Sub New(ByVal app As String)
        MyBase.New(CopySite(), app)
    End Sub

    Private Shared Function CopySite() As String
        ' A Guid-named folder under the temp path keeps each fixture's copy apart.
        Dim target As String = Path.Combine(Path.GetTempPath(), "BelleviaSite" & Guid.NewGuid().ToString("N"))
        ' WaitForExit makes sure cp has finished copying before the test pages are added on top of
        ' the copy.
        Process.Start("cp", "-r """ & Path.Combine(RepoRoot, "001_MenuBuilder", "src") & """ """ & target & """").WaitForExit()
        For Each page As String In Directory.GetFiles(Path.Combine(RepoRoot, "tests", "Pages"))
            File.Copy(page, Path.Combine(target, Path.GetFileName(page)))
        Next
        ' The test assembly goes into bin so that test pages can use page classes such as
        ' SessionUserPage.
        File.Copy(GetType(TempSiteFixture).Assembly.Location, Path.Combine(target, "bin", "MenuTests.dll"))
        Return target
    End Function

    Public Overrides Sub Dispose()
        MyBase.Dispose()
        ' The server is stopped first, by the base class, and only then is the copy deleted.
        Directory.Delete(Site, True)
    End Sub
End Class

''' <summary>The temporary copy served as the application at the site's root.</summary>
Public Class RootSiteFixture
    Inherits TempSiteFixture

    Public Sub New()
        MyBase.New("/")
    End Sub
End Class

''' <summary>
''' All classes in this collection share one SiteFixture, and so one server. Because the assembly
''' turns off parallelization, collections also run one at a time.
''' </summary>
<CollectionDefinition("Site")>
Public Class SiteCollection
    Implements ICollectionFixture(Of SiteFixture)
End Class

<CollectionDefinition("TempSite")>
Public Class TempSiteCollection
    Implements ICollectionFixture(Of TempSiteFixture)
End Class
