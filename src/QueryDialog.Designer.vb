<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class QueryDialog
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
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(QueryDialog))
        Me.btnNext = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.lblMessage = New System.Windows.Forms.Label()
        Me.cboXPath = New System.Windows.Forms.ComboBox()
        Me.grpFilenames = New System.Windows.Forms.GroupBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.cboEncoding = New System.Windows.Forms.ComboBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.btnBrowseQuerSave = New System.Windows.Forms.Button()
        Me.txtQuerySaveFile = New System.Windows.Forms.TextBox()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.cboNSURI = New System.Windows.Forms.ComboBox()
        Me.chkSaveQuery = New System.Windows.Forms.CheckBox()
        Me.rbNodelist = New System.Windows.Forms.RadioButton()
        Me.chkTest = New System.Windows.Forms.CheckBox()
        Me.lblNamespace = New System.Windows.Forms.Label()
        Me.lblXpath = New System.Windows.Forms.Label()
        Me.txtXpath = New System.Windows.Forms.TextBox()
        Me.lblMemory = New System.Windows.Forms.Label()
        Me.grpOptions = New System.Windows.Forms.GroupBox()
        Me.txtMaxOuterXml = New System.Windows.Forms.TextBox()
        Me.lblMaxOuterxml = New System.Windows.Forms.Label()
        Me.rbTreeview = New System.Windows.Forms.RadioButton()
        Me.lblTreeviewMsg = New System.Windows.Forms.Label()
        Me.grpFilenames.SuspendLayout()
        Me.grpOptions.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnNext
        '
        Me.btnNext.CausesValidation = False
        Me.btnNext.Location = New System.Drawing.Point(442, 418)
        Me.btnNext.Name = "btnNext"
        Me.btnNext.Size = New System.Drawing.Size(48, 23)
        Me.btnNext.TabIndex = 0
        Me.btnNext.TabStop = False
        Me.btnNext.Text = "OK"
        Me.ToolTip1.SetToolTip(Me.btnNext, "ExecuteThe Query")
        Me.btnNext.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(535, 418)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(49, 23)
        Me.btnCancel.TabIndex = 22
        Me.btnCancel.TabStop = False
        Me.btnCancel.Text = "Close"
        Me.ToolTip1.SetToolTip(Me.btnCancel, "Cancel Processing and Close")
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(22, 8)
        Me.Label1.Name = "label1"
        Me.Label1.Size = New System.Drawing.Size(365, 13)
        Me.Label1.TabIndex = 4
        Me.Label1.Text = "XPath Expression (XPath 1.0).             Press F2 to edit in expanded text box." & _
            ""
        '
        'lblMessage
        '
        Me.lblMessage.AutoSize = True
        Me.lblMessage.BackColor = System.Drawing.SystemColors.ActiveCaptionText
        Me.lblMessage.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblMessage.ForeColor = System.Drawing.SystemColors.ActiveCaption
        Me.lblMessage.Location = New System.Drawing.Point(181, 28)
        Me.lblMessage.Name = "lblMessage"
        Me.lblMessage.Size = New System.Drawing.Size(0, 19)
        Me.lblMessage.TabIndex = 5
        '
        'cboXPath
        '
        Me.cboXPath.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboXPath.FormattingEnabled = True
        Me.cboXPath.Location = New System.Drawing.Point(26, 27)
        Me.cboXPath.MaxDropDownItems = 100
        Me.cboXPath.Name = "cboXPath"
        Me.cboXPath.Size = New System.Drawing.Size(556, 24)
        Me.cboXPath.TabIndex = 0
        Me.ToolTip1.SetToolTip(Me.cboXPath, "XPATH Expression")
        '
        'grpFilenames
        '
        Me.grpFilenames.Controls.Add(Me.Label3)
        Me.grpFilenames.Controls.Add(Me.cboEncoding)
        Me.grpFilenames.Controls.Add(Me.Label4)
        Me.grpFilenames.Controls.Add(Me.btnBrowseQuerSave)
        Me.grpFilenames.Controls.Add(Me.txtQuerySaveFile)
        Me.grpFilenames.Location = New System.Drawing.Point(31, 292)
        Me.grpFilenames.Name = "groupBox1"
        Me.grpFilenames.Size = New System.Drawing.Size(555, 73)
        Me.grpFilenames.TabIndex = 2
        Me.grpFilenames.TabStop = False
        Me.grpFilenames.Text = "Save File"
        Me.ToolTip1.SetToolTip(Me.grpFilenames, "File name is required; other items are optional")
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(7, 43)
        Me.Label3.Name = "label3"
        Me.Label3.Size = New System.Drawing.Size(51, 13)
        Me.Label3.TabIndex = 44
        Me.Label3.Text = "encoding"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.ToolTip1.SetToolTip(Me.Label3, "Includes the specified encoding attribute in the XML Declaration")
        '
        'cboEncoding
        '
        Me.cboEncoding.FormattingEnabled = True
        Me.cboEncoding.Location = New System.Drawing.Point(60, 42)
        Me.cboEncoding.Name = "cboEncoding"
        Me.cboEncoding.Size = New System.Drawing.Size(117, 21)
        Me.cboEncoding.TabIndex = 43
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(6, 19)
        Me.Label4.Name = "label4"
        Me.Label4.Size = New System.Drawing.Size(26, 13)
        Me.Label4.TabIndex = 42
        Me.Label4.Text = "File:"
        '
        'btnBrowseQuerSave
        '
        Me.btnBrowseQuerSave.Location = New System.Drawing.Point(471, 15)
        Me.btnBrowseQuerSave.Name = "btnTransformed"
        Me.btnBrowseQuerSave.Size = New System.Drawing.Size(72, 21)
        Me.btnBrowseQuerSave.TabIndex = 4
        Me.btnBrowseQuerSave.Text = "Browse..."
        Me.ToolTip1.SetToolTip(Me.btnBrowseQuerSave, "Click For File Dialog")
        Me.btnBrowseQuerSave.UseVisualStyleBackColor = True
        '
        'txtQuerySaveFile
        '
        Me.txtQuerySaveFile.Location = New System.Drawing.Point(33, 15)
        Me.txtQuerySaveFile.Name = "txtQuerySaveFile"
        Me.txtQuerySaveFile.ReadOnly = True
        Me.txtQuerySaveFile.Size = New System.Drawing.Size(431, 20)
        Me.txtQuerySaveFile.TabIndex = 3
        Me.txtQuerySaveFile.TabStop = False
        Me.ToolTip1.SetToolTip(Me.txtQuerySaveFile, "File to Write Transformed Fragments")
        '
        'cboNSURI
        '
        Me.cboNSURI.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboNSURI.FormattingEnabled = True
        Me.cboNSURI.Location = New System.Drawing.Point(96, 58)
        Me.cboNSURI.MaxDropDownItems = 100
        Me.cboNSURI.Name = "cboNSURI"
        Me.cboNSURI.Size = New System.Drawing.Size(486, 24)
        Me.cboNSURI.TabIndex = 26
        Me.ToolTip1.SetToolTip(Me.cboNSURI, "Dropdown list of all namespaces in the XML document.")
        '
        'chkSaveQuery
        '
        Me.chkSaveQuery.AutoSize = True
        Me.chkSaveQuery.Location = New System.Drawing.Point(30, 269)
        Me.chkSaveQuery.Name = "chkSaveQuery"
        Me.chkSaveQuery.Size = New System.Drawing.Size(230, 17)
        Me.chkSaveQuery.TabIndex = 29
        Me.chkSaveQuery.Text = "Save Query Results To A File in List Format"
        Me.ToolTip1.SetToolTip(Me.chkSaveQuery, "Writes  the results nodeset  to the specified file in same format as List Display" & _
                " Option")
        Me.chkSaveQuery.UseVisualStyleBackColor = True
        '
        'rbNodelist
        '
        Me.rbNodelist.AutoSize = True
        Me.rbNodelist.Location = New System.Drawing.Point(10, 23)
        Me.rbNodelist.Name = "rbNodelist"
        Me.rbNodelist.Size = New System.Drawing.Size(96, 17)
        Me.rbNodelist.TabIndex = 1
        Me.rbNodelist.Text = "List: [OuterXml]"
        Me.rbNodelist.UseVisualStyleBackColor = True
        '
        'chkTest
        '
        Me.chkTest.AutoSize = True
        Me.chkTest.Location = New System.Drawing.Point(520, 4)
        Me.chkTest.Name = "chkTest"
        Me.chkTest.Size = New System.Drawing.Size(47, 17)
        Me.chkTest.TabIndex = 24
        Me.chkTest.Text = "Test"
        Me.chkTest.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.chkTest.UseVisualStyleBackColor = True
        Me.chkTest.Visible = False
        '
        'lblNamespace
        '
        Me.lblNamespace.AutoSize = True
        Me.lblNamespace.Location = New System.Drawing.Point(28, 61)
        Me.lblNamespace.Name = "lblNamespace"
        Me.lblNamespace.Size = New System.Drawing.Size(64, 13)
        Me.lblNamespace.TabIndex = 25
        Me.lblNamespace.Text = "Namespace"
        '
        'lblXpath
        '
        Me.lblXpath.AutoSize = True
        Me.lblXpath.Location = New System.Drawing.Point(28, 88)
        Me.lblXpath.Name = "lblXpath"
        Me.lblXpath.Size = New System.Drawing.Size(45, 13)
        Me.lblXpath.TabIndex = 27
        Me.lblXpath.Text = "lblXpath"
        '
        'txtXpath
        '
        Me.txtXpath.Location = New System.Drawing.Point(573, 1)
        Me.txtXpath.Name = "txtXpath"
        Me.txtXpath.Size = New System.Drawing.Size(35, 20)
        Me.txtXpath.TabIndex = 28
        Me.txtXpath.Visible = False
        '
        'lblMemory
        '
        Me.lblMemory.AutoSize = True
        Me.lblMemory.Location = New System.Drawing.Point(33, 422)
        Me.lblMemory.Name = "lblMemory"
        Me.lblMemory.Size = New System.Drawing.Size(35, 13)
        Me.lblMemory.TabIndex = 30
        Me.lblMemory.Text = "label5"
        '
        'grpOptions
        '
        Me.grpOptions.Controls.Add(Me.txtMaxOuterXml)
        Me.grpOptions.Controls.Add(Me.lblMaxOuterxml)
        Me.grpOptions.Controls.Add(Me.rbTreeview)
        Me.grpOptions.Controls.Add(Me.rbNodelist)
        Me.grpOptions.Location = New System.Drawing.Point(33, 169)
        Me.grpOptions.Name = "grpOptions"
        Me.grpOptions.Size = New System.Drawing.Size(548, 49)
        Me.grpOptions.TabIndex = 31
        Me.grpOptions.TabStop = False
        Me.grpOptions.Text = "Display Options"
        '
        'txtMaxOuterXml
        '
        Me.txtMaxOuterXml.Location = New System.Drawing.Point(292, 22)
        Me.txtMaxOuterXml.Name = "txtMaxOuterXml"
        Me.txtMaxOuterXml.Size = New System.Drawing.Size(50, 20)
        Me.txtMaxOuterXml.TabIndex = 4
        Me.txtMaxOuterXml.Text = "500"
        '
        'lblMaxOuterxml
        '
        Me.lblMaxOuterxml.AutoSize = True
        Me.lblMaxOuterxml.Location = New System.Drawing.Point(110, 26)
        Me.lblMaxOuterxml.Name = "lblMaxOuterxml"
        Me.lblMaxOuterxml.Size = New System.Drawing.Size(180, 13)
        Me.lblMaxOuterxml.TabIndex = 3
        Me.lblMaxOuterxml.Text = "Maximum OuterXml length (0-10000):"
        '
        'rbTreeview
        '
        Me.rbTreeview.AutoSize = True
        Me.rbTreeview.Location = New System.Drawing.Point(464, 23)
        Me.rbTreeview.Name = "rbTreeview"
        Me.rbTreeview.Size = New System.Drawing.Size(69, 17)
        Me.rbTreeview.TabIndex = 2
        Me.rbTreeview.Text = "Treeview"
        Me.rbTreeview.UseVisualStyleBackColor = True
        '
        'lblTreeviewMsg
        '
        Me.lblTreeviewMsg.AutoSize = True
        Me.lblTreeviewMsg.Location = New System.Drawing.Point(50, 224)
        Me.lblTreeviewMsg.Name = "lblTreeviewMsg"
        Me.lblTreeviewMsg.Size = New System.Drawing.Size(0, 13)
        Me.lblTreeviewMsg.TabIndex = 32
        '
        'QueryDialog
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoValidate = System.Windows.Forms.AutoValidate.EnablePreventFocusChange
        Me.ClientSize = New System.Drawing.Size(611, 449)
        Me.Controls.Add(Me.lblTreeviewMsg)
        Me.Controls.Add(Me.grpOptions)
        Me.Controls.Add(Me.lblMemory)
        Me.Controls.Add(Me.chkSaveQuery)
        Me.Controls.Add(Me.txtXpath)
        Me.Controls.Add(Me.lblXpath)
        Me.Controls.Add(Me.cboNSURI)
        Me.Controls.Add(Me.lblNamespace)
        Me.Controls.Add(Me.chkTest)
        Me.Controls.Add(Me.grpFilenames)
        Me.Controls.Add(Me.cboXPath)
        Me.Controls.Add(Me.lblMessage)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnNext)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "QueryDialog"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "XPath Query"
        Me.TopMost = True
        Me.grpFilenames.ResumeLayout(False)
        Me.grpFilenames.PerformLayout()
        Me.grpOptions.ResumeLayout(False)
        Me.grpOptions.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Private WithEvents btnNext As System.Windows.Forms.Button
    Private WithEvents btnCancel As System.Windows.Forms.Button
    Private WithEvents Label1 As System.Windows.Forms.Label
    Private WithEvents lblMessage As System.Windows.Forms.Label
    Private WithEvents cboXPath As System.Windows.Forms.ComboBox
    Private WithEvents grpFilenames As System.Windows.Forms.GroupBox
    Private WithEvents btnBrowseQuerSave As System.Windows.Forms.Button
    Private WithEvents txtQuerySaveFile As System.Windows.Forms.TextBox
    Private WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Private WithEvents chkTest As System.Windows.Forms.CheckBox
    Private WithEvents lblNamespace As System.Windows.Forms.Label
    Private WithEvents cboNSURI As System.Windows.Forms.ComboBox
    Private WithEvents lblXpath As System.Windows.Forms.Label
    Private WithEvents txtXpath As System.Windows.Forms.TextBox
    Private WithEvents chkSaveQuery As System.Windows.Forms.CheckBox
    Private WithEvents lblMemory As System.Windows.Forms.Label
    Private WithEvents grpOptions As System.Windows.Forms.GroupBox
    Private WithEvents txtMaxOuterXml As System.Windows.Forms.TextBox
    Private WithEvents lblMaxOuterxml As System.Windows.Forms.Label
    Private WithEvents rbTreeview As System.Windows.Forms.RadioButton
    Private WithEvents rbNodelist As System.Windows.Forms.RadioButton
    Private WithEvents Label3 As System.Windows.Forms.Label
    Private WithEvents cboEncoding As System.Windows.Forms.ComboBox
    Private WithEvents Label4 As System.Windows.Forms.Label
    Private WithEvents lblTreeviewMsg As System.Windows.Forms.Label

End Class
