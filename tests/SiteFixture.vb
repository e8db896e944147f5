Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Serves the site by the README's start command (start.sh) on a free loopback port, and ends
''' every process it started.
''' </summary>
Public Class SiteFixture
    Implements IDisposable

    Public Shared ReadOnly RepoRoot As String = FindRepoRoot()
    Public ReadOnly BaseUrl As String
    Private ReadOnly _server As Process

    Public Sub New()
        Me.New(Path.Combine(RepoRoot, "001_MenuBuilder", "src"))
    End Sub

    Protected Sub New(ByVal site As String)
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        BaseUrl = "http://127.0.0.1:" & port & "/BelleviaMenuBuilder/"
        Dim info As New ProcessStartInfo("bash", Path.Combine(RepoRoot, "start.sh"))
        info.UseShellExecute = False
        info.EnvironmentVariables("PORT") = port.ToString
        info.EnvironmentVariables("SITE") = site
        _server = Process.Start(info)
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

    Private Shared Function FindRepoRoot() As String
        Dim folder As String = AppDomain.CurrentDomain.BaseDirectory
        Do Until File.Exists(Path.Combine(folder, "start.sh"))
            folder = Path.GetDirectoryName(folder.TrimEnd(Path.DirectorySeparatorChar))
        Loop
        Return folder
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not _server.HasExited Then
            Process.Start("kill", "-TERM " & _server.Id).WaitForExit()
            _server.WaitForExit(30000)
        End If
    End Sub
End Class

<CollectionDefinition("Site")>
Public Class SiteCollection
    Implements ICollectionFixture(Of SiteFixture)
End Class
