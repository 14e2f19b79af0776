Partial Class ReplaceDlg
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private Sub InitializeComponent()
        Me.btnReplace = New System.Windows.Forms.Button()
        Me.btnReplaceAll = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnFindNext = New System.Windows.Forms.Button()
        Me.txtReplaceMsg = New System.Windows.Forms.TextBox()
        Me.SuspendLayout()
        '
        'btnReplace
        '
        Me.btnReplace.Location = New System.Drawing.Point(12, 23)
        Me.btnReplace.Name = "btnReplace"
        Me.btnReplace.Size = New System.Drawing.Size(65, 23)
        Me.btnReplace.TabIndex = 1
        Me.btnReplace.TabStop = False
        Me.btnReplace.Text = "Replace"
        Me.btnReplace.UseVisualStyleBackColor = True
        AddHandler Me.btnReplace.Click, AddressOf Me.btnReplace_Click
        '
        'btnReplaceAll
        '
        Me.btnReplaceAll.Location = New System.Drawing.Point(96, 23)
        Me.btnReplaceAll.Name = "btnReplaceAll"
        Me.btnReplaceAll.Size = New System.Drawing.Size(77, 23)
        Me.btnReplaceAll.TabIndex = 2
        Me.btnReplaceAll.TabStop = False
        Me.btnReplaceAll.Text = "Replace All"
        Me.btnReplaceAll.UseVisualStyleBackColor = True
        AddHandler Me.btnReplaceAll.Click, AddressOf Me.btnReplaceAll_Click
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(295, 23)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(65, 23)
        Me.btnCancel.TabIndex = 3
        Me.btnCancel.TabStop = False
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        AddHandler Me.btnCancel.Click, AddressOf Me.btnCancel_Click
        '
        'btnFindNext
        '
        Me.btnFindNext.Location = New System.Drawing.Point(188, 23)
        Me.btnFindNext.Name = "btnFindNext"
        Me.btnFindNext.Size = New System.Drawing.Size(77, 23)
        Me.btnFindNext.TabIndex = 4
        Me.btnFindNext.TabStop = False
        Me.btnFindNext.Text = "Find Next"
        Me.btnFindNext.UseVisualStyleBackColor = True
        AddHandler Me.btnFindNext.Click, AddressOf Me.btnFindNext_Click
        '
        'txtReplaceMsg
        '
        Me.txtReplaceMsg.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtReplaceMsg.Location = New System.Drawing.Point(6, 2)
        Me.txtReplaceMsg.MaxLength = 1000
        Me.txtReplaceMsg.Name = "txtReplaceMsg"
        Me.txtReplaceMsg.ReadOnly = True
        Me.txtReplaceMsg.Size = New System.Drawing.Size(360, 13)
        Me.txtReplaceMsg.TabIndex = 5
        '
        'ReplaceDlg
        '
        Me.AcceptButton = Me.btnReplace
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(378, 56)
        Me.Controls.Add(Me.txtReplaceMsg)
        Me.Controls.Add(Me.btnFindNext)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnReplaceAll)
        Me.Controls.Add(Me.btnReplace)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximumSize = New System.Drawing.Size(380, 120)
        Me.MinimumSize = New System.Drawing.Size(380, 58)
        Me.Name = "ReplaceDlg"
        AddHandler Me.Load, AddressOf Me.ReplaceDlg_Load
        AddHandler Me.KeyPress, AddressOf Me.ReplaceEscapeCloseDispatcher
        AddHandler Me.FormClosing, AddressOf Me.ReplaceDlg_FormClosing
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Private components As System.ComponentModel.IContainer
    Private btnReplace As System.Windows.Forms.Button
    Private btnReplaceAll As System.Windows.Forms.Button
    Private btnCancel As System.Windows.Forms.Button
    Private btnFindNext As System.Windows.Forms.Button
    Private txtReplaceMsg As System.Windows.Forms.TextBox
End Class
