Partial Class Intro
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Intro))
        Me.webBrowser1 = New System.Windows.Forms.WebBrowser()
        Me.SuspendLayout()
        '
        'webBrowser1
        '
        Me.webBrowser1.AllowNavigation = False
        Me.webBrowser1.AllowWebBrowserDrop = False
        Me.webBrowser1.CausesValidation = False
        Me.webBrowser1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.webBrowser1.IsWebBrowserContextMenuEnabled = False
        Me.webBrowser1.Location = New System.Drawing.Point(0, 0)
        Me.webBrowser1.MaximumSize = New System.Drawing.Size(559, 407)
        Me.webBrowser1.MinimumSize = New System.Drawing.Size(559, 407)
        Me.webBrowser1.Name = "webBrowser1"
        Me.webBrowser1.ScriptErrorsSuppressed = True
        Me.webBrowser1.ScrollBarsEnabled = False
        Me.webBrowser1.Size = New System.Drawing.Size(559, 407)
        Me.webBrowser1.TabIndex = 2
        Me.webBrowser1.WebBrowserShortcutsEnabled = False
        '
        'Intro
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoValidate = System.Windows.Forms.AutoValidate.Disable
        Me.BackColor = System.Drawing.Color.Gainsboro
        Me.CausesValidation = False
        Me.ClientSize = New System.Drawing.Size(559, 407)
        Me.ControlBox = False
        Me.Controls.Add(Me.webBrowser1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MaximumSize = New System.Drawing.Size(575, 423)
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(575, 423)
        Me.Name = "Intro"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        AddHandler Load, AddressOf Me.Intro_Load
        AddHandler Shown, AddressOf Me.Intro_Shown
        AddHandler FormClosing, AddressOf Me.Intro_FormClosing
        Me.ResumeLayout(False)

    End Sub
    Private components As System.ComponentModel.IContainer
    Private webBrowser1 As System.Windows.Forms.WebBrowser
End Class
