<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormExit
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Private Sub InitializeComponent()
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.WebBrowser1 = New System.Windows.Forms.WebBrowser()
        Me.label4 = New System.Windows.Forms.Label()
        Me.linkEmail = New System.Windows.Forms.LinkLabel()
        Me.label3 = New System.Windows.Forms.Label()
        Me.btnContact = New System.Windows.Forms.Button()
        Me.label1 = New System.Windows.Forms.Label()
        Me.btnBuy = New System.Windows.Forms.Button()
        Me.btnClose = New System.Windows.Forms.Button()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.SuspendLayout()
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer1.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer1.Name = "splitContainer1"
        Me.SplitContainer1.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.WebBrowser1)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.label4)
        Me.SplitContainer1.Panel2.Controls.Add(Me.linkEmail)
        Me.SplitContainer1.Panel2.Controls.Add(Me.label3)
        Me.SplitContainer1.Panel2.Controls.Add(Me.btnContact)
        Me.SplitContainer1.Panel2.Controls.Add(Me.label1)
        Me.SplitContainer1.Panel2.Controls.Add(Me.btnBuy)
        Me.SplitContainer1.Panel2.Controls.Add(Me.btnClose)
        Me.SplitContainer1.Size = New System.Drawing.Size(534, 386)
        Me.SplitContainer1.SplitterDistance = 198
        Me.SplitContainer1.TabIndex = 0
        '
        'WebBrowser1
        '
        Me.WebBrowser1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.WebBrowser1.Location = New System.Drawing.Point(0, 0)
        Me.WebBrowser1.MinimumSize = New System.Drawing.Size(20, 20)
        Me.WebBrowser1.Name = "webBrowser1"
        Me.WebBrowser1.ScrollBarsEnabled = False
        Me.WebBrowser1.Size = New System.Drawing.Size(534, 198)
        Me.WebBrowser1.TabIndex = 0
        '
        'label4
        '
        Me.label4.AutoSize = True
        Me.label4.Location = New System.Drawing.Point(28, 98)
        Me.label4.Name = "label4"
        Me.label4.Size = New System.Drawing.Size(128, 13)
        Me.label4.TabIndex = 16
        Me.label4.Text = "Call us at 1-800-555-0101"
        '
        'linkEmail
        '
        Me.linkEmail.AutoSize = True
        Me.linkEmail.Location = New System.Drawing.Point(28, 70)
        Me.linkEmail.Name = "linkEmail"
        Me.linkEmail.Size = New System.Drawing.Size(91, 13)
        Me.linkEmail.TabIndex = 15
        Me.linkEmail.TabStop = True
        Me.linkEmail.Text = "Send us an e-mail"
        AddHandler Me.linkEmail.LinkClicked, AddressOf Me.linkEmail_LinkClicked
        '
        'label3
        '
        Me.label3.AutoSize = True
        Me.label3.Location = New System.Drawing.Point(26, 5)
        Me.label3.Name = "label3"
        Me.label3.Size = New System.Drawing.Size(226, 13)
        Me.label3.TabIndex = 9
        Me.label3.Text = "We welcome your comments and suggestions."
        '
        'btnContact
        '
        Me.btnContact.BackColor = System.Drawing.Color.SkyBlue
        Me.btnContact.Location = New System.Drawing.Point(26, 30)
        Me.btnContact.Name = "btnContact"
        Me.btnContact.Size = New System.Drawing.Size(196, 26)
        Me.btnContact.TabIndex = 7
        Me.btnContact.Text = "Our website trial feedback form"
        Me.btnContact.TextAlign = System.Drawing.ContentAlignment.TopLeft
        Me.btnContact.UseVisualStyleBackColor = False
        AddHandler Me.btnContact.Click, AddressOf Me.btnContact_Click
        '
        'label1
        '
        Me.label1.AutoSize = True
        Me.label1.Location = New System.Drawing.Point(139, 133)
        Me.label1.Name = "label1"
        Me.label1.Size = New System.Drawing.Size(197, 13)
        Me.label1.TabIndex = 6
        Me.label1.Text = "Purchase today to unlock the full power."
        '
        'btnBuy
        '
        Me.btnBuy.BackColor = System.Drawing.Color.PaleGreen
        Me.btnBuy.Location = New System.Drawing.Point(26, 127)
        Me.btnBuy.Name = "btnBuy"
        Me.btnBuy.Size = New System.Drawing.Size(110, 26)
        Me.btnBuy.TabIndex = 5
        Me.btnBuy.Text = "Visit our online store"
        Me.btnBuy.UseVisualStyleBackColor = False
        AddHandler Me.btnBuy.Click, AddressOf Me.btnBuy_Click
        '
        'btnClose
        '
        Me.btnClose.Location = New System.Drawing.Point(464, 127)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(67, 19)
        Me.btnClose.TabIndex = 0
        Me.btnClose.Text = "Close"
        Me.btnClose.UseVisualStyleBackColor = True
        AddHandler Me.btnClose.Click, AddressOf Me.BtnClose_Click
        '
        'FormExit
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(534, 386)
        Me.ControlBox = False
        Me.Controls.Add(Me.SplitContainer1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow
        Me.MaximumSize = New System.Drawing.Size(550, 402)
        Me.MinimumSize = New System.Drawing.Size(550, 402)
        Me.Name = "FormExit"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        AddHandler Me.Load, AddressOf Me.FormExit_Load
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        Me.SplitContainer1.Panel2.PerformLayout()
        Me.SplitContainer1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Private SplitContainer1 As System.Windows.Forms.SplitContainer
    Private btnClose As System.Windows.Forms.Button
    Private WebBrowser1 As System.Windows.Forms.WebBrowser
    Private btnBuy As System.Windows.Forms.Button
    Private label1 As System.Windows.Forms.Label
    Private btnContact As System.Windows.Forms.Button
    Private label3 As System.Windows.Forms.Label
    Private linkEmail As System.Windows.Forms.LinkLabel
    Private label4 As System.Windows.Forms.Label
End Class
