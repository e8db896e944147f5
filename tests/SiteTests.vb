Imports System.Net

<Collection("Site")>
Public Class SiteTests
    Private ReadOnly _site As SiteFixture

    Public Sub New(ByVal site As SiteFixture)
        _site = site
    End Sub

    <Fact>
    Public Sub MissingPageEndsOnErrorPage()
        Dim request As HttpWebRequest = CType(WebRequest.Create(_site.BaseUrl & "NoSuchPage.aspx"), HttpWebRequest)
        Using response As WebResponse = request.GetResponse()
            Assert.EndsWith("/BelleviaMenuBuilder/DefaultError.aspx", response.ResponseUri.AbsolutePath)
        End Using
    End Sub
End Class
