Partial Class RegForm
	Inherits System.Windows.Forms.Form

	'Form overrides dispose to clean up the component list.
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
        Me.btnOK = New System.Windows.Forms.Button
        Me.txtRegCode = New System.Windows.Forms.MaskedTextBox
        Me.btnCancel = New System.Windows.Forms.Button
        Me.txtMsg = New System.Windows.Forms.TextBox
        Me.label1 = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'btnOK
        '
        Me.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnOK.Location = New System.Drawing.Point(343, 136)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(64, 26)
        Me.btnOK.TabIndex = 0
        Me.btnOK.Text = "Submit"
        Me.btnOK.UseVisualStyleBackColor = True
        AddHandler Me.btnOK.Click, AddressOf Me.btnOK_Click
        '
        'txtRegCode
        '
        Me.txtRegCode.Location = New System.Drawing.Point(82, 12)
        Me.txtRegCode.Name = "txtRegCode"
        Me.txtRegCode.PromptChar = Global.Microsoft.VisualBasic.ChrW(32)
        Me.txtRegCode.Size = New System.Drawing.Size(425, 20)
        Me.txtRegCode.TabIndex = 3
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(441, 135)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(64, 26)
        Me.btnCancel.TabIndex = 4
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        AddHandler Me.btnCancel.Click, AddressOf Me.btnCancel_Click
        '
        'txtMsg
        '
        Me.txtMsg.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtMsg.Location = New System.Drawing.Point(53, 43)
        Me.txtMsg.Multiline = True
        Me.txtMsg.Name = "txtMsg"
        Me.txtMsg.ReadOnly = True
        Me.txtMsg.Size = New System.Drawing.Size(452, 79)
        Me.txtMsg.TabIndex = 5
        '
        'label1
        '
        Me.label1.AutoSize = True
        Me.label1.Location = New System.Drawing.Point(50, 16)
        Me.label1.Name = "label1"
        Me.label1.Size = New System.Drawing.Size(28, 13)
        Me.label1.TabIndex = 6
        Me.label1.Text = "Key:"
        '
        'RegForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(569, 175)
        Me.ControlBox = False
        Me.Controls.Add(Me.label1)
        Me.Controls.Add(Me.txtMsg)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.txtRegCode)
        Me.Controls.Add(Me.btnOK)
        Me.Name = "RegForm"
        Me.Text = "RegForm"
        AddHandler Me.Load, AddressOf Me.RegForm_Load
        AddHandler Me.Shown, AddressOf Me.RegForm_Shown
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Private btnOK As System.Windows.Forms.Button
    Private txtRegCode As System.Windows.Forms.MaskedTextBox
    Private btnCancel As System.Windows.Forms.Button
    Private txtMsg As System.Windows.Forms.TextBox
    Private label1 As System.Windows.Forms.Label
End Class
