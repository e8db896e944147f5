' Stand-in for Internet Explorer's browser ActiveX wrapper (AxSHDocVw), which no package serves and
' which needs COM and Internet Explorer. It draws nothing: Navigate2 reads the page at the URL as
' text and raises DocumentComplete, and Document answers getElementById(id).getAttribute(name) from
' that text and keeps body.style.overflow.
Imports System.ComponentModel
Imports System.Net
Imports System.Text.RegularExpressions
Imports System.Windows.Forms

Public Class AxWebBrowser
    Inherits Control
    Implements ISupportInitialize

    Private _document As New HtmlTextDocument("")

    Public Event DocumentComplete As DWebBrowserEvents2_DocumentCompleteEventHandler

    Public Property OcxState As AxHost.State

    Public ReadOnly Property Document As Object
        Get
            Return _document
        End Get
    End Property

    Public Sub Navigate2(ByRef URL As Object)
        Using client As New WebClient
            _document = New HtmlTextDocument(client.DownloadString(CStr(URL)))
        End Using
        RaiseEvent DocumentComplete(Me, New DWebBrowserEvents2_DocumentCompleteEvent(URL))
    End Sub

    Public Sub BeginInit() Implements ISupportInitialize.BeginInit
    End Sub

    Public Sub EndInit() Implements ISupportInitialize.EndInit
    End Sub
End Class

Public Delegate Sub DWebBrowserEvents2_DocumentCompleteEventHandler(ByVal sender As Object, ByVal e As DWebBrowserEvents2_DocumentCompleteEvent)

Public Class DWebBrowserEvents2_DocumentCompleteEvent
    Public URL As Object

    Public Sub New(ByVal URL As Object)
        Me.URL = URL
    End Sub
End Class

''' <summary>The page's text, searched for elements by id.</summary>
Public Class HtmlTextDocument
    Private ReadOnly _html As String
    Public ReadOnly body As New HtmlTextElement("<body>")

    Public Sub New(ByVal html As String)
        _html = html
    End Sub

    Public Function getElementById(ByVal id As String) As HtmlTextElement
        Dim tag As Match = Regex.Match(_html, "<\w+[^>]*\bid\s*=\s*[""']?" & Regex.Escape(id) & "[""'\s/>]", RegexOptions.IgnoreCase)
        If Not tag.Success Then Return Nothing
        Return New HtmlTextElement(_html.Substring(tag.Index, _html.IndexOf(">", tag.Index + tag.Length - 1) - tag.Index + 1))
    End Function
End Class

''' <summary>One start tag of the page, with its attributes and a style that keeps what is set.</summary>
Public Class HtmlTextElement
    Private ReadOnly _tag As String
    Public ReadOnly style As New HtmlTextStyle

    Public Sub New(ByVal tag As String)
        _tag = tag
    End Sub

    Public Function getAttribute(ByVal name As String) As String
        Dim attribute As Match = Regex.Match(_tag, "\s" & Regex.Escape(name) & "\s*=\s*(""(?<v>[^""]*)""|'(?<v>[^']*)'|(?<v>[^\s>]+))", RegexOptions.IgnoreCase)
        If Not attribute.Success Then Return Nothing
        Return WebUtility.HtmlDecode(attribute.Groups("v").Value)
    End Function
End Class

Public Class HtmlTextStyle
    Public overflow As String = ""
End Class
