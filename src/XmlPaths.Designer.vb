Partial Class XmlPaths
    ''' <summary>
    ''' Required designer variable.
    ''' </summary>
    Private components As System.ComponentModel.IContainer = Nothing

    ''' <summary>
    ''' Clean up any resources being used.
    ''' </summary>
    ''' <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso (components IsNot Nothing) Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

#Region "Windows Form Designer generated code"

    ''' <summary>
    ''' Required method for Designer support - do not modify
    ''' the contents of this method with the code editor.
    ''' </summary>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As New System.ComponentModel.ComponentResourceManager(GetType(XmlPaths))
        Me.splitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.lstPaths = New System.Windows.Forms.ListBox()
        Me.lblProgress = New System.Windows.Forms.Label()
        Me.label5 = New System.Windows.Forms.Label()
        Me.txtPath = New System.Windows.Forms.TextBox()
        Me.btnGoto = New System.Windows.Forms.Button()
        Me.btnClose = New System.Windows.Forms.Button()
        Me.toolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.splitContainer1.Panel1.SuspendLayout()
        Me.splitContainer1.Panel2.SuspendLayout()
        Me.splitContainer1.SuspendLayout()
        Me.SuspendLayout()
        ' 
        ' splitContainer1
        ' 
        Me.splitContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.splitContainer1.Location = New System.Drawing.Point(0, 0)
        Me.splitContainer1.Name = "splitContainer1"
        Me.splitContainer1.Orientation = System.Windows.Forms.Orientation.Horizontal
        ' 
        ' splitContainer1.Panel1
        ' 
        Me.splitContainer1.Panel1.Controls.Add(Me.lstPaths)
        ' 
        ' splitContainer1.Panel2
        ' 
        Me.splitContainer1.Panel2.Controls.Add(Me.lblProgress)
        Me.splitContainer1.Panel2.Controls.Add(Me.label5)
        Me.splitContainer1.Panel2.Controls.Add(Me.txtPath)
        Me.splitContainer1.Panel2.Controls.Add(Me.btnGoto)
        Me.splitContainer1.Panel2.Controls.Add(Me.btnClose)
        Me.splitContainer1.Size = New System.Drawing.Size(493, 266)
        Me.splitContainer1.SplitterDistance = 230
        Me.splitContainer1.TabIndex = 0
        ' 
        ' lstPaths
        ' 
        Me.lstPaths.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lstPaths.FormattingEnabled = True
        Me.lstPaths.Location = New System.Drawing.Point(0, 0)
        Me.lstPaths.Name = "lstPaths"
        Me.lstPaths.Size = New System.Drawing.Size(493, 225)
        Me.lstPaths.TabIndex = 0
        Me.toolTip1.SetToolTip(Me.lstPaths, "Double-click path to show first occurence in treeview.")
        AddHandler Me.lstPaths.DoubleClick, New System.EventHandler(AddressOf Me.lstPaths_DoubleClick)
        ' 
        ' lblProgress
        ' 
        Me.lblProgress.AutoSize = True
        Me.lblProgress.Location = New System.Drawing.Point(301, 11)
        Me.lblProgress.Name = "lblProgress"
        Me.lblProgress.Size = New System.Drawing.Size(0, 13)
        Me.lblProgress.TabIndex = 17
        ' 
        ' label5
        ' 
        Me.label5.Location = New System.Drawing.Point(5, 10)
        Me.label5.Name = "label5"
        Me.label5.Size = New System.Drawing.Size(108, 17)
        Me.label5.TabIndex = 16
        Me.label5.Text = "Find path containing:"
        ' 
        ' txtPath
        ' 
        Me.txtPath.Location = New System.Drawing.Point(115, 5)
        Me.txtPath.Name = "txtPath"
        Me.txtPath.Size = New System.Drawing.Size(69, 20)
        Me.txtPath.TabIndex = 1
        Me.toolTip1.SetToolTip(Me.txtPath, "Finds first path containing specified text. Down-Up arrows find next match.")
        AddHandler Me.txtPath.TextChanged, New System.EventHandler(AddressOf Me.txtPath_TextChanged)
        AddHandler Me.txtPath.KeyUp, New System.Windows.Forms.KeyEventHandler(AddressOf Me.txtPath_KeyUp)
        ' 
        ' btnGoto
        ' 
        Me.btnGoto.Location = New System.Drawing.Point(214, 5)
        Me.btnGoto.Name = "btnGoto"
        Me.btnGoto.Size = New System.Drawing.Size(65, 23)
        Me.btnGoto.TabIndex = 2
        Me.btnGoto.Text = "Go To"
        Me.toolTip1.SetToolTip(Me.btnGoto, "Displays first occurence of the selected path in the treeview(or double-click pat" & "h)")
        Me.btnGoto.UseVisualStyleBackColor = True
        AddHandler Me.btnGoto.Click, New System.EventHandler(AddressOf Me.btnGoto_Click)
        ' 
        ' btnClose
        ' 
        Me.btnClose.Location = New System.Drawing.Point(410, 7)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(65, 23)
        Me.btnClose.TabIndex = 3
        Me.btnClose.Text = "Close"
        Me.btnClose.UseVisualStyleBackColor = True
        AddHandler Me.btnClose.Click, New System.EventHandler(AddressOf Me.btnClose_Click)
        ' 
        ' XmlPaths
        ' 
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6F, 13F)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(493, 266)
        Me.Controls.Add(Me.splitContainer1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "XmlPaths"
        Me.Text = "XML Path Navigator"
        AddHandler Me.Load, New System.EventHandler(AddressOf Me.frmXmlPaths_Load)
        AddHandler Me.Shown, New System.EventHandler(AddressOf Me.frmXmlPaths_Shown)
        Me.splitContainer1.Panel1.ResumeLayout(False)
        Me.splitContainer1.Panel2.ResumeLayout(False)
        Me.splitContainer1.Panel2.PerformLayout()
        Me.splitContainer1.ResumeLayout(False)
        Me.ResumeLayout(False)
    End Sub

#End Region

    Private splitContainer1 As System.Windows.Forms.SplitContainer
    Private lstPaths As System.Windows.Forms.ListBox
    Private btnClose As System.Windows.Forms.Button
    Private btnGoto As System.Windows.Forms.Button
    Private txtPath As System.Windows.Forms.TextBox
    Private label5 As System.Windows.Forms.Label
    Private toolTip1 As System.Windows.Forms.ToolTip
    Private lblProgress As System.Windows.Forms.Label
End Class
