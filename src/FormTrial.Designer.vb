<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormTrial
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
        Me.components = New System.ComponentModel.Container
        Me.btnClose = New System.Windows.Forms.Button
        Me.btnBuy = New System.Windows.Forms.Button
        Me.lblMsg = New System.Windows.Forms.TextBox
        Me.lblHeader = New System.Windows.Forms.Label
        Me.linkEmail = New System.Windows.Forms.LinkLabel
        Me.txtStore = New System.Windows.Forms.TextBox
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.SuspendLayout()
        '
        'btnClose
        '
        Me.btnClose.Location = New System.Drawing.Point(388, 239)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(53, 26)
        Me.btnClose.TabIndex = 1
        Me.btnClose.Text = "Close"
        Me.btnClose.UseVisualStyleBackColor = True
        AddHandler Me.btnClose.Click, AddressOf Me.btnClose_Click
        '
        'btnBuy
        '
        Me.btnBuy.BackColor = System.Drawing.Color.PaleGreen
        Me.btnBuy.Location = New System.Drawing.Point(6, 181)
        Me.btnBuy.Name = "btnBuy"
        Me.btnBuy.Size = New System.Drawing.Size(110, 26)
        Me.btnBuy.TabIndex = 2
        Me.btnBuy.Text = "Go to online store"
        Me.ToolTip1.SetToolTip(Me.btnBuy, "www.vendor.example")
        Me.btnBuy.UseVisualStyleBackColor = False
        AddHandler Me.btnBuy.Click, AddressOf Me.btnBuy_click
        '
        'lblMsg
        '
        Me.lblMsg.BackColor = System.Drawing.Color.Gainsboro
        Me.lblMsg.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.lblMsg.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblMsg.ForeColor = System.Drawing.Color.Black
        Me.lblMsg.Location = New System.Drawing.Point(5, 39)
        Me.lblMsg.Multiline = True
        Me.lblMsg.Name = "lblMsg"
        Me.lblMsg.ReadOnly = True
        Me.lblMsg.Size = New System.Drawing.Size(449, 138)
        Me.lblMsg.TabIndex = 3
        Me.lblMsg.Text = "-"
        '
        'lblHeader
        '
        Me.lblHeader.AutoSize = True
        Me.lblHeader.Location = New System.Drawing.Point(141, 12)
        Me.lblHeader.Name = "lblHeader"
        Me.lblHeader.Size = New System.Drawing.Size(146, 13)
        Me.lblHeader.TabIndex = 4
        Me.lblHeader.Text = "Thank you for using TalteNex"
        '
        'linkEmail
        '
        Me.linkEmail.AutoSize = True
        Me.linkEmail.Location = New System.Drawing.Point(7, 243)
        Me.linkEmail.Name = "linkEmail"
        Me.linkEmail.Size = New System.Drawing.Size(154, 13)
        Me.linkEmail.TabIndex = 14
        Me.linkEmail.TabStop = True
        Me.linkEmail.Text = "support@vendor.example"
        AddHandler Me.linkEmail.LinkClicked, AddressOf Me.linkEmail_LinkClicked
        '
        'txtStore
        '
        Me.txtStore.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtStore.Location = New System.Drawing.Point(127, 184)
        Me.txtStore.Multiline = True
        Me.txtStore.Name = "txtStore"
        Me.txtStore.ReadOnly = True
        Me.txtStore.Size = New System.Drawing.Size(291, 50)
        Me.txtStore.TabIndex = 15
        '
        'FormTrial
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Gainsboro
        Me.ClientSize = New System.Drawing.Size(459, 274)
        Me.ControlBox = False
        Me.Controls.Add(Me.txtStore)
        Me.Controls.Add(Me.linkEmail)
        Me.Controls.Add(Me.lblHeader)
        Me.Controls.Add(Me.lblMsg)
        Me.Controls.Add(Me.btnBuy)
        Me.Controls.Add(Me.btnClose)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Name = "FormTrial"
        AddHandler Me.Load, AddressOf Me.FormTrial_Load
        AddHandler Me.Shown, AddressOf Me.T5_Shown
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Private btnClose As System.Windows.Forms.Button
    Private btnBuy As System.Windows.Forms.Button
    Private lblMsg As System.Windows.Forms.TextBox
    Private lblHeader As System.Windows.Forms.Label
    Private linkEmail As System.Windows.Forms.LinkLabel
    Private txtStore As System.Windows.Forms.TextBox
    Private ToolTip1 As System.Windows.Forms.ToolTip
End Class
