' Hosts a web browser control whose page holds the BrowseText, txtConnStr and txtMenuID inputs. On
' closing, it copies their values into the matching text boxes and then asks the user to confirm.
' It also keeps the browser sized to the form and forces page scrolling after each load.
Partial Public Class MenuBuilder
    Inherits System.Windows.Forms.Form

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    Protected Overrides Sub OnClosing(ByVal e As System.ComponentModel.CancelEventArgs)
        ' If an element is absent, the resulting exception is shown to the user, but the
        ' confirmation prompt below still runs.
        Try

            ' Initialize variables
            txtMenuFile.Text = wb.Document.getElementById("BrowseText").getAttribute("value")
            txtConnStr.Text = wb.Document.getElementById("txtConnStr").getAttribute("value")
            txtMenuID.Text = wb.Document.getElementById("txtMenuID").getAttribute("value")
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try

        ' Button2 makes Cancel the default, so pressing Enter keeps the form open.
        If MessageBox.Show("Please make sure you saved your current menu before closing MenuBuilder." & Environment.NewLine & "         Press OK to continue, or Cancel to stay on the current page.", "Close MenuBuilder", MessageBoxButtons.OKCancel, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) = DialogResult.Cancel Then
            e.Cancel = True
        End If
    End Sub

    Protected Overrides Sub OnResize(ByVal e As System.EventArgs)
        MyBase.OnResize(e)
        ' The form's Width and Height include the border and title bar, hence the fixed 8 and 28
        ' pixel reductions.
        wb.Width = Me.Width - 8
        wb.Height = Me.Height - 28

    End Sub

    Private Sub wb_DocumentComplete(ByVal sender As Object, ByVal e As AxSHDocVw.DWebBrowserEvents2_DocumentCompleteEvent) Handles wb.DocumentComplete
        ' This runs after every document load, so each page gets scrollbars whatever its own style
        ' says.
        wb.Document.body.style.overflow = "scroll"
    End Sub
End Class
