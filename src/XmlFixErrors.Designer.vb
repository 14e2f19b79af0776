Partial Class XmlFixErrors
    Inherits System.Windows.Forms.Form

    Private rbFirstLine As System.Windows.Forms.RadioButton
    Private rbSecondLine As System.Windows.Forms.RadioButton
    Private btnOK As System.Windows.Forms.Button
    Private btnCancel As System.Windows.Forms.Button
    Private components As System.ComponentModel.IContainer

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private Sub InitializeComponent()
        Me.rbFirstLine = New System.Windows.Forms.RadioButton()
        Me.rbSecondLine = New System.Windows.Forms.RadioButton()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'rbFirstLine
        '
        Me.rbFirstLine.Location = New System.Drawing.Point(16, 12)
        Me.rbFirstLine.Name = "rbFirstLine"
        Me.rbFirstLine.Size = New System.Drawing.Size(230, 22)
        Me.rbFirstLine.TabIndex = 0
        Me.rbFirstLine.Text = "First error line"
        '
        'rbSecondLine
        '
        Me.rbSecondLine.Location = New System.Drawing.Point(16, 38)
        Me.rbSecondLine.Name = "rbSecondLine"
        Me.rbSecondLine.Size = New System.Drawing.Size(230, 22)
        Me.rbSecondLine.TabIndex = 1
        Me.rbSecondLine.Text = "Second error line"
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(90, 72)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 23)
        Me.btnOK.TabIndex = 2
        Me.btnOK.Text = "Go To"
        Me.btnOK.UseVisualStyleBackColor = True
        AddHandler Me.btnOK.Click, AddressOf Me.btnOK_Click
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(171, 72)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 3
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        AddHandler Me.btnCancel.Click, AddressOf Me.btnCancel_Click
        '
        'XmlFixErrors
        '
        Me.AcceptButton = Me.btnOK
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(258, 107)
        Me.Controls.Add(Me.rbFirstLine)
        Me.Controls.Add(Me.rbSecondLine)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnCancel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "XmlFixErrors"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Go To Error Line"
        AddHandler Me.Load, AddressOf Me.XmlFixErrors_Load
        Me.ResumeLayout(False)

    End Sub

End Class
