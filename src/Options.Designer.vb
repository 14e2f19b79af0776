<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Options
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
        Me.components = New System.ComponentModel.Container()
        Me.chkQuoteChar = New System.Windows.Forms.CheckBox()
        Me.chkInsertNewline = New System.Windows.Forms.CheckBox()
        Me.gbxDefaultEncoding = New System.Windows.Forms.GroupBox()
        Me.rbiso8859 = New System.Windows.Forms.RadioButton()
        Me.rbutf16 = New System.Windows.Forms.RadioButton()
        Me.rbutf8 = New System.Windows.Forms.RadioButton()
        Me.panel1 = New System.Windows.Forms.Panel()
        Me.gbxSchemaOptions = New System.Windows.Forms.GroupBox()
        Me.chkResetIgnoreDTD = New System.Windows.Forms.CheckBox()
        Me.chkValidateOnOpen = New System.Windows.Forms.CheckBox()
        Me.chkIgnoreDtd = New System.Windows.Forms.CheckBox()
        Me.gbxResetSchemaOptions = New System.Windows.Forms.GroupBox()
        Me.btnReset = New System.Windows.Forms.Button()
        Me.cbResetSchemaOptions = New System.Windows.Forms.ComboBox()
        Me.chkAllowXmlAttributes = New System.Windows.Forms.CheckBox()
        Me.chkProcessIdentityConstraints = New System.Windows.Forms.CheckBox()
        Me.chkProcessSchemaLocation = New System.Windows.Forms.CheckBox()
        Me.chkProcessInlineSchemas = New System.Windows.Forms.CheckBox()
        Me.chkProhibitDtd = New System.Windows.Forms.CheckBox()
        Me.tipOptions = New System.Windows.Forms.ToolTip(Me.components)
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.chkAllowUndeclaredEntity = New System.Windows.Forms.CheckBox()
        Me.chkIllegal = New System.Windows.Forms.CheckBox()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.chkDisplayXmlPaths = New System.Windows.Forms.CheckBox()
        Me.chkXmlPathTooltip = New System.Windows.Forms.CheckBox()
        Me.chkOptimizeParsing = New System.Windows.Forms.CheckBox()
        Me.gbxDefaultEncoding.SuspendLayout()
        Me.panel1.SuspendLayout()
        Me.gbxSchemaOptions.SuspendLayout()
        Me.gbxResetSchemaOptions.SuspendLayout()
        Me.SuspendLayout()
        '
        'chkQuoteChar
        '
        Me.chkQuoteChar.AutoSize = True
        Me.chkQuoteChar.Checked = True
        Me.chkQuoteChar.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkQuoteChar.Location = New System.Drawing.Point(15, 9)
        Me.chkQuoteChar.Name = "chkQuoteChar"
        Me.chkQuoteChar.Size = New System.Drawing.Size(242, 17)
        Me.chkQuoteChar.TabIndex = 2
        Me.chkQuoteChar.Text = "Use double quote as default in  new attributes"
        Me.tipOptions.SetToolTip(Me.chkQuoteChar, "Single quote is used if not checked")
        Me.chkQuoteChar.UseVisualStyleBackColor = True
        '
        'chkInsertNewline
        '
        Me.chkInsertNewline.AutoSize = True
        Me.chkInsertNewline.Checked = True
        Me.chkInsertNewline.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkInsertNewline.Location = New System.Drawing.Point(15, 31)
        Me.chkInsertNewline.Name = "chkInsertNewline"
        Me.chkInsertNewline.Size = New System.Drawing.Size(161, 17)
        Me.chkInsertNewline.TabIndex = 3
        Me.chkInsertNewline.Text = "Insert Nodes On A New Line"
        Me.tipOptions.SetToolTip(Me.chkInsertNewline, "Applied when new XML nodes are inserted. or appended")
        Me.chkInsertNewline.UseVisualStyleBackColor = True
        '
        'gbxDefaultEncoding
        '
        Me.gbxDefaultEncoding.Controls.Add(Me.rbiso8859)
        Me.gbxDefaultEncoding.Controls.Add(Me.rbutf16)
        Me.gbxDefaultEncoding.Controls.Add(Me.rbutf8)
        Me.gbxDefaultEncoding.Location = New System.Drawing.Point(13, 157)
        Me.gbxDefaultEncoding.Name = "gbxDefaultEncoding"
        Me.gbxDefaultEncoding.Size = New System.Drawing.Size(217, 39)
        Me.gbxDefaultEncoding.TabIndex = 4
        Me.gbxDefaultEncoding.TabStop = False
        Me.gbxDefaultEncoding.Text = "default encoding"
        Me.tipOptions.SetToolTip(Me.gbxDefaultEncoding, "Applied when creating a new xml document.")
        '
        'rbiso8859
        '
        Me.rbiso8859.AutoSize = True
        Me.rbiso8859.Location = New System.Drawing.Point(136, 15)
        Me.rbiso8859.Name = "rbiso8859"
        Me.rbiso8859.Size = New System.Drawing.Size(79, 17)
        Me.rbiso8859.TabIndex = 2
        Me.rbiso8859.Text = "ISO 8859-1"
        Me.rbiso8859.UseVisualStyleBackColor = True
        '
        'rbutf16
        '
        Me.rbutf16.AutoSize = True
        Me.rbutf16.Location = New System.Drawing.Point(69, 16)
        Me.rbutf16.Name = "rbutf16"
        Me.rbutf16.Size = New System.Drawing.Size(61, 17)
        Me.rbutf16.TabIndex = 1
        Me.rbutf16.Text = "UTF-16"
        Me.rbutf16.UseVisualStyleBackColor = True
        '
        'rbutf8
        '
        Me.rbutf8.AutoSize = True
        Me.rbutf8.Checked = True
        Me.rbutf8.Location = New System.Drawing.Point(6, 17)
        Me.rbutf8.Name = "rbutf8"
        Me.rbutf8.Size = New System.Drawing.Size(55, 17)
        Me.rbutf8.TabIndex = 0
        Me.rbutf8.TabStop = True
        Me.rbutf8.Text = "UTF-8"
        Me.rbutf8.UseVisualStyleBackColor = True
        '
        'panel1
        '
        Me.panel1.Controls.Add(Me.gbxSchemaOptions)
        Me.panel1.Location = New System.Drawing.Point(11, 206)
        Me.panel1.Name = "panel1"
        Me.panel1.Size = New System.Drawing.Size(333, 263)
        Me.panel1.TabIndex = 5
        '
        'gbxSchemaOptions
        '
        Me.gbxSchemaOptions.Controls.Add(Me.chkResetIgnoreDTD)
        Me.gbxSchemaOptions.Controls.Add(Me.chkValidateOnOpen)
        Me.gbxSchemaOptions.Controls.Add(Me.chkIgnoreDtd)
        Me.gbxSchemaOptions.Controls.Add(Me.gbxResetSchemaOptions)
        Me.gbxSchemaOptions.Controls.Add(Me.chkAllowXmlAttributes)
        Me.gbxSchemaOptions.Controls.Add(Me.chkProcessIdentityConstraints)
        Me.gbxSchemaOptions.Controls.Add(Me.chkProcessSchemaLocation)
        Me.gbxSchemaOptions.Controls.Add(Me.chkProcessInlineSchemas)
        Me.gbxSchemaOptions.Controls.Add(Me.chkProhibitDtd)
        Me.gbxSchemaOptions.Location = New System.Drawing.Point(2, 4)
        Me.gbxSchemaOptions.Name = "gbxSchemaOptions"
        Me.gbxSchemaOptions.Size = New System.Drawing.Size(318, 259)
        Me.gbxSchemaOptions.TabIndex = 0
        Me.gbxSchemaOptions.TabStop = False
        Me.gbxSchemaOptions.Text = "Validation  options"
        '
        'chkResetIgnoreDTD
        '
        Me.chkResetIgnoreDTD.AutoSize = True
        Me.chkResetIgnoreDTD.Location = New System.Drawing.Point(7, 173)
        Me.chkResetIgnoreDTD.Name = "chkResetIgnoreDTD"
        Me.chkResetIgnoreDTD.Size = New System.Drawing.Size(295, 17)
        Me.chkResetIgnoreDTD.TabIndex = 10
        Me.chkResetIgnoreDTD.Text = "Set options to read XML but not access external DTD file"
        Me.tipOptions.SetToolTip(Me.chkResetIgnoreDTD, "Resets Prohibit DTD, Ignore DTD and Process Schema location hints")
        Me.chkResetIgnoreDTD.UseVisualStyleBackColor = True
        '
        'chkValidateOnOpen
        '
        Me.chkValidateOnOpen.AutoSize = True
        Me.chkValidateOnOpen.Location = New System.Drawing.Point(7, 150)
        Me.chkValidateOnOpen.Name = "chkValidateOnOpen"
        Me.chkValidateOnOpen.Size = New System.Drawing.Size(122, 17)
        Me.chkValidateOnOpen.TabIndex = 7
        Me.chkValidateOnOpen.Text = "Validate on file open"
        Me.tipOptions.SetToolTip(Me.chkValidateOnOpen, "Validate when the XML file is opened.")
        Me.chkValidateOnOpen.UseVisualStyleBackColor = True
        '
        'chkIgnoreDtd
        '
        Me.chkIgnoreDtd.AutoSize = True
        Me.chkIgnoreDtd.Checked = True
        Me.chkIgnoreDtd.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkIgnoreDtd.Location = New System.Drawing.Point(5, 41)
        Me.chkIgnoreDtd.Name = "chkIgnoreDtd"
        Me.chkIgnoreDtd.Size = New System.Drawing.Size(82, 17)
        Me.chkIgnoreDtd.TabIndex = 6
        Me.chkIgnoreDtd.Text = "Ignore DTD"
        Me.tipOptions.SetToolTip(Me.chkIgnoreDtd, "Blocks accessing external DTD files.")
        Me.chkIgnoreDtd.UseVisualStyleBackColor = True
        '
        'gbxResetSchemaOptions
        '
        Me.gbxResetSchemaOptions.Controls.Add(Me.btnReset)
        Me.gbxResetSchemaOptions.Controls.Add(Me.cbResetSchemaOptions)
        Me.gbxResetSchemaOptions.Location = New System.Drawing.Point(7, 201)
        Me.gbxResetSchemaOptions.Name = "gbxResetSchemaOptions"
        Me.gbxResetSchemaOptions.Size = New System.Drawing.Size(305, 48)
        Me.gbxResetSchemaOptions.TabIndex = 5
        Me.gbxResetSchemaOptions.TabStop = False
        Me.gbxResetSchemaOptions.Text = "Reset validation options"
        '
        'btnReset
        '
        Me.btnReset.Location = New System.Drawing.Point(160, 19)
        Me.btnReset.Name = "btnReset"
        Me.btnReset.Size = New System.Drawing.Size(131, 21)
        Me.btnReset.TabIndex = 1
        Me.btnReset.Text = "Reset"
        Me.btnReset.UseVisualStyleBackColor = True
        '
        'cbResetSchemaOptions
        '
        Me.cbResetSchemaOptions.FormattingEnabled = True
        Me.cbResetSchemaOptions.Items.AddRange(New Object() {"High Security", "Low Security"})
        Me.cbResetSchemaOptions.Location = New System.Drawing.Point(12, 20)
        Me.cbResetSchemaOptions.Name = "cbResetSchemaOptions"
        Me.cbResetSchemaOptions.Size = New System.Drawing.Size(142, 21)
        Me.cbResetSchemaOptions.TabIndex = 0
        Me.tipOptions.SetToolTip(Me.cbResetSchemaOptions, "Sets Schema Options for maximum or minimum security")
        '
        'chkAllowXmlAttributes
        '
        Me.chkAllowXmlAttributes.AutoSize = True
        Me.chkAllowXmlAttributes.Checked = True
        Me.chkAllowXmlAttributes.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkAllowXmlAttributes.Location = New System.Drawing.Point(6, 128)
        Me.chkAllowXmlAttributes.Name = "chkAllowXmlAttributes"
        Me.chkAllowXmlAttributes.Size = New System.Drawing.Size(118, 17)
        Me.chkAllowXmlAttributes.TabIndex = 4
        Me.chkAllowXmlAttributes.Text = "Allow Xml Attributes"
        Me.tipOptions.SetToolTip(Me.chkAllowXmlAttributes, "Allow xml:* attributes even if they are not defined in the schema. The attributes" & _
                " will be validated based on their data type. ")
        Me.chkAllowXmlAttributes.UseVisualStyleBackColor = True
        '
        'chkProcessIdentityConstraints
        '
        Me.chkProcessIdentityConstraints.AutoSize = True
        Me.chkProcessIdentityConstraints.Location = New System.Drawing.Point(6, 105)
        Me.chkProcessIdentityConstraints.Name = "chkProcessIdentityConstraints"
        Me.chkProcessIdentityConstraints.Size = New System.Drawing.Size(159, 17)
        Me.chkProcessIdentityConstraints.TabIndex = 3
        Me.chkProcessIdentityConstraints.Text = "Process Identity Constraints "
        Me.tipOptions.SetToolTip(Me.chkProcessIdentityConstraints, "Process identity constraints (xs:ID, xs:IDREF, xs:key, xs:keyref, xs:unique) enco" & _
                "untered during validation. ")
        Me.chkProcessIdentityConstraints.UseVisualStyleBackColor = True
        '
        'chkProcessSchemaLocation
        '
        Me.chkProcessSchemaLocation.AutoSize = True
        Me.chkProcessSchemaLocation.Location = New System.Drawing.Point(6, 83)
        Me.chkProcessSchemaLocation.Name = "chkProcessSchemaLocation"
        Me.chkProcessSchemaLocation.Size = New System.Drawing.Size(177, 17)
        Me.chkProcessSchemaLocation.TabIndex = 2
        Me.chkProcessSchemaLocation.Text = "Process Schema Location Hints"
        Me.tipOptions.SetToolTip(Me.chkProcessSchemaLocation, "Process schema location hints (xsi:schemaLocation, xsi:noNamespaceSchemaLocation)" & _
                " encountered during validation. ")
        Me.chkProcessSchemaLocation.UseVisualStyleBackColor = True
        '
        'chkProcessInlineSchemas
        '
        Me.chkProcessInlineSchemas.AutoSize = True
        Me.chkProcessInlineSchemas.Location = New System.Drawing.Point(6, 62)
        Me.chkProcessInlineSchemas.Name = "chkProcessInlineSchemas"
        Me.chkProcessInlineSchemas.Size = New System.Drawing.Size(139, 17)
        Me.chkProcessInlineSchemas.TabIndex = 1
        Me.chkProcessInlineSchemas.Text = "Process Inline Schemas"
        Me.tipOptions.SetToolTip(Me.chkProcessInlineSchemas, "Process inline schemas encountered during validation.")
        Me.chkProcessInlineSchemas.UseVisualStyleBackColor = True
        '
        'chkProhibitDtd
        '
        Me.chkProhibitDtd.AutoSize = True
        Me.chkProhibitDtd.Location = New System.Drawing.Point(5, 20)
        Me.chkProhibitDtd.Name = "chkProhibitDtd"
        Me.chkProhibitDtd.Size = New System.Drawing.Size(87, 17)
        Me.chkProhibitDtd.TabIndex = 0
        Me.chkProhibitDtd.Text = "Prohibit DTD"
        Me.tipOptions.SetToolTip(Me.chkProhibitDtd, "Blocks reading  XML file if it has a document type definition (DTD). ")
        Me.chkProhibitDtd.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(277, 476)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(51, 21)
        Me.btnCancel.TabIndex = 7
        Me.btnCancel.Text = "Cancel"
        Me.tipOptions.SetToolTip(Me.btnCancel, "Cancel changes and close dialog")
        Me.btnCancel.UseVisualStyleBackColor = False
        '
        'chkAllowUndeclaredEntity
        '
        Me.chkAllowUndeclaredEntity.AutoSize = True
        Me.chkAllowUndeclaredEntity.Location = New System.Drawing.Point(131, 136)
        Me.chkAllowUndeclaredEntity.Name = "chkAllowUndeclaredEntity"
        Me.chkAllowUndeclaredEntity.Size = New System.Drawing.Size(201, 17)
        Me.chkAllowUndeclaredEntity.TabIndex = 12
        Me.chkAllowUndeclaredEntity.Text = "Allow undeclared entities on file open"
        Me.tipOptions.SetToolTip(Me.chkAllowUndeclaredEntity, "Allows html entites like &nbsp; and entities not declared in a DTD.")
        Me.chkAllowUndeclaredEntity.UseVisualStyleBackColor = True
        Me.chkAllowUndeclaredEntity.Visible = False
        '
        'chkIllegal
        '
        Me.chkIllegal.AutoSize = True
        Me.chkIllegal.Location = New System.Drawing.Point(15, 115)
        Me.chkIllegal.Name = "chkIllegal"
        Me.chkIllegal.Size = New System.Drawing.Size(208, 17)
        Me.chkIllegal.TabIndex = 11
        Me.chkIllegal.Text = "Do not check characters on file open. "
        Me.tipOptions.SetToolTip(Me.chkIllegal, "Stops reading XML if a character is not in the range of allowed XML charactes lik" & _
                "e &#14; Recommended if file will be saved.")
        Me.chkIllegal.UseVisualStyleBackColor = True
        Me.chkIllegal.Visible = False
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(152, 477)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(43, 19)
        Me.btnOK.TabIndex = 13
        Me.btnOK.Text = "OK"
        Me.tipOptions.SetToolTip(Me.btnOK, "Save changes and close dialog")
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'chkDisplayXmlPaths
        '
        Me.chkDisplayXmlPaths.AutoSize = True
        Me.chkDisplayXmlPaths.Location = New System.Drawing.Point(15, 75)
        Me.chkDisplayXmlPaths.Name = "chkDisplayXmlPaths"
        Me.chkDisplayXmlPaths.Size = New System.Drawing.Size(208, 17)
        Me.chkDisplayXmlPaths.TabIndex = 14
        Me.chkDisplayXmlPaths.Text = "Process XML Paths (requires file open)"
        Me.tipOptions.SetToolTip(Me.chkDisplayXmlPaths, "Enables features that display XML Paths, such as Path Navigator. It may slow pars" & _
                "ing of large XML files first time opened.")
        Me.chkDisplayXmlPaths.UseVisualStyleBackColor = True
        '
        'chkXmlPathTooltip
        '
        Me.chkXmlPathTooltip.AutoSize = True
        Me.chkXmlPathTooltip.Location = New System.Drawing.Point(15, 95)
        Me.chkXmlPathTooltip.Name = "chkXmlPathTooltip"
        Me.chkXmlPathTooltip.Size = New System.Drawing.Size(212, 17)
        Me.chkXmlPathTooltip.TabIndex = 15
        Me.chkXmlPathTooltip.Text = "Show XML Path tooltip in the treeview. "
        Me.tipOptions.SetToolTip(Me.chkXmlPathTooltip, "Shows the XML path of the selected node in treeview as a tooltip.  Process XML Pa" & _
                "ths must also be checked.")
        Me.chkXmlPathTooltip.UseVisualStyleBackColor = True
        '
        'chkOptimizeParsing
        '
        Me.chkOptimizeParsing.AutoSize = True
        Me.chkOptimizeParsing.Location = New System.Drawing.Point(15, 53)
        Me.chkOptimizeParsing.Name = "chkOptimizeParsing"
        Me.chkOptimizeParsing.Size = New System.Drawing.Size(321, 17)
        Me.chkOptimizeParsing.TabIndex = 8
        Me.chkOptimizeParsing.Text = "Optimize XML parsing for  large number of unique node names."
        Me.chkOptimizeParsing.UseVisualStyleBackColor = True
        '
        'Options
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(345, 506)
        Me.Controls.Add(Me.chkXmlPathTooltip)
        Me.Controls.Add(Me.chkDisplayXmlPaths)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.chkAllowUndeclaredEntity)
        Me.Controls.Add(Me.chkIllegal)
        Me.Controls.Add(Me.chkOptimizeParsing)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.panel1)
        Me.Controls.Add(Me.gbxDefaultEncoding)
        Me.Controls.Add(Me.chkInsertNewline)
        Me.Controls.Add(Me.chkQuoteChar)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Options"
        Me.Text = "TalteNex Options"
        Me.gbxDefaultEncoding.ResumeLayout(False)
        Me.gbxDefaultEncoding.PerformLayout()
        Me.panel1.ResumeLayout(False)
        Me.gbxSchemaOptions.ResumeLayout(False)
        Me.gbxSchemaOptions.PerformLayout()
        Me.gbxResetSchemaOptions.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Private WithEvents chkQuoteChar As System.Windows.Forms.CheckBox
    Private WithEvents chkInsertNewline As System.Windows.Forms.CheckBox
    Private WithEvents gbxDefaultEncoding As System.Windows.Forms.GroupBox
    Private WithEvents rbiso8859 As System.Windows.Forms.RadioButton
    Private WithEvents rbutf16 As System.Windows.Forms.RadioButton
    Private WithEvents rbutf8 As System.Windows.Forms.RadioButton
    Private WithEvents panel1 As System.Windows.Forms.Panel
    Private WithEvents gbxSchemaOptions As System.Windows.Forms.GroupBox
    Private WithEvents chkProcessInlineSchemas As System.Windows.Forms.CheckBox
    Private WithEvents chkProcessSchemaLocation As System.Windows.Forms.CheckBox
    Private WithEvents chkProcessIdentityConstraints As System.Windows.Forms.CheckBox
    Private WithEvents chkProhibitDtd As System.Windows.Forms.CheckBox
    Private WithEvents chkAllowXmlAttributes As System.Windows.Forms.CheckBox
    Private WithEvents tipOptions As System.Windows.Forms.ToolTip
    Private WithEvents btnCancel As System.Windows.Forms.Button
    Private WithEvents gbxResetSchemaOptions As System.Windows.Forms.GroupBox
    Private WithEvents btnReset As System.Windows.Forms.Button
    Private WithEvents cbResetSchemaOptions As System.Windows.Forms.ComboBox
    Private WithEvents chkIgnoreDtd As System.Windows.Forms.CheckBox
    Private WithEvents chkValidateOnOpen As System.Windows.Forms.CheckBox
    Private WithEvents chkOptimizeParsing As System.Windows.Forms.CheckBox
    Private WithEvents chkIllegal As System.Windows.Forms.CheckBox
    Private WithEvents chkAllowUndeclaredEntity As System.Windows.Forms.CheckBox
    Private WithEvents chkResetIgnoreDTD As System.Windows.Forms.CheckBox
    Private WithEvents btnOK As System.Windows.Forms.Button
    Private WithEvents chkDisplayXmlPaths As System.Windows.Forms.CheckBox
    Private WithEvents chkXmlPathTooltip As System.Windows.Forms.CheckBox
End Class
