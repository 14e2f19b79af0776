Partial Class SearchDlg
    Inherits System.Windows.Forms.Form
    Private btnFind As System.Windows.Forms.Button
    Private cancelBtn As System.Windows.Forms.Button
    Private label1 As System.Windows.Forms.Label
    Private chkCaseSensitive As System.Windows.Forms.CheckBox
    Private cboTextStrings As System.Windows.Forms.ComboBox
    Private toolTip1 As System.Windows.Forms.ToolTip
    Private cboReplaceStrings As System.Windows.Forms.ComboBox
    Private label2 As System.Windows.Forms.Label
    Private tabControl1 As System.Windows.Forms.TabControl
    Private tabFind As System.Windows.Forms.TabPage
    Private tabReplace As System.Windows.Forms.TabPage
    Private lblPathCount As System.Windows.Forms.Label
    Private groupBox1 As System.Windows.Forms.GroupBox
    Private chkIgnoreTagnames As System.Windows.Forms.CheckBox
    Private chkCdata As System.Windows.Forms.CheckBox
    Private chkComment As System.Windows.Forms.CheckBox
    Private groupBox2 As System.Windows.Forms.GroupBox
    Private txtMaxResults As System.Windows.Forms.TextBox
    Private label6 As System.Windows.Forms.Label
    Private chkCount As System.Windows.Forms.CheckBox
    Private btnFindAll As System.Windows.Forms.Button
    Private lblWarning As System.Windows.Forms.Label
    Private lblPathMessage As System.Windows.Forms.Label
    Private chkSearchPath As System.Windows.Forms.CheckBox
    Private label5 As System.Windows.Forms.Label
    Private txtPath As System.Windows.Forms.TextBox
    Private cboPath As System.Windows.Forms.ComboBox
    Private chkText As System.Windows.Forms.CheckBox
    Private label7 As Label
    Private label4 As Label
    Private chkIgnoreAttributes As CheckBox
    Private components As System.ComponentModel.IContainer

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso Not components Is Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(SearchDlg))
        Me.btnFind = New System.Windows.Forms.Button()
        Me.cancelBtn = New System.Windows.Forms.Button()
        Me.label1 = New System.Windows.Forms.Label()
        Me.chkCaseSensitive = New System.Windows.Forms.CheckBox()
        Me.cboTextStrings = New System.Windows.Forms.ComboBox()
        Me.toolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.lblPathCount = New System.Windows.Forms.Label()
        Me.chkIgnoreTagnames = New System.Windows.Forms.CheckBox()
        Me.chkCdata = New System.Windows.Forms.CheckBox()
        Me.chkComment = New System.Windows.Forms.CheckBox()
        Me.txtMaxResults = New System.Windows.Forms.TextBox()
        Me.label6 = New System.Windows.Forms.Label()
        Me.chkCount = New System.Windows.Forms.CheckBox()
        Me.btnFindAll = New System.Windows.Forms.Button()
        Me.groupBox1 = New System.Windows.Forms.GroupBox()
        Me.chkIgnoreAttributes = New System.Windows.Forms.CheckBox()
        Me.chkText = New System.Windows.Forms.CheckBox()
        Me.chkSearchPath = New System.Windows.Forms.CheckBox()
        Me.label5 = New System.Windows.Forms.Label()
        Me.txtPath = New System.Windows.Forms.TextBox()
        Me.cboPath = New System.Windows.Forms.ComboBox()
        Me.cboReplaceStrings = New System.Windows.Forms.ComboBox()
        Me.label2 = New System.Windows.Forms.Label()
        Me.tabControl1 = New System.Windows.Forms.TabControl()
        Me.tabFind = New System.Windows.Forms.TabPage()
        Me.tabReplace = New System.Windows.Forms.TabPage()
        Me.groupBox2 = New System.Windows.Forms.GroupBox()
        Me.label7 = New System.Windows.Forms.Label()
        Me.lblWarning = New System.Windows.Forms.Label()
        Me.lblPathMessage = New System.Windows.Forms.Label()
        Me.label4 = New System.Windows.Forms.Label()
        Me.groupBox1.SuspendLayout()
        Me.tabControl1.SuspendLayout()
        Me.groupBox2.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnFind
        '
        Me.btnFind.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnFind.Location = New System.Drawing.Point(22, 302)
        Me.btnFind.Name = "btnFind"
        Me.btnFind.Size = New System.Drawing.Size(75, 23)
        Me.btnFind.TabIndex = 14
        Me.btnFind.TabStop = False
        Me.btnFind.Text = "Find"
        Me.toolTip1.SetToolTip(Me.btnFind, "Interactive search shows next match in treeview. F3 finds successive matches.")
        AddHandler Me.btnFind.Click, AddressOf Me.btnFind_Click
        '
        'cancelBtn
        '
        Me.cancelBtn.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cancelBtn.Location = New System.Drawing.Point(376, 441)
        Me.cancelBtn.Name = "cancelBtn"
        Me.cancelBtn.Size = New System.Drawing.Size(75, 23)
        Me.cancelBtn.TabIndex = 15
        Me.cancelBtn.TabStop = False
        Me.cancelBtn.Text = "Cancel"
        AddHandler Me.cancelBtn.Click, AddressOf Me.cancelBtn_Click
        '
        'label1
        '
        Me.label1.Location = New System.Drawing.Point(18, 49)
        Me.label1.Name = "label1"
        Me.label1.Size = New System.Drawing.Size(73, 16)
        Me.label1.TabIndex = 1
        Me.label1.Text = "Search for :"
        '
        'chkCaseSensitive
        '
        Me.chkCaseSensitive.Checked = True
        Me.chkCaseSensitive.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkCaseSensitive.Location = New System.Drawing.Point(24, 92)
        Me.chkCaseSensitive.Name = "chkCaseSensitive"
        Me.chkCaseSensitive.Size = New System.Drawing.Size(104, 24)
        Me.chkCaseSensitive.TabIndex = 3
        Me.chkCaseSensitive.Text = "case sensitive"
        '
        'cboTextStrings
        '
        Me.cboTextStrings.FormattingEnabled = True
        Me.cboTextStrings.Location = New System.Drawing.Point(21, 65)
        Me.cboTextStrings.MinimumSize = New System.Drawing.Size(426, 0)
        Me.cboTextStrings.Name = "cboTextStrings"
        Me.cboTextStrings.Size = New System.Drawing.Size(426, 21)
        Me.cboTextStrings.TabIndex = 2
        '
        'lblPathCount
        '
        Me.lblPathCount.Location = New System.Drawing.Point(365, 176)
        Me.lblPathCount.Name = "lblPathCount"
        Me.lblPathCount.Size = New System.Drawing.Size(99, 17)
        Me.lblPathCount.TabIndex = 9
        Me.toolTip1.SetToolTip(Me.lblPathCount, "Enabled only if Process XML paths is checked in Options Dialog")
        '
        'chkIgnoreTagnames
        '
        Me.chkIgnoreTagnames.Location = New System.Drawing.Point(165, 17)
        Me.chkIgnoreTagnames.Name = "chkIgnoreTagnames"
        Me.chkIgnoreTagnames.Size = New System.Drawing.Size(127, 24)
        Me.chkIgnoreTagnames.TabIndex = 14
        Me.chkIgnoreTagnames.Text = "Ignore Tag Names"
        Me.toolTip1.SetToolTip(Me.chkIgnoreTagnames, "If checked, search ignores element and attribute tag names: can slow the search.")
        '
        'chkCdata
        '
        Me.chkCdata.Location = New System.Drawing.Point(93, 17)
        Me.chkCdata.Name = "chkCdata"
        Me.chkCdata.Size = New System.Drawing.Size(62, 24)
        Me.chkCdata.TabIndex = 13
        Me.chkCdata.Text = "CDATA"
        Me.toolTip1.SetToolTip(Me.chkCdata, "If checked, search includes CDATA sections.")
        '
        'chkComment
        '
        Me.chkComment.Location = New System.Drawing.Point(14, 17)
        Me.chkComment.Name = "chkComment"
        Me.chkComment.Size = New System.Drawing.Size(71, 24)
        Me.chkComment.TabIndex = 1
        Me.chkComment.Text = "Comment"
        Me.toolTip1.SetToolTip(Me.chkComment, "If checked, search includes XML comments.")
        '
        'txtMaxResults
        '
        Me.txtMaxResults.Location = New System.Drawing.Point(356, 15)
        Me.txtMaxResults.Name = "txtMaxResults"
        Me.txtMaxResults.Size = New System.Drawing.Size(65, 20)
        Me.txtMaxResults.TabIndex = 26
        Me.toolTip1.SetToolTip(Me.txtMaxResults, "Limits the hits shown at one time in results list. Low number reduces wait time. " & _
        "Default is 100.")
        AddHandler Me.txtMaxResults.TextChanged, AddressOf Me.txtMaxResults_TextChanged
        '
        'label6
        '
        Me.label6.Location = New System.Drawing.Point(173, 18)
        Me.label6.Name = "label6"
        Me.label6.Size = New System.Drawing.Size(185, 17)
        Me.label6.TabIndex = 25
        Me.label6.Text = "Hits shown in results list (max = 5k):"
        Me.toolTip1.SetToolTip(Me.label6, "Additional hits are shown by resuming search with F3 key.")
        '
        'chkCount
        '
        Me.chkCount.Location = New System.Drawing.Point(90, 13)
        Me.chkCount.Name = "chkCount"
        Me.chkCount.Size = New System.Drawing.Size(96, 24)
        Me.chkCount.TabIndex = 0
        Me.chkCount.Text = "Count only"
        Me.toolTip1.SetToolTip(Me.chkCount, "Shows the number of hits when done, but they are not added to the hit list. Applie" & _
        "s only to Find All.")
        AddHandler Me.chkCount.CheckedChanged, AddressOf Me.chkCount_CheckedChanged
        '
        'btnFindAll
        '
        Me.btnFindAll.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnFindAll.Location = New System.Drawing.Point(6, 13)
        Me.btnFindAll.Name = "btnFindAll"
        Me.btnFindAll.Size = New System.Drawing.Size(75, 23)
        Me.btnFindAll.TabIndex = 24
        Me.btnFindAll.TabStop = False
        Me.btnFindAll.Text = "Find All"
        Me.toolTip1.SetToolTip(Me.btnFindAll, "Uninterupped search to end-of-file and lists all matches with Go to function")
        AddHandler Me.btnFindAll.Click, AddressOf Me.btnFindAll_Click
        '
        'groupBox1
        '
        Me.groupBox1.Controls.Add(Me.chkIgnoreAttributes)
        Me.groupBox1.Controls.Add(Me.chkIgnoreTagnames)
        Me.groupBox1.Controls.Add(Me.chkCdata)
        Me.groupBox1.Controls.Add(Me.chkComment)
        Me.groupBox1.Location = New System.Drawing.Point(25, 119)
        Me.groupBox1.Name = "groupBox1"
        Me.groupBox1.Size = New System.Drawing.Size(418, 47)
        Me.groupBox1.TabIndex = 5
        Me.groupBox1.TabStop = False
        Me.groupBox1.Text = "Search includes:"
        Me.toolTip1.SetToolTip(Me.groupBox1, "XML markup, including  element and attribute names are not searched if any conten" & _
        "t checkbox is checked")
        '
        'chkIgnoreAttributes
        '
        Me.chkIgnoreAttributes.Location = New System.Drawing.Point(303, 16)
        Me.chkIgnoreAttributes.Name = "chkIgnoreAttributes"
        Me.chkIgnoreAttributes.Size = New System.Drawing.Size(106, 24)
        Me.chkIgnoreAttributes.TabIndex = 15
        Me.chkIgnoreAttributes.Text = "Ignore Attributes"
        Me.toolTip1.SetToolTip(Me.chkIgnoreAttributes, "If checked, ignores attribute values: can slow the search.")
        '
        'chkText
        '
        Me.chkText.Location = New System.Drawing.Point(14, 441)
        Me.chkText.Name = "chkText"
        Me.chkText.Size = New System.Drawing.Size(176, 24)
        Me.chkText.TabIndex = 15
        Me.chkText.Text = "Text and attributes not used"
        Me.toolTip1.SetToolTip(Me.chkText, "If checked, search is limited to content of checked XML node types. Otherwise, eve" & _
        "rything including tag names.")
        Me.chkText.Visible = False
        '
        'chkSearchPath
        '
        Me.chkSearchPath.AutoSize = True
        Me.chkSearchPath.Location = New System.Drawing.Point(36, 192)
        Me.chkSearchPath.Name = "chkSearchPath"
        Me.chkSearchPath.Size = New System.Drawing.Size(142, 17)
        Me.chkSearchPath.TabIndex = 20
        Me.chkSearchPath.Text = "Must occur in XML path:"
        Me.toolTip1.SetToolTip(Me.chkSearchPath, "Searches every element with the selected path, but not its descendants.")
        Me.chkSearchPath.UseVisualStyleBackColor = True
        '
        'label5
        '
        Me.label5.Location = New System.Drawing.Point(182, 194)
        Me.label5.Name = "label5"
        Me.label5.Size = New System.Drawing.Size(116, 17)
        Me.label5.TabIndex = 21
        Me.label5.Text = "Show path containing:"
        Me.toolTip1.SetToolTip(Me.label5, "Enabled only if Process XML paths is checked in Options Dialog before file is open" & _
        "ed.")
        '
        'txtPath
        '
        Me.txtPath.Location = New System.Drawing.Point(302, 189)
        Me.txtPath.Name = "txtPath"
        Me.txtPath.Size = New System.Drawing.Size(125, 20)
        Me.txtPath.TabIndex = 22
        Me.toolTip1.SetToolTip(Me.txtPath, "Uses auto-suggest features to find first path containing specified text. Down-Up ar" & _
        "rows find next match.")
        '
        'cboPath
        '
        Me.cboPath.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.SuggestAppend
        Me.cboPath.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.ListItems
        Me.cboPath.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboPath.Enabled = False
        Me.cboPath.FormattingEnabled = True
        Me.cboPath.Location = New System.Drawing.Point(34, 215)
        Me.cboPath.MinimumSize = New System.Drawing.Size(400, 0)
        Me.cboPath.Name = "cboPath"
        Me.cboPath.Size = New System.Drawing.Size(400, 21)
        Me.cboPath.TabIndex = 23
        Me.toolTip1.SetToolTip(Me.cboPath, "If Must occur in XML path is checked, search text must be located in the specified" & _
        " path")
        '
        'cboReplaceStrings
        '
        Me.cboReplaceStrings.BackColor = System.Drawing.Color.White
        Me.cboReplaceStrings.Enabled = False
        Me.cboReplaceStrings.FormattingEnabled = True
        Me.cboReplaceStrings.Location = New System.Drawing.Point(21, 269)
        Me.cboReplaceStrings.MinimumSize = New System.Drawing.Size(426, 0)
        Me.cboReplaceStrings.Name = "cboReplaceStrings"
        Me.cboReplaceStrings.Size = New System.Drawing.Size(426, 21)
        Me.cboReplaceStrings.TabIndex = 12
        '
        'label2
        '
        Me.label2.Location = New System.Drawing.Point(20, 252)
        Me.label2.Name = "label2"
        Me.label2.Size = New System.Drawing.Size(85, 16)
        Me.label2.TabIndex = 11
        Me.label2.Text = "Replace with:"
        '
        'tabControl1
        '
        Me.tabControl1.Controls.Add(Me.tabFind)
        Me.tabControl1.Controls.Add(Me.tabReplace)
        Me.tabControl1.Dock = System.Windows.Forms.DockStyle.Top
        Me.tabControl1.Location = New System.Drawing.Point(0, 0)
        Me.tabControl1.Name = "tabControl1"
        Me.tabControl1.SelectedIndex = 0
        Me.tabControl1.Size = New System.Drawing.Size(469, 28)
        Me.tabControl1.TabIndex = 9
        AddHandler Me.tabControl1.SelectedIndexChanged, AddressOf Me.tabControl1_SelectedIndexChanged
        '
        'tabFind
        '
        Me.tabFind.Location = New System.Drawing.Point(4, 22)
        Me.tabFind.Name = "tabFind"
        Me.tabFind.Padding = New System.Windows.Forms.Padding(3)
        Me.tabFind.Size = New System.Drawing.Size(461, 2)
        Me.tabFind.TabIndex = 0
        Me.tabFind.Text = "Find"
        Me.tabFind.UseVisualStyleBackColor = True
        '
        'tabReplace
        '
        Me.tabReplace.Location = New System.Drawing.Point(4, 22)
        Me.tabReplace.Name = "tabReplace"
        Me.tabReplace.Padding = New System.Windows.Forms.Padding(3)
        Me.tabReplace.Size = New System.Drawing.Size(461, 2)
        Me.tabReplace.TabIndex = 1
        Me.tabReplace.Text = "Replace"
        Me.tabReplace.UseVisualStyleBackColor = True
        '
        'groupBox2
        '
        Me.groupBox2.Controls.Add(Me.label7)
        Me.groupBox2.Controls.Add(Me.txtMaxResults)
        Me.groupBox2.Controls.Add(Me.label6)
        Me.groupBox2.Controls.Add(Me.chkCount)
        Me.groupBox2.Controls.Add(Me.btnFindAll)
        Me.groupBox2.Location = New System.Drawing.Point(24, 338)
        Me.groupBox2.Name = "groupBox2"
        Me.groupBox2.Size = New System.Drawing.Size(427, 79)
        Me.groupBox2.TabIndex = 13
        Me.groupBox2.TabStop = False
        '
        'label7
        '
        Me.label7.AutoSize = True
        Me.label7.Location = New System.Drawing.Point(77, 52)
        Me.label7.Name = "label7"
        Me.label7.Size = New System.Drawing.Size(178, 13)
        Me.label7.TabIndex = 27
        Me.label7.Text = "Find All Search begins at  start of file"
        '
        'lblWarning
        '
        Me.lblWarning.AutoSize = True
        Me.lblWarning.ForeColor = System.Drawing.Color.Black
        Me.lblWarning.Location = New System.Drawing.Point(151, 427)
        Me.lblWarning.Name = "lblWarning"
        Me.lblWarning.Size = New System.Drawing.Size(138, 13)
        Me.lblWarning.TabIndex = 17
        Me.lblWarning.Text = "Escape key cancels search"
        '
        'lblPathMessage
        '
        Me.lblPathMessage.AutoSize = True
        Me.lblPathMessage.Location = New System.Drawing.Point(36, 170)
        Me.lblPathMessage.Name = "lblPathMessage"
        Me.lblPathMessage.Size = New System.Drawing.Size(35, 13)
        Me.lblPathMessage.TabIndex = 24
        Me.lblPathMessage.Text = "label4"
        '
        'label4
        '
        Me.label4.AutoSize = True
        Me.label4.Location = New System.Drawing.Point(103, 308)
        Me.label4.Name = "label4"
        Me.label4.Size = New System.Drawing.Size(306, 13)
        Me.label4.TabIndex = 25
        Me.label4.Text = "Interactive search starts at current tree node. F3 key continues."
        '
        'SearchDlg
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(469, 468)
        Me.Controls.Add(Me.chkText)
        Me.Controls.Add(Me.label4)
        Me.Controls.Add(Me.lblPathMessage)
        Me.Controls.Add(Me.chkSearchPath)
        Me.Controls.Add(Me.label5)
        Me.Controls.Add(Me.txtPath)
        Me.Controls.Add(Me.cboPath)
        Me.Controls.Add(Me.lblWarning)
        Me.Controls.Add(Me.groupBox2)
        Me.Controls.Add(Me.groupBox1)
        Me.Controls.Add(Me.lblPathCount)
        Me.Controls.Add(Me.tabControl1)
        Me.Controls.Add(Me.label2)
        Me.Controls.Add(Me.cboReplaceStrings)
        Me.Controls.Add(Me.cboTextStrings)
        Me.Controls.Add(Me.chkCaseSensitive)
        Me.Controls.Add(Me.label1)
        Me.Controls.Add(Me.cancelBtn)
        Me.Controls.Add(Me.btnFind)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(477, 365)
        Me.Name = "SearchDlg"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Text Find and Replace"
        Me.TopMost = True
        AddHandler Me.Load, AddressOf Me.SearchDlg_Load
        AddHandler Me.Activated, AddressOf Me.SearchDlg_Activated
        AddHandler Me.Resize, AddressOf Me.SearchDlg_Resize
        Me.groupBox1.ResumeLayout(False)
        Me.tabControl1.ResumeLayout(False)
        Me.groupBox2.ResumeLayout(False)
        Me.groupBox2.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
