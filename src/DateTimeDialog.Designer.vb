Partial Class DateTimeDialog
    Inherits System.Windows.Forms.Form

    Private groupBox1 As System.Windows.Forms.GroupBox
    Private rbDateOnly As System.Windows.Forms.RadioButton
    Private rbTimeOnly As System.Windows.Forms.RadioButton
    Private rbDateAndTime As System.Windows.Forms.RadioButton
    Private rbDateOrTime As System.Windows.Forms.RadioButton
    Private chkRemoveDate As System.Windows.Forms.CheckBox
    Private chkRemoveTime As System.Windows.Forms.CheckBox
    Private btnOK As System.Windows.Forms.Button
    Private btnCancel As System.Windows.Forms.Button
    Private toolTip1 As System.Windows.Forms.ToolTip
    Private components As System.ComponentModel.IContainer

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.groupBox1 = New System.Windows.Forms.GroupBox()
        Me.rbDateOnly = New System.Windows.Forms.RadioButton()
        Me.rbTimeOnly = New System.Windows.Forms.RadioButton()
        Me.rbDateAndTime = New System.Windows.Forms.RadioButton()
        Me.rbDateOrTime = New System.Windows.Forms.RadioButton()
        Me.chkRemoveDate = New System.Windows.Forms.CheckBox()
        Me.chkRemoveTime = New System.Windows.Forms.CheckBox()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.toolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.groupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'groupBox1
        '
        Me.groupBox1.Controls.Add(Me.rbDateOnly)
        Me.groupBox1.Controls.Add(Me.rbTimeOnly)
        Me.groupBox1.Controls.Add(Me.rbDateAndTime)
        Me.groupBox1.Controls.Add(Me.rbDateOrTime)
        Me.groupBox1.Location = New System.Drawing.Point(12, 12)
        Me.groupBox1.Name = "groupBox1"
        Me.groupBox1.Size = New System.Drawing.Size(250, 120)
        Me.groupBox1.TabIndex = 0
        Me.groupBox1.TabStop = False
        Me.groupBox1.Text = "Convert"
        '
        'rbDateOnly
        '
        Me.rbDateOnly.Location = New System.Drawing.Point(12, 19)
        Me.rbDateOnly.Name = "rbDateOnly"
        Me.rbDateOnly.Size = New System.Drawing.Size(230, 22)
        Me.rbDateOnly.TabIndex = 0
        Me.rbDateOnly.Text = "Dates only"
        Me.toolTip1.SetToolTip(Me.rbDateOnly, "Each date, such as 1/31/2020, becomes 2020-01-31.")
        '
        'rbTimeOnly
        '
        Me.rbTimeOnly.Location = New System.Drawing.Point(12, 43)
        Me.rbTimeOnly.Name = "rbTimeOnly"
        Me.rbTimeOnly.Size = New System.Drawing.Size(230, 22)
        Me.rbTimeOnly.TabIndex = 1
        Me.rbTimeOnly.Text = "Times only"
        Me.toolTip1.SetToolTip(Me.rbTimeOnly, "Each time, such as 1:05 pm, becomes 13:05:00.")
        '
        'rbDateAndTime
        '
        Me.rbDateAndTime.Location = New System.Drawing.Point(12, 67)
        Me.rbDateAndTime.Name = "rbDateAndTime"
        Me.rbDateAndTime.Size = New System.Drawing.Size(230, 22)
        Me.rbDateAndTime.TabIndex = 2
        Me.rbDateAndTime.Text = "Dates with a time"
        Me.toolTip1.SetToolTip(Me.rbDateAndTime, "Only a date followed or preceded by its time, such as 1/31/2020 1:05 pm, which becomes 2020-01-31T13:05:00.")
        '
        'rbDateOrTime
        '
        Me.rbDateOrTime.Location = New System.Drawing.Point(12, 91)
        Me.rbDateOrTime.Name = "rbDateOrTime"
        Me.rbDateOrTime.Size = New System.Drawing.Size(230, 22)
        Me.rbDateOrTime.TabIndex = 3
        Me.rbDateOrTime.Text = "Dates, times and dates with a time"
        '
        'chkRemoveDate
        '
        Me.chkRemoveDate.Location = New System.Drawing.Point(24, 140)
        Me.chkRemoveDate.Name = "chkRemoveDate"
        Me.chkRemoveDate.Size = New System.Drawing.Size(238, 22)
        Me.chkRemoveDate.TabIndex = 1
        Me.chkRemoveDate.Text = "Leave out the date"
        Me.toolTip1.SetToolTip(Me.chkRemoveDate, "The converted value keeps only its time part.")
        '
        'chkRemoveTime
        '
        Me.chkRemoveTime.Location = New System.Drawing.Point(24, 164)
        Me.chkRemoveTime.Name = "chkRemoveTime"
        Me.chkRemoveTime.Size = New System.Drawing.Size(238, 22)
        Me.chkRemoveTime.TabIndex = 2
        Me.chkRemoveTime.Text = "Leave out the time"
        Me.toolTip1.SetToolTip(Me.chkRemoveTime, "The converted value keeps only its date part.")
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(106, 198)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 23)
        Me.btnOK.TabIndex = 3
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        AddHandler Me.btnOK.Click, AddressOf Me.btnOK_Click
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(187, 198)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 4
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        AddHandler Me.btnCancel.Click, AddressOf Me.btnCancel_Click
        '
        'DateTimeDialog
        '
        Me.AcceptButton = Me.btnOK
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(274, 233)
        Me.Controls.Add(Me.groupBox1)
        Me.Controls.Add(Me.chkRemoveDate)
        Me.Controls.Add(Me.chkRemoveTime)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnCancel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "DateTimeDialog"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Convert DateTime"
        AddHandler Me.Load, AddressOf Me.DateTimeDialog_Load
        Me.groupBox1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
