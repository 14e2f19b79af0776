<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class XsltDialog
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(XsltDialog))
        Me.label1 = New System.Windows.Forms.Label
        Me.btnXmlfile = New System.Windows.Forms.Button
        Me.txtXmlfile = New System.Windows.Forms.TextBox
        Me.label5 = New System.Windows.Forms.Label
        Me.btnXslfile = New System.Windows.Forms.Button
        Me.txtXslfile = New System.Windows.Forms.TextBox
        Me.label6 = New System.Windows.Forms.Label
        Me.btnOutputfile = New System.Windows.Forms.Button
        Me.txtOutputfile = New System.Windows.Forms.TextBox
        Me.btnOK = New System.Windows.Forms.Button
        Me.btnClose = New System.Windows.Forms.Button
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.label2 = New System.Windows.Forms.Label
        Me.txtProgress = New System.Windows.Forms.TextBox
        Me.txtTrialMsg = New System.Windows.Forms.TextBox
        Me.SuspendLayout()
        '
        'label1
        '
        Me.label1.AutoSize = True
        Me.label1.Location = New System.Drawing.Point(10, 128)
        Me.label1.Name = "label1"
        Me.label1.Size = New System.Drawing.Size(51, 13)
        Me.label1.TabIndex = 45
        Me.label1.Text = "XML File:"
        '
        'btnXmlfile
        '
        Me.btnXmlfile.Location = New System.Drawing.Point(423, 124)
        Me.btnXmlfile.Name = "btnXmlfile"
        Me.btnXmlfile.Size = New System.Drawing.Size(67, 21)
        Me.btnXmlfile.TabIndex = 44
        Me.btnXmlfile.Text = "Browse..."
        Me.btnXmlfile.UseVisualStyleBackColor = True
        AddHandler Me.btnXmlfile.Click, AddressOf Me.btnXmlfile_Click
        '
        'txtXmlfile
        '
        Me.txtXmlfile.Location = New System.Drawing.Point(77, 124)
        Me.txtXmlfile.Name = "txtXmlfile"
        Me.txtXmlfile.ReadOnly = True
        Me.txtXmlfile.Size = New System.Drawing.Size(340, 20)
        Me.txtXmlfile.TabIndex = 43
        Me.txtXmlfile.TabStop = False
        Me.ToolTip1.SetToolTip(Me.txtXmlfile, "The XML file to be transformed")
        '
        'label5
        '
        Me.label5.AutoSize = True
        Me.label5.Location = New System.Drawing.Point(10, 169)
        Me.label5.Name = "label5"
        Me.label5.Size = New System.Drawing.Size(49, 13)
        Me.label5.TabIndex = 48
        Me.label5.Text = "XSL File:"
        '
        'btnXslfile
        '
        Me.btnXslfile.Location = New System.Drawing.Point(423, 165)
        Me.btnXslfile.Name = "btnXslfile"
        Me.btnXslfile.Size = New System.Drawing.Size(67, 21)
        Me.btnXslfile.TabIndex = 47
        Me.btnXslfile.Text = "Browse..."
        Me.btnXslfile.UseVisualStyleBackColor = True
        AddHandler Me.btnXslfile.Click, AddressOf Me.btnXslfile_Click
        '
        'txtXslfile
        '
        Me.txtXslfile.Location = New System.Drawing.Point(77, 165)
        Me.txtXslfile.Name = "txtXslfile"
        Me.txtXslfile.ReadOnly = True
        Me.txtXslfile.Size = New System.Drawing.Size(340, 20)
        Me.txtXslfile.TabIndex = 46
        Me.txtXslfile.TabStop = False
        Me.ToolTip1.SetToolTip(Me.txtXslfile, "The XSL stylesheet file")
        '
        'label6
        '
        Me.label6.AutoSize = True
        Me.label6.Location = New System.Drawing.Point(9, 209)
        Me.label6.Name = "label6"
        Me.label6.Size = New System.Drawing.Size(61, 13)
        Me.label6.TabIndex = 51
        Me.label6.Text = "Output File:"
        '
        'btnOutputfile
        '
        Me.btnOutputfile.Location = New System.Drawing.Point(422, 205)
        Me.btnOutputfile.Name = "btnOutputfile"
        Me.btnOutputfile.Size = New System.Drawing.Size(67, 21)
        Me.btnOutputfile.TabIndex = 50
        Me.btnOutputfile.Text = "Browse..."
        Me.btnOutputfile.UseVisualStyleBackColor = True
        AddHandler Me.btnOutputfile.Click, AddressOf Me.btnOutputfile_Click
        '
        'txtOutputfile
        '
        Me.txtOutputfile.Location = New System.Drawing.Point(76, 205)
        Me.txtOutputfile.Name = "txtOutputfile"
        Me.txtOutputfile.ReadOnly = True
        Me.txtOutputfile.Size = New System.Drawing.Size(340, 20)
        Me.txtOutputfile.TabIndex = 49
        Me.txtOutputfile.TabStop = False
        Me.ToolTip1.SetToolTip(Me.txtOutputfile, "The file to write the output of the transformation")
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(344, 261)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(54, 21)
        Me.btnOK.TabIndex = 52
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        AddHandler Me.btnOK.Click, AddressOf Me.btnOK_Click
        '
        'btnClose
        '
        Me.btnClose.Location = New System.Drawing.Point(434, 261)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(56, 21)
        Me.btnClose.TabIndex = 53
        Me.btnClose.Text = "Close"
        Me.btnClose.UseVisualStyleBackColor = True
        AddHandler Me.btnClose.Click, AddressOf Me.btnClose_Click
        '
        'label2
        '
        Me.label2.AutoSize = True
        Me.label2.Location = New System.Drawing.Point(12, 235)
        Me.label2.Name = "label2"
        Me.label2.Size = New System.Drawing.Size(399, 13)
        Me.label2.TabIndex = 54
        Me.label2.Text = "There must be enough memory available to load the entire XML file and transform it" & _
            "."
        '
        'txtProgress
        '
        Me.txtProgress.Location = New System.Drawing.Point(18, 260)
        Me.txtProgress.Name = "txtProgress"
        Me.txtProgress.Size = New System.Drawing.Size(52, 20)
        Me.txtProgress.TabIndex = 56
        '
        'txtTrialMsg
        '
        Me.txtTrialMsg.Location = New System.Drawing.Point(18, 5)
        Me.txtTrialMsg.Multiline = True
        Me.txtTrialMsg.Name = "txtTrialMsg"
        Me.txtTrialMsg.ReadOnly = True
        Me.txtTrialMsg.Size = New System.Drawing.Size(471, 113)
        Me.txtTrialMsg.TabIndex = 57
        Me.txtTrialMsg.TabStop = False
        '
        'XsltDialog
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(504, 309)
        Me.ControlBox = False
        Me.Controls.Add(Me.txtTrialMsg)
        Me.Controls.Add(Me.txtProgress)
        Me.Controls.Add(Me.label2)
        Me.Controls.Add(Me.btnClose)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.label6)
        Me.Controls.Add(Me.btnOutputfile)
        Me.Controls.Add(Me.txtOutputfile)
        Me.Controls.Add(Me.label5)
        Me.Controls.Add(Me.btnXslfile)
        Me.Controls.Add(Me.txtXslfile)
        Me.Controls.Add(Me.label1)
        Me.Controls.Add(Me.btnXmlfile)
        Me.Controls.Add(Me.txtXmlfile)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "XsltDialog"
        Me.Text = "XSL Transformation"
        AddHandler Me.Load, AddressOf Me.XsltDialog_Load
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Private label1 As System.Windows.Forms.Label
    Private btnXmlfile As System.Windows.Forms.Button
    Private txtXmlfile As System.Windows.Forms.TextBox
    Private label5 As System.Windows.Forms.Label
    Private btnXslfile As System.Windows.Forms.Button
    Private txtXslfile As System.Windows.Forms.TextBox
    Private label6 As System.Windows.Forms.Label
    Private btnOutputfile As System.Windows.Forms.Button
    Private txtOutputfile As System.Windows.Forms.TextBox
    Private btnOK As System.Windows.Forms.Button
    Private btnClose As System.Windows.Forms.Button
    Private ToolTip1 As System.Windows.Forms.ToolTip
    Private label2 As System.Windows.Forms.Label
    Private txtProgress As System.Windows.Forms.TextBox
    Private txtTrialMsg As System.Windows.Forms.TextBox
End Class
