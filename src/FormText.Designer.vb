Partial Class FormText
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FormText))
        Me.splitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.txtText = New System.Windows.Forms.RichTextBox()
        Me.panelGroup = New System.Windows.Forms.Panel()
        Me.chkWrap = New System.Windows.Forms.CheckBox()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnClose = New System.Windows.Forms.Button()
        Me.splitContainer1.Panel1.SuspendLayout()
        Me.splitContainer1.Panel2.SuspendLayout()
        Me.splitContainer1.SuspendLayout()
        Me.panelGroup.SuspendLayout()
        Me.SuspendLayout()
        '
        'splitContainer1
        '
        Me.splitContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.splitContainer1.FixedPanel = System.Windows.Forms.FixedPanel.Panel2
        Me.splitContainer1.IsSplitterFixed = True
        Me.splitContainer1.Location = New System.Drawing.Point(0, 0)
        Me.splitContainer1.Name = "splitContainer1"
        Me.splitContainer1.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'splitContainer1.Panel1
        '
        Me.splitContainer1.Panel1.Controls.Add(Me.txtText)
        '
        'splitContainer1.Panel2
        '
        Me.splitContainer1.Panel2.Controls.Add(Me.panelGroup)
        Me.splitContainer1.Size = New System.Drawing.Size(629, 216)
        Me.splitContainer1.SplitterDistance = 169
        Me.splitContainer1.TabIndex = 0
        '
        'txtText
        '
        Me.txtText.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtText.Font = New System.Drawing.Font("Courier New", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtText.Location = New System.Drawing.Point(0, 0)
        Me.txtText.Name = "txtText"
        Me.txtText.Size = New System.Drawing.Size(629, 169)
        Me.txtText.TabIndex = 0
        Me.txtText.Text = ""
        AddHandler Me.txtText.TextChanged, AddressOf Me.txtText_TextChanged
        '
        'panelGroup
        '
        Me.panelGroup.Controls.Add(Me.chkWrap)
        Me.panelGroup.Controls.Add(Me.btnCancel)
        Me.panelGroup.Controls.Add(Me.btnClose)
        Me.panelGroup.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.panelGroup.Location = New System.Drawing.Point(0, 5)
        Me.panelGroup.Name = "panelGroup"
        Me.panelGroup.Size = New System.Drawing.Size(629, 38)
        Me.panelGroup.TabIndex = 0
        '
        'chkWrap
        '
        Me.chkWrap.AutoSize = True
        Me.chkWrap.Checked = True
        Me.chkWrap.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkWrap.Location = New System.Drawing.Point(15, 11)
        Me.chkWrap.Name = "chkWrap"
        Me.chkWrap.Size = New System.Drawing.Size(75, 17)
        Me.chkWrap.TabIndex = 10
        Me.chkWrap.Text = "Wordwrap"
        Me.chkWrap.UseVisualStyleBackColor = True
        AddHandler Me.chkWrap.CheckedChanged, AddressOf Me.chkWrap_CheckedChanged
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Abort
        Me.btnCancel.Location = New System.Drawing.Point(483, 7)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(69, 26)
        Me.btnCancel.TabIndex = 9
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        AddHandler Me.btnCancel.Click, AddressOf Me.btnCancel_Click
        '
        'btnClose
        '
        Me.btnClose.DialogResult = System.Windows.Forms.DialogResult.Yes
        Me.btnClose.Location = New System.Drawing.Point(343, 7)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(84, 27)
        Me.btnClose.TabIndex = 8
        Me.btnClose.Text = "Save + Close"
        Me.btnClose.UseVisualStyleBackColor = True
        AddHandler Me.btnClose.Click, AddressOf Me.btnClose_Click
        '
        'FormText
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.LightGray
        Me.ClientSize = New System.Drawing.Size(629, 216)
        Me.ControlBox = False
        Me.Controls.Add(Me.splitContainer1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "FormText"
        Me.Text = "Edit Text"
        AddHandler Load, AddressOf Me.FormText_Load
        AddHandler Shown, AddressOf Me.FormText_Shown
        AddHandler Me.KeyPress, AddressOf Me.NoteEventDispatcher
        Me.splitContainer1.Panel1.ResumeLayout(False)
        Me.splitContainer1.Panel2.ResumeLayout(False)
        Me.splitContainer1.ResumeLayout(False)
        Me.panelGroup.ResumeLayout(False)
        Me.panelGroup.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Private components As System.ComponentModel.IContainer
    Private splitContainer1 As System.Windows.Forms.SplitContainer
    Private panelGroup As System.Windows.Forms.Panel
    Private btnCancel As System.Windows.Forms.Button
    Private btnClose As System.Windows.Forms.Button
    Private chkWrap As System.Windows.Forms.CheckBox
    Private txtText As System.Windows.Forms.RichTextBox
End Class
