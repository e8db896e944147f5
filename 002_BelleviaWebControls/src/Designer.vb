' Adds a design-time verb to the UltimateMenu control that opens a MenuBuilder dialog hosting a
' browser, then copies the dialog's results back onto the control. The designer finds the running
' Visual Studio instance through COM. It uses the active document and the solution's projects to
' turn relative or application-rooted MenuSource values into disk paths and to build the
' stylesheet URL. It passes these, with the database settings, to the builder page as query
' parameters. Changed properties are reported through RaiseComponentChanged so the designer host
' records them.
Imports System
Imports System.IO
Imports System.Web.UI
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Web.UI.Design
Imports System.Windows.Forms
Imports EnvDTE
Imports System.Runtime.InteropServices

Public Class MenuClickEventArgs
    Inherits System.EventArgs
    Public PostBackValue As String
    Public Sub New(ByVal PostBackValue As String)
        Me.PostBackValue = PostBackValue
    End Sub
End Class

Public Class UltimateMenuDesigner
    Inherits ControlDesigner

    Private m_Verbs As DesignerVerbCollection

    ''' <summary>
    ''' The collection is built on first access and then reused, so the single verb is added only
    ''' once; the ampersand makes "u" its access key.
    ''' </summary>
    Public Overrides ReadOnly Property Verbs() As System.ComponentModel.Design.DesignerVerbCollection
        Get
            If m_Verbs Is Nothing Then
                ' Create an instance of the collection
                m_Verbs = New DesignerVerbCollection
                ' Add a verb that accesses the run-time util from the design-time
                m_Verbs.Add(New DesignerVerb("Bellevia MenuB&uilder...", AddressOf Me.OnMenuBuilderSelected))
            End If

            ' Return the collection
            Return m_Verbs
        End Get
    End Property

    ''' <summary>
    ''' Resolves the menu file path, launches the builder page modally, then applies whatever file,
    ''' connection string and menu ID the dialog's text boxes hold when it closes.
    ''' </summary>
    Private Sub OnMenuBuilderSelected(ByVal sender As Object, ByVal args As EventArgs)
        Dim uc As UltimateMenu
        Dim ub As New MenuBuilder
        Dim prop As PropertyDescriptor
        Dim MenuSource, DatabaseConnStr, DatabaseMenuID As String
        Try
            uc = CType(Me.Component, UltimateMenu)

            'construct the code behind class name
            Dim MyApp As EnvDTE.DTE = CType(Marshal.GetActiveObject("VisualStudio.DTE"), EnvDTE.DTE)
            Dim MyDocName As String = Me.GetDocumentName(MyApp)
            ' For a document "Default.aspx" and control ID "Menu1" this gives "Default_Menu1", the
            ' base name of the default XML and CSS files.
            Dim MyMenuName As String = MyDocName & "_" & uc.ID

            MenuSource = uc.MenuSource
            DatabaseConnStr = uc.DatabaseConnStr
            DatabaseMenuID = uc.DatabaseMenuID

            ' With no file and an incomplete database setting, the control falls back to a default
            ' file such as "Default_Menu1.xml" beside the page.
            If MenuSource = "" And (DatabaseConnStr = "" Or DatabaseMenuID = "") Then 'if no menusource AND database menu name/id defined
                MenuSource = MyMenuName & ".xml"
                uc.MenuSource = MenuSource
            End If

            MenuSource = MenuSource.Replace("file:///", "")
            MenuSource = MenuSource.Replace("file://", "")
            ' Values already containing a backslash are taken as disk paths and passed on
            ' unchanged.
            If MenuSource <> "" AndAlso MenuSource.IndexOf("\") < 0 Then 'must be specified without leading slashes
                Dim Beginning As String = MenuSource.Substring(0, 1)
                If Beginning = "/" Then
                    ' Only a warning is shown here; the value is still sent to the builder as
                    ' written.
                    MessageBox.Show("MenuSource cannot start with [/] to point to the IIS root at design-time since the application is not running under IIS yet. Instead you can use [~/] to point to the application root.")
                ElseIf Beginning = "~" Then
                    ' For "~/menus/m.xml" and project "C:\Web\Site\Site.vbproj" this yields
                    ' "C:\Web\Site\menus\m.xml".
                    Dim ProjectFullName As String = Me.GetProjectFullName(MyApp)
                    Dim MyLast As Integer = ProjectFullName.LastIndexOf("\")
                    MenuSource = MenuSource.Replace("~", "")
                    MenuSource = MenuSource.Replace("/", "\")
                    MenuSource = ProjectFullName.Substring(0, MyLast) & MenuSource
                Else 'try to solve relative to current aspx page
                    ' Any other value is appended straight onto the active document's folder path.
                    MenuSource = MenuSource.Replace("/", "\")
                    MenuSource = MyApp.ActiveDocument.Path & MenuSource
                End If
            End If

            Dim QueryParams As String
            ' A stylesheet path is only requested when the control uses its default file;
            ' otherwise the builder receives "null".
            If (uc.MenuSource = "" Or uc.MenuSource = MyMenuName & ".xml") Then
                QueryParams = "?cssFile=" & Me.GetCurrentAbsPath(MyApp) & MyMenuName & ".css"
            Else
                QueryParams = "?cssFile=null"
            End If
            If MenuSource <> "" Then
                QueryParams &= "&menuFile=" & MenuSource
            End If
            If DatabaseConnStr <> "" Then
                QueryParams &= "&dbConnStr=" & DatabaseConnStr
            End If
            If DatabaseMenuID <> "" Then
                QueryParams &= "&dbMenuID=" & DatabaseMenuID
            End If

            ' Sizes the browser to fill the dialog, leaving room for its border and title bar.
            ub.wb.Width = ub.Width - 8
            ub.wb.Height = ub.Height - 28
            ub.wb.Navigate2(uc.MenuBuilder & QueryParams)
            ub.ShowDialog()

            'get the collection of properties of the control
            Dim props As PropertyDescriptorCollection = TypeDescriptor.GetProperties(uc)

            'if the file returned from MenuBuilder is a valid file and exists then it's a proper file
            If File.Exists(ub.txtMenuFile.Text) Then
                ' The builder's file wins when it differs and is non-empty; otherwise the
                ' control's current value is kept.
                If MenuSource <> ub.txtMenuFile.Text And ub.txtMenuFile.Text <> "" Then
                    MenuSource = ub.txtMenuFile.Text
                Else
                    MenuSource = uc.MenuSource
                End If
                uc.MenuSource = MenuSource
                prop = props.Find("MenuSource", False)
                ' The old value reported is always the empty string.
                MyBase.RaiseComponentChanged(prop, "", MenuSource)
            Else
                uc.MenuSource = ""
            End If

            'set the DatabaseConnStr properly according to what the user returned
            If ub.txtConnStr.Text <> "" Then
                ' An empty result leaves the existing connection string, and below the menu ID,
                ' untouched.
                uc.DatabaseConnStr = ub.txtConnStr.Text
                prop = props.Find("DatabaseConnStr", False)
                MyBase.RaiseComponentChanged(prop, "", ub.txtConnStr.Text)
            End If

            'set the DatabaseMenuID properly according to what the user returned
            If ub.txtMenuID.Text <> "" Then
                uc.DatabaseMenuID = ub.txtMenuID.Text
                prop = props.Find("DatabaseMenuID", False)
                MyBase.RaiseComponentChanged(prop, "", ub.txtMenuID.Text)
            End If
        Catch ex As Exception
            ' Any failure, including no running Visual Studio instance, is shown to the user
            ' rather than passed to the designer host.
            MessageBox.Show(ex.Message, "Bellevia MenuBuilder")
        End Try
    End Sub

    ''' <summary>
    ''' Strips the folder above the project's folder from the document path. For project
    ''' "C:\Web\Site\Site.vbproj" and document folder "C:\Web\Site\pages\" the result is
    ''' "/Site/pages/".
    ''' </summary>
    Private Function GetCurrentAbsPath(ByVal DTE As EnvDTE.DTE) As String
        Dim intSlash As Integer
        Dim intCommonSlash As Integer
        Dim documentPath, urlPath, commonPath As String

        Dim projectFullName As String = Me.GetProjectFullName(DTE)
        intSlash = projectFullName.LastIndexOf("\")

        intCommonSlash = projectFullName.LastIndexOf("\", intSlash - 1)
        commonPath = projectFullName.Substring(0, intCommonSlash)
        documentPath = DTE.ActiveDocument.Path
        urlPath = documentPath.Substring(commonPath.Length)
        ' convert windows style path to url style path. 
        urlPath = urlPath.Replace("\", "/")
        Return urlPath
    End Function

    ''' <summary>
    ''' Returns the first project whose parent-of-folder path occurs in the document path. When none
    ''' matches, the loop leaves the last project's name, or Nothing for an empty solution.
    ''' </summary>
    Private Function GetProjectFullName(ByVal DTE As EnvDTE.DTE) As String
        Dim CurrentDocumentPath As String = DTE.ActiveDocument.Path
        Dim AProjects As Projects
        Dim Project As Project
        Dim ProjectFullName As String
        AProjects = DTE.Solution.Projects
        For Each Project In AProjects
            ProjectFullName = Project.FullName
            Dim intCurrSlash As Integer = ProjectFullName.LastIndexOf("\")

            'now, elliminate the common part of the paths, don't need to change that
            Dim intCommonSlash As Integer = (ProjectFullName.LastIndexOf("\", intCurrSlash - 1))
            Dim strCommonPath As String = ProjectFullName.Substring(0, intCommonSlash)
            If CurrentDocumentPath.IndexOf(strCommonPath) > -1 Then
                Exit For
            End If
        Next
        Return ProjectFullName
    End Function

    Private Function GetDocumentName(ByVal DTE As EnvDTE.DTE) As String
        Dim MyDocName As String = DTE.ActiveDocument.Name
        Dim MyCodeDot As Integer = MyDocName.IndexOf(".")
        ' "Default.aspx" gives "Default". A name without a dot makes Substring throw, and the
        ' caller's Try reports it.
        Return MyDocName.Substring(0, MyCodeDot)
    End Function

End Class
