Partial Public Class MenuBuilder
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Friend WithEvents wb As AxSHDocVw.AxWebBrowser
    Friend WithEvents txtMenuFile As System.Windows.Forms.TextBox
    Friend WithEvents txtConnStr As System.Windows.Forms.TextBox
    Friend WithEvents txtMenuID As System.Windows.Forms.TextBox
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(MenuBuilder))
        Me.wb = New AxSHDocVw.AxWebBrowser
        Me.txtMenuFile = New System.Windows.Forms.TextBox
        Me.txtConnStr = New System.Windows.Forms.TextBox
        Me.txtMenuID = New System.Windows.Forms.TextBox
        CType(Me.wb, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'wb
        '
        Me.wb.Enabled = True
        Me.wb.OcxState = CType(resources.GetObject("wb.OcxState"), System.Windows.Forms.AxHost.State)
        Me.wb.Size = New System.Drawing.Size(324, 166)
        Me.wb.TabIndex = 0
        '
        'txtMenuFile
        '
        Me.txtMenuFile.Location = New System.Drawing.Point(24, 184)
        Me.txtMenuFile.Name = "txtMenuFile"
        Me.txtMenuFile.TabIndex = 1
        Me.txtMenuFile.Text = ""
        Me.txtMenuFile.Visible = False
        '
        'txtConnStr
        '
        Me.txtConnStr.Location = New System.Drawing.Point(24, 216)
        Me.txtConnStr.Name = "txtConnStr"
        Me.txtConnStr.TabIndex = 2
        Me.txtConnStr.Text = ""
        Me.txtConnStr.Visible = False
        '
        'txtMenuID
        '
        Me.txtMenuID.Location = New System.Drawing.Point(24, 248)
        Me.txtMenuID.Name = "txtMenuID"
        Me.txtMenuID.TabIndex = 3
        Me.txtMenuID.Text = ""
        Me.txtMenuID.Visible = False
        '
        'MenuBuilder
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(336, 317)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.txtMenuID, Me.txtConnStr, Me.txtMenuFile, Me.wb})
        Me.MinimizeBox = False
        Me.Name = "MenuBuilder"
        Me.Text = "Bellevia MenuBuilder"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        CType(Me.wb, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

End Class
