Partial Class XmlErrors
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Required designer variable.
    ''' </summary>
    Private components As System.ComponentModel.IContainer
    Private toolTip1 As System.Windows.Forms.ToolTip
    Private splitContainer1 As System.Windows.Forms.SplitContainer
    Private chkWordWrap As System.Windows.Forms.CheckBox
    Private splitContainer2 As System.Windows.Forms.SplitContainer
    Private vScrollBar1 As System.Windows.Forms.VScrollBar
    Private lblEncoding As System.Windows.Forms.Label
    Private menuStrip As System.Windows.Forms.MenuStrip
    Private menuFile As System.Windows.Forms.ToolStripMenuItem
    Private menuFileSave As System.Windows.Forms.ToolStripMenuItem
    Private menuFileExit As System.Windows.Forms.ToolStripMenuItem
    Private menuEdit As System.Windows.Forms.ToolStripMenuItem
    Private menuEditFind As System.Windows.Forms.ToolStripMenuItem
    Private menuHelp As System.Windows.Forms.ToolStripMenuItem
    Private lblFileName As System.Windows.Forms.Label
    Private lblStatus As System.Windows.Forms.Label
    Private lblFilePosition As System.Windows.Forms.Label
    Private menuFileGoto As System.Windows.Forms.ToolStripMenuItem
    Private txtError As System.Windows.Forms.RichTextBox
    Private menuEditXmlErrors As System.Windows.Forms.ToolStripMenuItem

    ''' <summary>
    ''' Dispose form resources.
    ''' </summary>
    ''' <param name="disposing"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If (components IsNot Nothing) Then
                components.Dispose()
            End If
            If Not (fs Is Nothing) Then
                fs.Close()
                fs.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
        searchIndex = 0
        IsInitialSearch = True
        If Not (searchForm Is Nothing) Then
            searchForm.Close()
        End If
        Form1.textSearchPosition = 0L
    End Sub

    '''<summary>
    '''Required method for Designer support - do not modify 
    '''the contents of this method with the code editor.
    '''</summary>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(XmlErrors))
        Me.toolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.splitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.splitContainer2 = New System.Windows.Forms.SplitContainer()
        Me.txtError = New System.Windows.Forms.RichTextBox()
        Me.vScrollBar1 = New System.Windows.Forms.VScrollBar()
        Me.lblFilePosition = New System.Windows.Forms.Label()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.lblFileName = New System.Windows.Forms.Label()
        Me.lblEncoding = New System.Windows.Forms.Label()
        Me.chkWordWrap = New System.Windows.Forms.CheckBox()
        Me.menuStrip = New System.Windows.Forms.MenuStrip()
        Me.menuFile = New System.Windows.Forms.ToolStripMenuItem()
        Me.menuFileSave = New System.Windows.Forms.ToolStripMenuItem()
        Me.menuFileExit = New System.Windows.Forms.ToolStripMenuItem()
        Me.menuFileGoto = New System.Windows.Forms.ToolStripMenuItem()
        Me.menuEdit = New System.Windows.Forms.ToolStripMenuItem()
        Me.menuEditFind = New System.Windows.Forms.ToolStripMenuItem()
        Me.menuEditXmlErrors = New System.Windows.Forms.ToolStripMenuItem()
        Me.menuHelp = New System.Windows.Forms.ToolStripMenuItem()
        Me.splitContainer1.Panel1.SuspendLayout()
        Me.splitContainer1.Panel2.SuspendLayout()
        Me.splitContainer1.SuspendLayout()
        Me.splitContainer2.Panel1.SuspendLayout()
        Me.splitContainer2.Panel2.SuspendLayout()
        Me.splitContainer2.SuspendLayout()
        Me.menuStrip.SuspendLayout()
        Me.SuspendLayout()
        '
        'splitContainer1
        '
        Me.splitContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.splitContainer1.FixedPanel = System.Windows.Forms.FixedPanel.Panel2
        Me.splitContainer1.Location = New System.Drawing.Point(0, 24)
        Me.splitContainer1.Name = "splitContainer1"
        Me.splitContainer1.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'splitContainer1.Panel1
        '
        Me.splitContainer1.Panel1.Controls.Add(Me.splitContainer2)
        '
        'splitContainer1.Panel2
        '
        Me.splitContainer1.Panel2.BackColor = System.Drawing.SystemColors.InactiveCaption
        Me.splitContainer1.Panel2.Controls.Add(Me.lblFilePosition)
        Me.splitContainer1.Panel2.Controls.Add(Me.lblStatus)
        Me.splitContainer1.Panel2.Controls.Add(Me.lblFileName)
        Me.splitContainer1.Panel2.Controls.Add(Me.lblEncoding)
        Me.splitContainer1.Panel2.Controls.Add(Me.chkWordWrap)
        Me.splitContainer1.Panel2MinSize = 20
        Me.splitContainer1.Size = New System.Drawing.Size(572, 380)
        Me.splitContainer1.SplitterDistance = 356
        Me.splitContainer1.TabIndex = 0
        '
        'splitContainer2
        '
        Me.splitContainer2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.splitContainer2.FixedPanel = System.Windows.Forms.FixedPanel.Panel2
        Me.splitContainer2.IsSplitterFixed = True
        Me.splitContainer2.Location = New System.Drawing.Point(0, 0)
        Me.splitContainer2.Name = "splitContainer2"
        '
        'splitContainer2.Panel1
        '
        Me.splitContainer2.Panel1.Controls.Add(Me.txtError)
        '
        'splitContainer2.Panel2
        '
        Me.splitContainer2.Panel2.Controls.Add(Me.vScrollBar1)
        Me.splitContainer2.Panel2MinSize = 15
        Me.splitContainer2.Size = New System.Drawing.Size(572, 356)
        Me.splitContainer2.SplitterDistance = 553
        Me.splitContainer2.TabIndex = 0
        '
        'txtError
        '
        Me.txtError.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtError.Location = New System.Drawing.Point(0, 0)
        Me.txtError.Name = "txtError"
        Me.txtError.Size = New System.Drawing.Size(553, 356)
        Me.txtError.TabIndex = 0
        Me.txtError.Text = ""
        '
        'vScrollBar1
        '
        Me.vScrollBar1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.vScrollBar1.Location = New System.Drawing.Point(0, 0)
        Me.vScrollBar1.Name = "vScrollBar1"
        Me.vScrollBar1.Size = New System.Drawing.Size(15, 356)
        Me.vScrollBar1.TabIndex = 0
        AddHandler Me.vScrollBar1.Scroll, AddressOf Me.vScrollBar1_Scroll
        '
        'lblFilePosition
        '
        Me.lblFilePosition.AutoSize = True
        Me.lblFilePosition.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblFilePosition.Location = New System.Drawing.Point(96, 0)
        Me.lblFilePosition.Name = "lblFilePosition"
        Me.lblFilePosition.Size = New System.Drawing.Size(13, 13)
        Me.lblFilePosition.TabIndex = 17
        Me.lblFilePosition.Text = "0"
        '
        'lblStatus
        '
        Me.lblStatus.AutoSize = True
        Me.lblStatus.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblStatus.Location = New System.Drawing.Point(428, 19)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(34, 13)
        Me.lblStatus.TabIndex = 16
        Me.lblStatus.Text = "         "
        '
        'lblFileName
        '
        Me.lblFileName.AutoSize = True
        Me.lblFileName.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblFileName.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblFileName.Location = New System.Drawing.Point(552, 0)
        Me.lblFileName.Name = "lblFileName"
        Me.lblFileName.Size = New System.Drawing.Size(20, 13)
        Me.lblFileName.TabIndex = 15
        Me.lblFileName.Text = "file"
        '
        'lblEncoding
        '
        Me.lblEncoding.AutoSize = True
        Me.lblEncoding.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblEncoding.Location = New System.Drawing.Point(245, 0)
        Me.lblEncoding.Name = "lblEncoding"
        Me.lblEncoding.Size = New System.Drawing.Size(28, 13)
        Me.lblEncoding.TabIndex = 14
        Me.lblEncoding.Text = "utf-8"
        '
        'chkWordWrap
        '
        Me.chkWordWrap.AutoSize = True
        Me.chkWordWrap.Checked = True
        Me.chkWordWrap.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkWordWrap.Dock = System.Windows.Forms.DockStyle.Left
        Me.chkWordWrap.Location = New System.Drawing.Point(0, 0)
        Me.chkWordWrap.Name = "chkWordWrap"
        Me.chkWordWrap.Size = New System.Drawing.Size(81, 20)
        Me.chkWordWrap.TabIndex = 13
        Me.chkWordWrap.Text = "Word Wrap"
        Me.chkWordWrap.TextAlign = System.Drawing.ContentAlignment.TopLeft
        Me.chkWordWrap.UseVisualStyleBackColor = True
        AddHandler Me.chkWordWrap.CheckedChanged, AddressOf Me.OnWordWrapChanged
        '
        'menuStrip
        '
        Me.menuStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.menuFile, Me.menuEdit, Me.menuHelp})
        Me.menuStrip.Location = New System.Drawing.Point(0, 0)
        Me.menuStrip.Name = "menuStrip"
        Me.menuStrip.Size = New System.Drawing.Size(572, 24)
        Me.menuStrip.TabIndex = 1
        Me.menuStrip.Text = "&File"
        '
        'menuFile
        '
        Me.menuFile.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.menuFileSave, Me.menuFileExit, Me.menuFileGoto})
        Me.menuFile.Name = "menuFile"
        Me.menuFile.Size = New System.Drawing.Size(37, 20)
        Me.menuFile.Text = "&File"
        '
        'menuFileSave
        '
        Me.menuFileSave.Name = "menuFileSave"
        Me.menuFileSave.Size = New System.Drawing.Size(191, 22)
        Me.menuFileSave.Text = "&Save and Exit"
        AddHandler Me.menuFileSave.Click, AddressOf Me.OnSaveAndExitClick
        '
        'menuFileExit
        '
        Me.menuFileExit.Name = "menuFileExit"
        Me.menuFileExit.Size = New System.Drawing.Size(191, 22)
        Me.menuFileExit.Text = "e&Xit"
        AddHandler Me.menuFileExit.Click, AddressOf Me.OnCancelAndExitClick
        '
        'menuFileGoto
        '
        Me.menuFileGoto.Name = "menuFileGoto"
        Me.menuFileGoto.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.G), System.Windows.Forms.Keys)
        Me.menuFileGoto.Size = New System.Drawing.Size(191, 22)
        Me.menuFileGoto.Text = "Go to position"
        Me.menuFileGoto.ToolTipText = "Go to byte offset positon"
        AddHandler Me.menuFileGoto.Click, AddressOf Me.OnGotoNumberedStartByte
        '
        'menuEdit
        '
        Me.menuEdit.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.menuEditFind, Me.menuEditXmlErrors})
        Me.menuEdit.Name = "menuEdit"
        Me.menuEdit.Size = New System.Drawing.Size(39, 20)
        Me.menuEdit.Text = "Edit"
        '
        'menuEditFind
        '
        Me.menuEditFind.Name = "menuEditFind"
        Me.menuEditFind.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.F), System.Windows.Forms.Keys)
        Me.menuEditFind.Size = New System.Drawing.Size(193, 22)
        Me.menuEditFind.Text = "Find"
        AddHandler Me.menuEditFind.Click, AddressOf Me.OnSearchClick
        '
        'menuEditXmlErrors
        '
        Me.menuEditXmlErrors.Name = "menuEditXmlErrors"
        Me.menuEditXmlErrors.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.E), System.Windows.Forms.Keys)
        Me.menuEditXmlErrors.Size = New System.Drawing.Size(193, 22)
        Me.menuEditXmlErrors.Text = "Go to error line"
        Me.menuEditXmlErrors.ToolTipText = "Go to line(s) reported in XML error"
        AddHandler Me.menuEditXmlErrors.Click, AddressOf Me.OnErrorLinesFormClick
        '
        'menuHelp
        '
        Me.menuHelp.Name = "menuHelp"
        Me.menuHelp.Size = New System.Drawing.Size(44, 20)
        Me.menuHelp.Text = "Help"
        AddHandler Me.menuHelp.Click, AddressOf Me.OnErrorTextHelpClick
        '
        'XmlErrors
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(572, 404)
        Me.Controls.Add(Me.splitContainer1)
        Me.Controls.Add(Me.menuStrip)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.menuStrip
        Me.MinimizeBox = False
        Me.Name = "XmlErrors"
        Me.Text = " Text Editor"
        AddHandler Load, AddressOf Me.OnLoadXmlErrorView
        AddHandler FormClosing, AddressOf Me.OnSaveAndExit
        Me.splitContainer1.Panel1.ResumeLayout(False)
        Me.splitContainer1.Panel2.ResumeLayout(False)
        Me.splitContainer1.Panel2.PerformLayout()
        Me.splitContainer1.ResumeLayout(False)
        Me.splitContainer2.Panel1.ResumeLayout(False)
        Me.splitContainer2.Panel2.ResumeLayout(False)
        Me.splitContainer2.ResumeLayout(False)
        Me.menuStrip.ResumeLayout(False)
        Me.menuStrip.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
