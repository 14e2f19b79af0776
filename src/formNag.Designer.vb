Imports System.ComponentModel

Partial Class FormNag
    Inherits System.Windows.Forms.Form

    Private components As System.ComponentModel.IContainer = Nothing
    Private WithEvents webBrowser1 As System.Windows.Forms.WebBrowser
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If components IsNot Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub


    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = _
            New System.ComponentModel.ComponentResourceManager(GetType(FormNag))
        Me.webBrowser1 = New System.Windows.Forms.WebBrowser
        Me.SuspendLayout()
        '
        'webBrowser1
        '
        Me.webBrowser1.AllowNavigation = False
        Me.webBrowser1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.webBrowser1.IsWebBrowserContextMenuEnabled = False
        Me.webBrowser1.Location = New System.Drawing.Point(0, 0)
        Me.webBrowser1.MaximumSize = New System.Drawing.Size(536, 353)
        Me.webBrowser1.MinimumSize = New System.Drawing.Size(536, 353)
        Me.webBrowser1.Name = "webBrowser1"
        Me.webBrowser1.ScriptErrorsSuppressed = True
        Me.webBrowser1.ScrollBarsEnabled = False
        Me.webBrowser1.Size = New System.Drawing.Size(536, 353)
        Me.webBrowser1.TabIndex = 1
        Me.webBrowser1.WebBrowserShortcutsEnabled = False
        '
        'FormNag
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(536, 353)
        Me.ControlBox = False
        Me.Controls.Add(Me.webBrowser1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximumSize = New System.Drawing.Size(552, 369)
        Me.MinimumSize = New System.Drawing.Size(552, 369)
        Me.Name = "FormNag"
        Me.ResumeLayout(False)

    End Sub
End Class
