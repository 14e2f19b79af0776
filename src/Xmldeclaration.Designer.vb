Partial Class Xmldeclaration
    Inherits System.Windows.Forms.Form

    Private lblVersion As System.Windows.Forms.Label
    Private lblEncoding As System.Windows.Forms.Label
    Private lblStandalone As System.Windows.Forms.Label
    Private cboVersion As System.Windows.Forms.ComboBox
    Private cboEncoding As System.Windows.Forms.ComboBox
    Private cboStandalone As System.Windows.Forms.ComboBox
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
        Me.lblVersion = New System.Windows.Forms.Label()
        Me.lblEncoding = New System.Windows.Forms.Label()
        Me.lblStandalone = New System.Windows.Forms.Label()
        Me.cboVersion = New System.Windows.Forms.ComboBox()
        Me.cboEncoding = New System.Windows.Forms.ComboBox()
        Me.cboStandalone = New System.Windows.Forms.ComboBox()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'lblVersion
        '
        Me.lblVersion.Location = New System.Drawing.Point(12, 15)
        Me.lblVersion.Name = "lblVersion"
        Me.lblVersion.Size = New System.Drawing.Size(80, 18)
        Me.lblVersion.TabIndex = 0
        Me.lblVersion.Text = "Version:"
        '
        'cboVersion
        '
        Me.cboVersion.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboVersion.Items.AddRange(New Object() {"1.0", "1.1"})
        Me.cboVersion.Location = New System.Drawing.Point(98, 12)
        Me.cboVersion.Name = "cboVersion"
        Me.cboVersion.Size = New System.Drawing.Size(150, 21)
        Me.cboVersion.TabIndex = 1
        '
        'lblEncoding
        '
        Me.lblEncoding.Location = New System.Drawing.Point(12, 42)
        Me.lblEncoding.Name = "lblEncoding"
        Me.lblEncoding.Size = New System.Drawing.Size(80, 18)
        Me.lblEncoding.TabIndex = 2
        Me.lblEncoding.Text = "Encoding:"
        '
        'cboEncoding
        '
        Me.cboEncoding.Items.AddRange(New Object() {"", "UTF-8", "UTF-16", "ISO-8859-1"})
        Me.cboEncoding.Location = New System.Drawing.Point(98, 39)
        Me.cboEncoding.Name = "cboEncoding"
        Me.cboEncoding.Size = New System.Drawing.Size(150, 21)
        Me.cboEncoding.TabIndex = 3
        '
        'lblStandalone
        '
        Me.lblStandalone.Location = New System.Drawing.Point(12, 69)
        Me.lblStandalone.Name = "lblStandalone"
        Me.lblStandalone.Size = New System.Drawing.Size(80, 18)
        Me.lblStandalone.TabIndex = 4
        Me.lblStandalone.Text = "Standalone:"
        '
        'cboStandalone
        '
        Me.cboStandalone.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboStandalone.Items.AddRange(New Object() {"", "yes", "no"})
        Me.cboStandalone.Location = New System.Drawing.Point(98, 66)
        Me.cboStandalone.Name = "cboStandalone"
        Me.cboStandalone.Size = New System.Drawing.Size(150, 21)
        Me.cboStandalone.TabIndex = 5
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(92, 102)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 23)
        Me.btnOK.TabIndex = 6
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        AddHandler Me.btnOK.Click, AddressOf Me.btnOK_Click
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(173, 102)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 7
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        AddHandler Me.btnCancel.Click, AddressOf Me.btnCancel_Click
        '
        'Xmldeclaration
        '
        Me.AcceptButton = Me.btnOK
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(262, 137)
        Me.Controls.Add(Me.lblVersion)
        Me.Controls.Add(Me.cboVersion)
        Me.Controls.Add(Me.lblEncoding)
        Me.Controls.Add(Me.cboEncoding)
        Me.Controls.Add(Me.lblStandalone)
        Me.Controls.Add(Me.cboStandalone)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnCancel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Xmldeclaration"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "XML Declaration"
        AddHandler Me.Load, AddressOf Me.Xmldeclaration_Load
        Me.ResumeLayout(False)

    End Sub

End Class
