Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.  
	'Do not modify it using the code editor.
	Private Sub InitializeComponent()
		Me.components = New System.ComponentModel.Container()
		Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
		Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
		Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
		Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
		Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
		Me.menuStrip1 = New System.Windows.Forms.MenuStrip()
		Me.FileMenuItem = New System.Windows.Forms.ToolStripMenuItem()
		Me.File_New = New System.Windows.Forms.ToolStripMenuItem()
		Me.File_OpenMenuItem = New System.Windows.Forms.ToolStripMenuItem()
		Me.File_OpenSourceView = New System.Windows.Forms.ToolStripMenuItem()
		Me.File_Close = New System.Windows.Forms.ToolStripMenuItem()
		Me.File_Save = New System.Windows.Forms.ToolStripMenuItem()
		Me.File_SaveAs = New System.Windows.Forms.ToolStripMenuItem()
		Me.File_Exit = New System.Windows.Forms.ToolStripMenuItem()
		Me.EditMenuItem = New System.Windows.Forms.ToolStripMenuItem()
		Me.Edit_Copy = New System.Windows.Forms.ToolStripMenuItem()
		Me.Edit_Cut = New System.Windows.Forms.ToolStripMenuItem()
		Me.Edit_Paste = New System.Windows.Forms.ToolStripMenuItem()
		Me.Edit_PasteOption = New System.Windows.Forms.ToolStripMenuItem()
		Me.Edit_FindText = New System.Windows.Forms.ToolStripMenuItem()
		Me.Edit_FindNext = New System.Windows.Forms.ToolStripMenuItem()
		Me.Edit_DeleteAttribute = New System.Windows.Forms.ToolStripMenuItem()
		Me.Edit_RenameAttribute = New System.Windows.Forms.ToolStripMenuItem()
		Me.Edit_RenameElement = New System.Windows.Forms.ToolStripMenuItem()
		Me.Edit_GoTo = New System.Windows.Forms.ToolStripMenuItem()
		Me.Edit_GoToNode = New System.Windows.Forms.ToolStripMenuItem()
		Me.Edit_Xmldeclaration = New System.Windows.Forms.ToolStripMenuItem()
		Me.Edit_EolConversion = New System.Windows.Forms.ToolStripMenuItem()
		Me.Edit_Eol_win = New System.Windows.Forms.ToolStripMenuItem()
		Me.Edit_Eol_unix = New System.Windows.Forms.ToolStripMenuItem()
		Me.Edit_Eol_remove = New System.Windows.Forms.ToolStripMenuItem()
		Me.InsertMenuItem = New System.Windows.Forms.ToolStripMenuItem()
		Me.Insert_Element = New System.Windows.Forms.ToolStripMenuItem()
		Me.Insert_Element_After = New System.Windows.Forms.ToolStripMenuItem()
		Me.Insert_Element_Before = New System.Windows.Forms.ToolStripMenuItem()
		Me.Insert_Element_Child = New System.Windows.Forms.ToolStripMenuItem()
		Me.Insert_Attribute = New System.Windows.Forms.ToolStripMenuItem()
		Me.Insert_Comment = New System.Windows.Forms.ToolStripMenuItem()
		Me.Insert_Comment_After = New System.Windows.Forms.ToolStripMenuItem()
		Me.Insert_Comment_Before = New System.Windows.Forms.ToolStripMenuItem()
		Me.Insert_Comment_Child = New System.Windows.Forms.ToolStripMenuItem()
		Me.Insert_Cdata = New System.Windows.Forms.ToolStripMenuItem()
		Me.Insert_Cdata_After = New System.Windows.Forms.ToolStripMenuItem()
		Me.Insert_Cdata_Before = New System.Windows.Forms.ToolStripMenuItem()
		Me.Insert_Cdata_Child = New System.Windows.Forms.ToolStripMenuItem()
		Me.Insert_ProcessingInstruction = New System.Windows.Forms.ToolStripMenuItem()
		Me.Insert_PI_After = New System.Windows.Forms.ToolStripMenuItem()
		Me.Insert_PI_Before = New System.Windows.Forms.ToolStripMenuItem()
		Me.Insert_PI_Child = New System.Windows.Forms.ToolStripMenuItem()
		Me.Insert_XmlDeclaration = New System.Windows.Forms.ToolStripMenuItem()
		Me.Insert_Fragment = New System.Windows.Forms.ToolStripMenuItem()
		Me.Insert_Root = New System.Windows.Forms.ToolStripMenuItem()
		Me.SchemaMenuItem = New System.Windows.Forms.ToolStripMenuItem()
		Me.Schema_File = New System.Windows.Forms.ToolStripMenuItem()
		Me.Schema_Validate = New System.Windows.Forms.ToolStripMenuItem()
		Me.Close_Schema = New System.Windows.Forms.ToolStripMenuItem()
		Me.Create_Schema = New System.Windows.Forms.ToolStripMenuItem()
		Me.XpathMenuItem = New System.Windows.Forms.ToolStripMenuItem()
		Me.mnuNewXpath = New System.Windows.Forms.ToolStripMenuItem()
		Me.ToolsMenuItem = New System.Windows.Forms.ToolStripMenuItem()
		Me.Tools_RemoveIllegalChars = New System.Windows.Forms.ToolStripMenuItem()
		Me.Tools_ConvertDateTime = New System.Windows.Forms.ToolStripMenuItem()
		Me.Tools_DeleteRange = New System.Windows.Forms.ToolStripMenuItem()
		Me.Tools_DeleteRange_Begin = New System.Windows.Forms.ToolStripMenuItem()
		Me.Tools_DeleteRange_End = New System.Windows.Forms.ToolStripMenuItem()
		Me.Tools_DeleteRange_Delete = New System.Windows.Forms.ToolStripMenuItem()
		Me.Tools_DeleteRange_Clear = New System.Windows.Forms.ToolStripMenuItem()
		Me.tools_ViewSource = New System.Windows.Forms.ToolStripMenuItem()
		Me.tools_Xslt = New System.Windows.Forms.ToolStripMenuItem()
		Me.toolsViewPaths = New System.Windows.Forms.ToolStripMenuItem()
		Me.OptionsMenuItem = New System.Windows.Forms.ToolStripMenuItem()
		Me.HelpMenuItem = New System.Windows.Forms.ToolStripMenuItem()
		Me.HelpContents = New System.Windows.Forms.ToolStripMenuItem()
		Me.HelpTips = New System.Windows.Forms.ToolStripMenuItem()
		Me.HelpAbout = New System.Windows.Forms.ToolStripMenuItem()
		Me.Register = New System.Windows.Forms.ToolStripMenuItem()
		Me.HelpFeedback = New System.Windows.Forms.ToolStripMenuItem()
		Me.helpPurchase = New System.Windows.Forms.ToolStripMenuItem()
		Me.mnuXpathQuery = New System.Windows.Forms.ToolStripMenuItem()
		Me.splitContainer1 = New System.Windows.Forms.SplitContainer()
		Me.splitContainer2 = New System.Windows.Forms.SplitContainer()
		Me.splitContainer3 = New System.Windows.Forms.SplitContainer()
		Me.splitContainer5 = New System.Windows.Forms.SplitContainer()
		Me.xtv = New TreeViewEx()
		Me.hScroll = New System.Windows.Forms.HScrollBar()
		Me.vScroll = New System.Windows.Forms.VScrollBar()
		Me.gbx = New System.Windows.Forms.Panel()
		Me.splitHorz = New System.Windows.Forms.SplitContainer()
		Me.toolStrip1 = New System.Windows.Forms.ToolStrip()
		Me.newToolStripButton = New System.Windows.Forms.ToolStripButton()
		Me.openToolStripButton = New System.Windows.Forms.ToolStripButton()
		Me.TextViewToolStripButton = New System.Windows.Forms.ToolStripButton()
		Me.saveToolStripButton = New System.Windows.Forms.ToolStripButton()
		Me.toolStripSeparator = New System.Windows.Forms.ToolStripSeparator()
		Me.cutToolStripButton = New System.Windows.Forms.ToolStripButton()
		Me.copyToolStripButton = New System.Windows.Forms.ToolStripButton()
		Me.pasteToolStripButton = New System.Windows.Forms.ToolStripButton()
		Me.toolStripSeparator4 = New System.Windows.Forms.ToolStripSeparator()
		Me.findStripButton = New System.Windows.Forms.ToolStripButton()
		Me.FindTexttoolStripButton = New System.Windows.Forms.ToolStripButton()
		Me.toolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
		Me.precedingPathtoolStripButton = New System.Windows.Forms.ToolStripButton()
		Me.nextPathtoolStripButton = New System.Windows.Forms.ToolStripButton()
		Me.toolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
		Me.ExpandtoolStripButton = New System.Windows.Forms.ToolStripButton()
		Me.CollapsetoolStripButton = New System.Windows.Forms.ToolStripButton()
		Me.toolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator()
		Me.SaveFragmenttoolStripButton = New System.Windows.Forms.ToolStripButton()
		Me.recentFilesCombo = New System.Windows.Forms.ComboBox()
		Me.splitContainer4 = New System.Windows.Forms.SplitContainer()
		Me.errorGrid = New System.Windows.Forms.DataGridView()
		Me.Column1 = New System.Windows.Forms.DataGridViewTextBoxColumn()
		Me.statusStrip1 = New System.Windows.Forms.StatusStrip()
		Me.Filename = New System.Windows.Forms.ToolStripStatusLabel()
		Me.Nodes = New System.Windows.Forms.ToolStripStatusLabel()
		Me.FilesizeLabel = New System.Windows.Forms.ToolStripStatusLabel()
		Me.Schemaname = New System.Windows.Forms.ToolStripStatusLabel()
		Me.EncodingName = New System.Windows.Forms.ToolStripStatusLabel()
		Me.LoadingIndicator = New System.Windows.Forms.ToolStripStatusLabel()
		Me.toolStripProgressBar = New System.Windows.Forms.ToolStripProgressBar()
		Me.Deleted = New System.Windows.Forms.ToolStripStatusLabel()
		Me.textBox1 = New System.Windows.Forms.TextBox()
		Me.label1 = New System.Windows.Forms.Label()
		Me.textBox2 = New System.Windows.Forms.RichTextBox()
		Me.toolTip1 = New System.Windows.Forms.ToolTip(Me.components)
		Me.menuStrip1.SuspendLayout
		Me.splitContainer1.Panel1.SuspendLayout
		Me.splitContainer1.Panel2.SuspendLayout
		Me.splitContainer1.SuspendLayout
		Me.splitContainer2.Panel1.SuspendLayout
		Me.splitContainer2.Panel2.SuspendLayout
		Me.splitContainer2.SuspendLayout
		Me.splitContainer3.Panel1.SuspendLayout
		Me.splitContainer3.Panel2.SuspendLayout
		Me.splitContainer3.SuspendLayout
		Me.splitContainer5.Panel1.SuspendLayout
		Me.splitContainer5.Panel2.SuspendLayout
		Me.splitContainer5.SuspendLayout
		Me.splitHorz.Panel1.SuspendLayout
		Me.splitHorz.Panel2.SuspendLayout
		Me.splitHorz.SuspendLayout
		Me.toolStrip1.SuspendLayout
		Me.splitContainer4.Panel1.SuspendLayout
		Me.splitContainer4.Panel2.SuspendLayout
		Me.splitContainer4.SuspendLayout
		CType(Me.errorGrid,System.ComponentModel.ISupportInitialize).BeginInit
		Me.statusStrip1.SuspendLayout
		Me.SuspendLayout
		'
		'menuStrip1
		'
		Me.menuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FileMenuItem, Me.EditMenuItem, Me.InsertMenuItem, Me.SchemaMenuItem, Me.XpathMenuItem, Me.ToolsMenuItem, Me.OptionsMenuItem, Me.HelpMenuItem})
		Me.menuStrip1.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.HorizontalStackWithOverflow
		Me.menuStrip1.Location = New System.Drawing.Point(0, 0)
		Me.menuStrip1.Name = "menuStrip1"
		Me.menuStrip1.ShowItemToolTips = true
		Me.menuStrip1.Size = New System.Drawing.Size(701, 24)
		Me.menuStrip1.TabIndex = 1
		Me.menuStrip1.Text = "menuStrip1"
		'
		'FileMenuItem
		'
		Me.FileMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.File_New, Me.File_OpenMenuItem, Me.File_OpenSourceView, Me.File_Close, Me.File_Save, Me.File_SaveAs, Me.File_Exit})
		Me.FileMenuItem.Name = "FileMenuItem"
		Me.FileMenuItem.ShortcutKeys = CType((System.Windows.Forms.Keys.Alt Or System.Windows.Forms.Keys.F),System.Windows.Forms.Keys)
		Me.FileMenuItem.Size = New System.Drawing.Size(37, 20)
		Me.FileMenuItem.Text = "&File"
		Me.FileMenuItem.ToolTipText = "File"
		'
		'File_New
		'
		Me.File_New.Name = "File_New"
		Me.File_New.Size = New System.Drawing.Size(179, 22)
		Me.File_New.Text = "&New"
		Me.File_New.ToolTipText = "Create a new XML file"
		AddHandler Me.File_New.Click, AddressOf Me.FileNew_Click
		'
		'File_OpenMenuItem
		'
		Me.File_OpenMenuItem.Name = "File_OpenMenuItem"
		Me.File_OpenMenuItem.Size = New System.Drawing.Size(179, 22)
		Me.File_OpenMenuItem.Text = "&Open in TreeView"
		Me.File_OpenMenuItem.ToolTipText = "Open XML in Writable TreeView"
		AddHandler Me.File_OpenMenuItem.Click, AddressOf Me.FileOpen_Click
		'
		'File_OpenSourceView
		'
		Me.File_OpenSourceView.Name = "File_OpenSourceView"
		Me.File_OpenSourceView.Size = New System.Drawing.Size(179, 22)
		Me.File_OpenSourceView.Text = "Open in Text &Viewer"
		Me.File_OpenSourceView.ToolTipText = "Open in Read-only Viewer"
		AddHandler Me.File_OpenSourceView.Click, AddressOf Me.ViewEditSourceClick
		'
		'File_Close
		'
		Me.File_Close.Name = "File_Close"
		Me.File_Close.Size = New System.Drawing.Size(179, 22)
		Me.File_Close.Text = "&Close"
		Me.File_Close.ToolTipText = "Close the current file"
		AddHandler Me.File_Close.Click, AddressOf Me.FileClose_Click
		'
		'File_Save
		'
		Me.File_Save.Name = "File_Save"
		Me.File_Save.Size = New System.Drawing.Size(179, 22)
		Me.File_Save.Text = "&Save"
		Me.File_Save.ToolTipText = "Save the current file"
		AddHandler Me.File_Save.Click, AddressOf Me.FileSave_Click
		'
		'File_SaveAs
		'
		Me.File_SaveAs.Name = "File_SaveAs"
		Me.File_SaveAs.Size = New System.Drawing.Size(179, 22)
		Me.File_SaveAs.Text = "Save &As"
		Me.File_SaveAs.ToolTipText = "Save the current file with a different name"
		AddHandler Me.File_SaveAs.Click, AddressOf Me.FileSaveAs_Click
		'
		'File_Exit
		'
		Me.File_Exit.Name = "File_Exit"
		Me.File_Exit.Size = New System.Drawing.Size(179, 22)
		Me.File_Exit.Text = "E&xit"
		Me.File_Exit.ToolTipText = "Close the application"
		AddHandler Me.File_Exit.Click, AddressOf Me.Exit_Clicked
		'
		'EditMenuItem
		'
		Me.EditMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.Edit_Copy, Me.Edit_Cut, Me.Edit_Paste, Me.Edit_PasteOption, Me.Edit_FindText, Me.Edit_FindNext, Me.Edit_DeleteAttribute, Me.Edit_RenameAttribute, Me.Edit_RenameElement, Me.Edit_GoTo, Me.Edit_GoToNode, Me.Edit_Xmldeclaration, Me.Edit_EolConversion})
		Me.EditMenuItem.Name = "EditMenuItem"
		Me.EditMenuItem.ShortcutKeys = CType((System.Windows.Forms.Keys.Alt Or System.Windows.Forms.Keys.E),System.Windows.Forms.Keys)
		Me.EditMenuItem.Size = New System.Drawing.Size(39, 20)
		Me.EditMenuItem.Text = "&Edit"
		Me.EditMenuItem.ToolTipText = "Edit"
		'
		'Edit_Copy
		'
		Me.Edit_Copy.Name = "Edit_Copy"
		Me.Edit_Copy.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.C),System.Windows.Forms.Keys)
		Me.Edit_Copy.Size = New System.Drawing.Size(235, 22)
		Me.Edit_Copy.Text = "&Copy"
		Me.Edit_Copy.ToolTipText = "Copy selected node"
		AddHandler Me.Edit_Copy.Click, AddressOf Me.Copy_Clicked
		'
		'Edit_Cut
		'
		Me.Edit_Cut.Name = "Edit_Cut"
		Me.Edit_Cut.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.X),System.Windows.Forms.Keys)
		Me.Edit_Cut.Size = New System.Drawing.Size(235, 22)
		Me.Edit_Cut.Text = "Cu&t"
		Me.Edit_Cut.ToolTipText = "Delete selected node"
		AddHandler Me.Edit_Cut.Click, AddressOf Me.Cut_Clicked
		'
		'Edit_Paste
		'
		Me.Edit_Paste.Enabled = false
		Me.Edit_Paste.Name = "Edit_Paste"
		Me.Edit_Paste.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.V),System.Windows.Forms.Keys)
		Me.Edit_Paste.Size = New System.Drawing.Size(235, 22)
		Me.Edit_Paste.Text = "&Paste"
		Me.Edit_Paste.ToolTipText = "Paste the last copied node "
		AddHandler Me.Edit_Paste.Click, AddressOf Me.Paste_Clicked
		'
		'Edit_PasteOption
		'
		Me.Edit_PasteOption.AutoToolTip = true
		Me.Edit_PasteOption.Checked = true
		Me.Edit_PasteOption.CheckOnClick = true
		Me.Edit_PasteOption.CheckState = System.Windows.Forms.CheckState.Checked
		Me.Edit_PasteOption.Name = "Edit_PasteOption"
		Me.Edit_PasteOption.Size = New System.Drawing.Size(235, 22)
		Me.Edit_PasteOption.Text = "Paste Overwrites"
		Me.Edit_PasteOption.ToolTipText = "Indicates if paste operation appends to or repaces the selected item"
		AddHandler Me.Edit_PasteOption.Click, AddressOf Me.PasteOption_Clicked
		'
		'Edit_FindText
		'
		Me.Edit_FindText.Name = "Edit_FindText"
		Me.Edit_FindText.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.F),System.Windows.Forms.Keys)
		Me.Edit_FindText.Size = New System.Drawing.Size(235, 22)
		Me.Edit_FindText.Text = "Text Search-Replace"
		Me.Edit_FindText.ToolTipText = "Find  & replace text with XML options"
		AddHandler Me.Edit_FindText.Click, AddressOf Me.Find_Click
		'
		'Edit_FindNext
		'
		Me.Edit_FindNext.Name = "Edit_FindNext"
		Me.Edit_FindNext.ShortcutKeys = System.Windows.Forms.Keys.F3
		Me.Edit_FindNext.Size = New System.Drawing.Size(235, 22)
		Me.Edit_FindNext.Text = "Search-replace &Next "
		Me.Edit_FindNext.ToolTipText = "Contine Last Text or XPATH Find"
		AddHandler Me.Edit_FindNext.Click, AddressOf Me.FindNext_Clicked
		'
		'Edit_DeleteAttribute
		'
		Me.Edit_DeleteAttribute.Enabled = false
		Me.Edit_DeleteAttribute.Name = "Edit_DeleteAttribute"
		Me.Edit_DeleteAttribute.Size = New System.Drawing.Size(235, 22)
		Me.Edit_DeleteAttribute.Text = "&Delete Attribute"
		Me.Edit_DeleteAttribute.ToolTipText = "Deletes Selected Attribute "
		AddHandler Me.Edit_DeleteAttribute.Click, AddressOf Me.DeleteAttribute
		'
		'Edit_RenameAttribute
		'
		Me.Edit_RenameAttribute.Enabled = false
		Me.Edit_RenameAttribute.Name = "Edit_RenameAttribute"
		Me.Edit_RenameAttribute.Size = New System.Drawing.Size(235, 22)
		Me.Edit_RenameAttribute.Text = "Rename Attribute"
		Me.Edit_RenameAttribute.ToolTipText = "Attribute Textbox Must be Selected"
		AddHandler Me.Edit_RenameAttribute.Click, AddressOf Me.RenameAttribute_Click
		'
		'Edit_RenameElement
		'
		Me.Edit_RenameElement.Enabled = false
		Me.Edit_RenameElement.Name = "Edit_RenameElement"
		Me.Edit_RenameElement.Size = New System.Drawing.Size(235, 22)
		Me.Edit_RenameElement.Text = "&Rename Element"
		AddHandler Me.Edit_RenameElement.Click, AddressOf Me.RenameElement_Click
		'
		'Edit_GoTo
		'
		Me.Edit_GoTo.Name = "Edit_GoTo"
		Me.Edit_GoTo.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.G),System.Windows.Forms.Keys)
		Me.Edit_GoTo.Size = New System.Drawing.Size(235, 22)
		Me.Edit_GoTo.Text = "Go To Start or End Tag"
		Me.Edit_GoTo.ToolTipText = "Go to End Tag or Vice Versa"
		AddHandler Me.Edit_GoTo.Click, AddressOf Me.GotoStartEndTag
		'
		'Edit_GoToNode
		'
		Me.Edit_GoToNode.Name = "Edit_GoToNode"
		Me.Edit_GoToNode.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.N),System.Windows.Forms.Keys)
		Me.Edit_GoToNode.Size = New System.Drawing.Size(235, 22)
		Me.Edit_GoToNode.Text = "Go to  tree node"
		Me.Edit_GoToNode.ToolTipText = "Specify a tree node by its absolute sequence number"
		AddHandler Me.Edit_GoToNode.Click, AddressOf Me.GoToNodeClick
		'
		'Edit_Xmldeclaration
		'
		Me.Edit_Xmldeclaration.Name = "Edit_Xmldeclaration"
		Me.Edit_Xmldeclaration.Size = New System.Drawing.Size(235, 22)
		Me.Edit_Xmldeclaration.Text = "XmlDeclaration"
		Me.Edit_Xmldeclaration.ToolTipText = "Modify XmlDeclaration node"
		AddHandler Me.Edit_Xmldeclaration.Click, AddressOf Me.EditDeclaration_Click
		'
		'Edit_EolConversion
		'
		Me.Edit_EolConversion.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.Edit_Eol_win, Me.Edit_Eol_unix, Me.Edit_Eol_remove})
		Me.Edit_EolConversion.Name = "Edit_EolConversion"
		Me.Edit_EolConversion.Size = New System.Drawing.Size(235, 22)
		Me.Edit_EolConversion.Text = "EOL Conversion"
		Me.Edit_EolConversion.ToolTipText = "End-of-line conversion when file is saved"
		'
		'Edit_Eol_win
		'
		Me.Edit_Eol_win.CheckOnClick = true
		Me.Edit_Eol_win.Name = "Edit_Eol_win"
		Me.Edit_Eol_win.Size = New System.Drawing.Size(244, 22)
		Me.Edit_Eol_win.Text = "Carriage return + line feed [\r\n]"
		Me.Edit_Eol_win.ToolTipText = "Convert line endings to carriage return + line feed [Windows standard]"
		AddHandler Me.Edit_Eol_win.Click, AddressOf Me.WindowsLineEndingsClick
		'
		'Edit_Eol_unix
		'
		Me.Edit_Eol_unix.Checked = true
		Me.Edit_Eol_unix.CheckOnClick = true
		Me.Edit_Eol_unix.CheckState = System.Windows.Forms.CheckState.Checked
		Me.Edit_Eol_unix.Name = "Edit_Eol_unix"
		Me.Edit_Eol_unix.Size = New System.Drawing.Size(244, 22)
		Me.Edit_Eol_unix.Text = "Line Feed Only [\n]"
		Me.Edit_Eol_unix.ToolTipText = "Convert line endings to line feed only [Unix, XML standard] -default setting"
		AddHandler Me.Edit_Eol_unix.Click, AddressOf Me.UnixLineEndingsClick
		'
		'Edit_Eol_remove
		'
		Me.Edit_Eol_remove.CheckOnClick = true
		Me.Edit_Eol_remove.Name = "Edit_Eol_remove"
		Me.Edit_Eol_remove.Size = New System.Drawing.Size(244, 22)
		Me.Edit_Eol_remove.Text = "Remove line endings"
		Me.Edit_Eol_remove.ToolTipText = "Removes all carriage returns and line feeds"
		AddHandler Me.Edit_Eol_remove.Click, AddressOf Me.NoLineEndingsClick
		'
		'InsertMenuItem
		'
		Me.InsertMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.Insert_Element, Me.Insert_Attribute, Me.Insert_Comment, Me.Insert_Cdata, Me.Insert_ProcessingInstruction, Me.Insert_XmlDeclaration, Me.Insert_Fragment, Me.Insert_Root})
		Me.InsertMenuItem.Name = "InsertMenuItem"
		Me.InsertMenuItem.ShortcutKeys = CType((System.Windows.Forms.Keys.Alt Or System.Windows.Forms.Keys.I),System.Windows.Forms.Keys)
		Me.InsertMenuItem.Size = New System.Drawing.Size(48, 20)
		Me.InsertMenuItem.Text = "&Insert"
		Me.InsertMenuItem.ToolTipText = "Insert Nodes"
		'
		'Insert_Element
		'
		Me.Insert_Element.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.Insert_Element_After, Me.Insert_Element_Before, Me.Insert_Element_Child})
		Me.Insert_Element.Name = "Insert_Element"
		Me.Insert_Element.Size = New System.Drawing.Size(191, 22)
		Me.Insert_Element.Text = "Element"
		'
		'Insert_Element_After
		'
		Me.Insert_Element_After.Name = "Insert_Element_After"
		Me.Insert_Element_After.Size = New System.Drawing.Size(108, 22)
		Me.Insert_Element_After.Text = "After"
		AddHandler Me.Insert_Element_After.Click, AddressOf Me.InsertElementAfter_Clicked
		'
		'Insert_Element_Before
		'
		Me.Insert_Element_Before.Name = "Insert_Element_Before"
		Me.Insert_Element_Before.Size = New System.Drawing.Size(108, 22)
		Me.Insert_Element_Before.Text = "Before"
		AddHandler Me.Insert_Element_Before.Click, AddressOf Me.InsertElementBefore_Clicked
		'
		'Insert_Element_Child
		'
		Me.Insert_Element_Child.Name = "Insert_Element_Child"
		Me.Insert_Element_Child.Size = New System.Drawing.Size(108, 22)
		Me.Insert_Element_Child.Text = "Child"
		AddHandler Me.Insert_Element_Child.Click, AddressOf Me.InsertElementChild_Clicked
		'
		'Insert_Attribute
		'
		Me.Insert_Attribute.Name = "Insert_Attribute"
		Me.Insert_Attribute.Size = New System.Drawing.Size(191, 22)
		Me.Insert_Attribute.Text = "Attri&bute"
		Me.Insert_Attribute.ToolTipText = "Insert an attribute into the selected element"
		AddHandler Me.Insert_Attribute.Click, AddressOf Me.InsertAttribute_Clicked
		'
		'Insert_Comment
		'
		Me.Insert_Comment.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.Insert_Comment_After, Me.Insert_Comment_Before, Me.Insert_Comment_Child})
		Me.Insert_Comment.Name = "Insert_Comment"
		Me.Insert_Comment.Size = New System.Drawing.Size(191, 22)
		Me.Insert_Comment.Text = "Comment"
		'
		'Insert_Comment_After
		'
		Me.Insert_Comment_After.Name = "Insert_Comment_After"
		Me.Insert_Comment_After.Size = New System.Drawing.Size(108, 22)
		Me.Insert_Comment_After.Text = "After"
		AddHandler Me.Insert_Comment_After.Click, AddressOf Me.InsertCommentAfter_Clicked
		'
		'Insert_Comment_Before
		'
		Me.Insert_Comment_Before.Name = "Insert_Comment_Before"
		Me.Insert_Comment_Before.Size = New System.Drawing.Size(108, 22)
		Me.Insert_Comment_Before.Text = "Before"
		AddHandler Me.Insert_Comment_Before.Click, AddressOf Me.InsertCommentBefore_Clicked
		'
		'Insert_Comment_Child
		'
		Me.Insert_Comment_Child.Name = "Insert_Comment_Child"
		Me.Insert_Comment_Child.Size = New System.Drawing.Size(108, 22)
		Me.Insert_Comment_Child.Text = "Child"
		AddHandler Me.Insert_Comment_Child.Click, AddressOf Me.InsertCommentChild_Clicked
		'
		'Insert_Cdata
		'
		Me.Insert_Cdata.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.Insert_Cdata_After, Me.Insert_Cdata_Before, Me.Insert_Cdata_Child})
		Me.Insert_Cdata.Name = "Insert_Cdata"
		Me.Insert_Cdata.Size = New System.Drawing.Size(191, 22)
		Me.Insert_Cdata.Text = "CDATA"
		'
		'Insert_Cdata_After
		'
		Me.Insert_Cdata_After.Name = "Insert_Cdata_After"
		Me.Insert_Cdata_After.Size = New System.Drawing.Size(108, 22)
		Me.Insert_Cdata_After.Text = "After"
		AddHandler Me.Insert_Cdata_After.Click, AddressOf Me.InsertCdataAfter_Clicked
		'
		'Insert_Cdata_Before
		'
		Me.Insert_Cdata_Before.Name = "Insert_Cdata_Before"
		Me.Insert_Cdata_Before.Size = New System.Drawing.Size(108, 22)
		Me.Insert_Cdata_Before.Text = "Before"
		AddHandler Me.Insert_Cdata_Before.Click, AddressOf Me.InsertCdataBefore_Clicked
		'
		'Insert_Cdata_Child
		'
		Me.Insert_Cdata_Child.Name = "Insert_Cdata_Child"
		Me.Insert_Cdata_Child.Size = New System.Drawing.Size(108, 22)
		Me.Insert_Cdata_Child.Text = "Child"
		AddHandler Me.Insert_Cdata_Child.Click, AddressOf Me.InsertCdataChild_Clicked
		'
		'Insert_ProcessingInstruction
		'
		Me.Insert_ProcessingInstruction.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.Insert_PI_After, Me.Insert_PI_Before, Me.Insert_PI_Child})
		Me.Insert_ProcessingInstruction.Name = "Insert_ProcessingInstruction"
		Me.Insert_ProcessingInstruction.Size = New System.Drawing.Size(191, 22)
		Me.Insert_ProcessingInstruction.Text = "Processing Instruction"
		'
		'Insert_PI_After
		'
		Me.Insert_PI_After.Name = "Insert_PI_After"
		Me.Insert_PI_After.Size = New System.Drawing.Size(108, 22)
		Me.Insert_PI_After.Text = "After"
		AddHandler Me.Insert_PI_After.Click, AddressOf Me.InsertPIAfter_Clicked
		'
		'Insert_PI_Before
		'
		Me.Insert_PI_Before.Name = "Insert_PI_Before"
		Me.Insert_PI_Before.Size = New System.Drawing.Size(108, 22)
		Me.Insert_PI_Before.Text = "Before"
		AddHandler Me.Insert_PI_Before.Click, AddressOf Me.InsertPIBefore_Clicked
		'
		'Insert_PI_Child
		'
		Me.Insert_PI_Child.Name = "Insert_PI_Child"
		Me.Insert_PI_Child.Size = New System.Drawing.Size(108, 22)
		Me.Insert_PI_Child.Text = "Child"
		AddHandler Me.Insert_PI_Child.Click, AddressOf Me.InsertPIChild_Clicked
		'
		'Insert_XmlDeclaration
		'
		Me.Insert_XmlDeclaration.Name = "Insert_XmlDeclaration"
		Me.Insert_XmlDeclaration.Size = New System.Drawing.Size(191, 22)
		Me.Insert_XmlDeclaration.Text = "XmlDeclaration"
		Me.Insert_XmlDeclaration.ToolTipText = "Insert or Modify XmlDeclaration"
		AddHandler Me.Insert_XmlDeclaration.Click, AddressOf Me.InsertXmlDeclaration_Clicked
		'
		'Insert_Fragment
		'
		Me.Insert_Fragment.Name = "Insert_Fragment"
		Me.Insert_Fragment.Size = New System.Drawing.Size(191, 22)
		Me.Insert_Fragment.Text = "Fragment"
		AddHandler Me.Insert_Fragment.Click, AddressOf Me.InsertFragment_Click
		'
		'Insert_Root
		'
		Me.Insert_Root.Name = "Insert_Root"
		Me.Insert_Root.Size = New System.Drawing.Size(191, 22)
		Me.Insert_Root.Text = "Root"
		Me.Insert_Root.ToolTipText = "Insert new root element; existing root becomes first child of new root."
		AddHandler Me.Insert_Root.Click, AddressOf Me.InsertRoot_Click
		'
		'SchemaMenuItem
		'
		Me.SchemaMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.Schema_File, Me.Schema_Validate, Me.Close_Schema, Me.Create_Schema})
		Me.SchemaMenuItem.Name = "SchemaMenuItem"
		Me.SchemaMenuItem.ShortcutKeys = CType((System.Windows.Forms.Keys.Alt Or System.Windows.Forms.Keys.V),System.Windows.Forms.Keys)
		Me.SchemaMenuItem.Size = New System.Drawing.Size(61, 20)
		Me.SchemaMenuItem.Text = "&Validate"
		Me.SchemaMenuItem.ToolTipText = "Validate XML with a schema"
		'
		'Schema_File
		'
		Me.Schema_File.Name = "Schema_File"
		Me.Schema_File.Size = New System.Drawing.Size(175, 22)
		Me.Schema_File.Text = "Select Schema File"
		Me.Schema_File.ToolTipText = "Select a schema file for validating the xml and add it to an XmlSchemaSet"
		AddHandler Me.Schema_File.Click, AddressOf Me.AddSchema_Clicked
		'
		'Schema_Validate
		'
		Me.Schema_Validate.Name = "Schema_Validate"
		Me.Schema_Validate.Size = New System.Drawing.Size(175, 22)
		Me.Schema_Validate.Text = "Validate Document"
		Me.Schema_Validate.ToolTipText = "Validates entire xml using the selected schema"
		AddHandler Me.Schema_Validate.Click, AddressOf Me.validateMnuBtn_Click
		'
		'Close_Schema
		'
		Me.Close_Schema.Name = "Close_Schema"
		Me.Close_Schema.Size = New System.Drawing.Size(175, 22)
		Me.Close_Schema.Text = "Close Schema"
		Me.Close_Schema.ToolTipText = "Closes the XmlSchemaSet and Disables Validation"
		AddHandler Me.Close_Schema.Click, AddressOf Me.ClearSchema_Clicked
		'
		'Create_Schema
		'
		Me.Create_Schema.Name = "Create_Schema"
		Me.Create_Schema.Size = New System.Drawing.Size(175, 22)
		Me.Create_Schema.Text = "Create Schema"
		Me.Create_Schema.ToolTipText = "Create(infer) a Schema From the XML"
		AddHandler Me.Create_Schema.Click, AddressOf Me.CreateXSDSchema_Clicked
		'
		'XpathMenuItem
		'
		Me.XpathMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuNewXpath})
		Me.XpathMenuItem.Name = "XpathMenuItem"
		Me.XpathMenuItem.Size = New System.Drawing.Size(50, 20)
		Me.XpathMenuItem.Text = "XPath"
		'
		'mnuNewXpath
		'
		Me.mnuNewXpath.Name = "mnuNewXpath"
		Me.mnuNewXpath.Size = New System.Drawing.Size(199, 22)
		Me.mnuNewXpath.Text = "Start a new XPath query"
		AddHandler Me.mnuNewXpath.Click, AddressOf Me.dispQueryDialog
		'
		'ToolsMenuItem
		'
		Me.ToolsMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.Tools_RemoveIllegalChars, Me.Tools_ConvertDateTime, Me.Tools_DeleteRange, Me.tools_ViewSource, Me.tools_Xslt, Me.toolsViewPaths})
		Me.ToolsMenuItem.Name = "ToolsMenuItem"
		Me.ToolsMenuItem.ShortcutKeys = CType((System.Windows.Forms.Keys.Alt Or System.Windows.Forms.Keys.T),System.Windows.Forms.Keys)
		Me.ToolsMenuItem.Size = New System.Drawing.Size(48, 20)
		Me.ToolsMenuItem.Text = "Tools"
		'
		'Tools_RemoveIllegalChars
		'
		Me.Tools_RemoveIllegalChars.Name = "Tools_RemoveIllegalChars"
		Me.Tools_RemoveIllegalChars.Size = New System.Drawing.Size(237, 22)
		Me.Tools_RemoveIllegalChars.Text = "Remove Illegal XML Characters"
		Me.Tools_RemoveIllegalChars.ToolTipText = "Removes all illegal XML characters"
		AddHandler Me.Tools_RemoveIllegalChars.Click, AddressOf Me.OpenAndStripIllegalClick
		'
		'Tools_ConvertDateTime
		'
		Me.Tools_ConvertDateTime.Name = "Tools_ConvertDateTime"
		Me.Tools_ConvertDateTime.Size = New System.Drawing.Size(237, 22)
		Me.Tools_ConvertDateTime.Text = "Convert DateTime"
		Me.Tools_ConvertDateTime.ToolTipText = "Converts DateTime strings to XML DateTime"
		AddHandler Me.Tools_ConvertDateTime.Click, AddressOf Me.ConvertDatesClick
		'
		'Tools_DeleteRange
		'
		Me.Tools_DeleteRange.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.Tools_DeleteRange_Begin, Me.Tools_DeleteRange_End, Me.Tools_DeleteRange_Delete, Me.Tools_DeleteRange_Clear})
		Me.Tools_DeleteRange.Name = "Tools_DeleteRange"
		Me.Tools_DeleteRange.Size = New System.Drawing.Size(237, 22)
		Me.Tools_DeleteRange.Text = "Delete Range"
		Me.Tools_DeleteRange.ToolTipText = "Mark a contiguous range of nodes to delete"
		'
		'Tools_DeleteRange_Begin
		'
		Me.Tools_DeleteRange_Begin.Name = "Tools_DeleteRange_Begin"
		Me.Tools_DeleteRange_Begin.Size = New System.Drawing.Size(238, 22)
		Me.Tools_DeleteRange_Begin.Text = "Begin Node [Ctrl + B]"
		Me.Tools_DeleteRange_Begin.ToolTipText = "Mark the first node in the range to delete"
		AddHandler Me.Tools_DeleteRange_Begin.Click, AddressOf Me.MarkRangeBeginClick
		'
		'Tools_DeleteRange_End
		'
		Me.Tools_DeleteRange_End.Name = "Tools_DeleteRange_End"
		Me.Tools_DeleteRange_End.Size = New System.Drawing.Size(238, 22)
		Me.Tools_DeleteRange_End.Text = "End Node [Ctrl + E]"
		Me.Tools_DeleteRange_End.ToolTipText = "Mark the last node in the range to delete"
		AddHandler Me.Tools_DeleteRange_End.Click, AddressOf Me.MarkRangeEndClick
		'
		'Tools_DeleteRange_Delete
		'
		Me.Tools_DeleteRange_Delete.Name = "Tools_DeleteRange_Delete"
		Me.Tools_DeleteRange_Delete.Size = New System.Drawing.Size(238, 22)
		Me.Tools_DeleteRange_Delete.Text = "Delete Marked Range [Ctrl + D}"
		Me.Tools_DeleteRange_Delete.ToolTipText = "Delete all nodes in the marked range"
		AddHandler Me.Tools_DeleteRange_Delete.Click, AddressOf Me.DeleteRangeClick
		'
		'Tools_DeleteRange_Clear
		'
		Me.Tools_DeleteRange_Clear.Name = "Tools_DeleteRange_Clear"
		Me.Tools_DeleteRange_Clear.Size = New System.Drawing.Size(238, 22)
		Me.Tools_DeleteRange_Clear.Text = "Remove  Range Marks"
		Me.Tools_DeleteRange_Clear.ToolTipText = "Removes the begin and end markers"
		AddHandler Me.Tools_DeleteRange_Clear.Click, AddressOf Me.ClearRangeMarksClick
		'
		'tools_ViewSource
		'
		Me.tools_ViewSource.Name = "tools_ViewSource"
		Me.tools_ViewSource.Size = New System.Drawing.Size(237, 22)
		Me.tools_ViewSource.Text = "Text Viewer"
		Me.tools_ViewSource.ToolTipText = "Open any text file read-only"
		AddHandler Me.tools_ViewSource.Click, AddressOf Me.ViewEditSourceClick
		'
		'tools_Xslt
		'
		Me.tools_Xslt.Name = "tools_Xslt"
		Me.tools_Xslt.Size = New System.Drawing.Size(237, 22)
		Me.tools_Xslt.Text = "XSLT"
		Me.tools_Xslt.ToolTipText = "Transform XML with XSL stylesheet"
		AddHandler Me.tools_Xslt.Click, AddressOf Me.XsltTransformClick
		'
		'toolsViewPaths
		'
		Me.toolsViewPaths.Name = "toolsViewPaths"
		Me.toolsViewPaths.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.T),System.Windows.Forms.Keys)
		Me.toolsViewPaths.Size = New System.Drawing.Size(237, 22)
		Me.toolsViewPaths.Text = "XML Path Navigator"
		AddHandler Me.toolsViewPaths.Click, AddressOf Me.XmlPathsClick
		'
		'OptionsMenuItem
		'
		Me.OptionsMenuItem.Name = "OptionsMenuItem"
		Me.OptionsMenuItem.ShortcutKeys = CType((System.Windows.Forms.Keys.Alt Or System.Windows.Forms.Keys.O),System.Windows.Forms.Keys)
		Me.OptionsMenuItem.Size = New System.Drawing.Size(61, 20)
		Me.OptionsMenuItem.Text = "&Options"
		Me.OptionsMenuItem.ToolTipText = "Configure TalteNex Options"
		AddHandler Me.OptionsMenuItem.Click, AddressOf Me.SetOptionsMenuItemClick
		'
		'HelpMenuItem
		'
		Me.HelpMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.HelpContents, Me.HelpTips, Me.HelpAbout, Me.Register, Me.HelpFeedback, Me.helpPurchase})
		Me.HelpMenuItem.Name = "HelpMenuItem"
		Me.HelpMenuItem.ShortcutKeys = CType((System.Windows.Forms.Keys.Alt Or System.Windows.Forms.Keys.H),System.Windows.Forms.Keys)
		Me.HelpMenuItem.Size = New System.Drawing.Size(44, 20)
		Me.HelpMenuItem.Text = "&Help"
		Me.HelpMenuItem.ToolTipText = "Help"
		'
		'HelpContents
		'
		Me.HelpContents.Name = "HelpContents"
		Me.HelpContents.Size = New System.Drawing.Size(219, 22)
		Me.HelpContents.Text = "Contents"
		Me.HelpContents.ToolTipText = "Contents"
		AddHandler Me.HelpContents.Click, AddressOf Me.HelpContents_Click
		'
		'HelpTips
		'
		Me.HelpTips.Name = "HelpTips"
		Me.HelpTips.Size = New System.Drawing.Size(219, 22)
		Me.HelpTips.Text = "Tips"
		AddHandler Me.HelpTips.Click, AddressOf Me.HelpTips_Click
		'
		'HelpAbout
		'
		Me.HelpAbout.Name = "HelpAbout"
		Me.HelpAbout.Size = New System.Drawing.Size(219, 22)
		Me.HelpAbout.Text = "About"
		Me.HelpAbout.ToolTipText = "About TalteNex"
		AddHandler Me.HelpAbout.Click, AddressOf Me.HelpAbout_Click
		'
		'Register
		'
		Me.Register.Name = "Register"
		Me.Register.Size = New System.Drawing.Size(219, 22)
		Me.Register.Text = "License"
		AddHandler Me.Register.Click, AddressOf Me.Register_Click
		'
		'HelpFeedback
		'
		Me.HelpFeedback.Name = "HelpFeedback"
		Me.HelpFeedback.Size = New System.Drawing.Size(219, 22)
		Me.HelpFeedback.Text = "Online Feedback"
		Me.HelpFeedback.ToolTipText = "Garnolor Web Site Feedback Form"
		AddHandler Me.HelpFeedback.Click, AddressOf Me.HelpFeedback_Click
		'
		'helpPurchase
		'
		Me.helpPurchase.Name = "helpPurchase"
		Me.helpPurchase.Size = New System.Drawing.Size(219, 22)
		Me.helpPurchase.Text = "Purchase or upgrade online"
		Me.helpPurchase.ToolTipText = "Visit our online store"
		AddHandler Me.helpPurchase.Click, AddressOf Me.HelpPurchase_Click
		'
		'mnuXpathQuery
		'
		Me.mnuXpathQuery.Name = "mnuXpathQuery"
		Me.mnuXpathQuery.Size = New System.Drawing.Size(32, 19)
		'
		'splitContainer1
		'
		Me.splitContainer1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom)  _
            Or System.Windows.Forms.AnchorStyles.Left)  _
            Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
		Me.splitContainer1.FixedPanel = System.Windows.Forms.FixedPanel.Panel2
		Me.splitContainer1.Location = New System.Drawing.Point(0, 24)
		Me.splitContainer1.Name = "splitContainer1"
		Me.splitContainer1.Orientation = System.Windows.Forms.Orientation.Horizontal
		'
		'splitContainer1.Panel1
		'
		Me.splitContainer1.Panel1.AutoScroll = true
		Me.splitContainer1.Panel1.BackColor = System.Drawing.Color.White
		Me.splitContainer1.Panel1.Controls.Add(Me.splitContainer2)
		Me.splitContainer1.Panel1.Controls.Add(Me.splitHorz)
		'
		'splitContainer1.Panel2
		'
		Me.splitContainer1.Panel2.AutoScroll = true
		Me.splitContainer1.Panel2.Controls.Add(Me.splitContainer4)
		Me.splitContainer1.Size = New System.Drawing.Size(701, 442)
		Me.splitContainer1.SplitterDistance = 347
		Me.splitContainer1.TabIndex = 4
		Me.splitContainer1.TabStop = false
		'
		'splitContainer2
		'
		Me.splitContainer2.Dock = System.Windows.Forms.DockStyle.Fill
		Me.splitContainer2.FixedPanel = System.Windows.Forms.FixedPanel.Panel2
		Me.splitContainer2.Location = New System.Drawing.Point(0, 29)
		Me.splitContainer2.Name = "splitContainer2"
		'
		'splitContainer2.Panel1
		'
		Me.splitContainer2.Panel1.Controls.Add(Me.splitContainer3)
		'
		'splitContainer2.Panel2
		'
		Me.splitContainer2.Panel2.Controls.Add(Me.gbx)
		Me.splitContainer2.Size = New System.Drawing.Size(701, 318)
		Me.splitContainer2.SplitterDistance = 452
		Me.splitContainer2.TabIndex = 6
		Me.splitContainer2.TabStop = false
		AddHandler Me.splitContainer2.SplitterMoved, AddressOf Me.splitContainer2_SplitterMoved
		'
		'splitContainer3
		'
		Me.splitContainer3.Dock = System.Windows.Forms.DockStyle.Fill
		Me.splitContainer3.FixedPanel = System.Windows.Forms.FixedPanel.Panel2
		Me.splitContainer3.IsSplitterFixed = true
		Me.splitContainer3.Location = New System.Drawing.Point(0, 0)
		Me.splitContainer3.Name = "splitContainer3"
		'
		'splitContainer3.Panel1
		'
		Me.splitContainer3.Panel1.Controls.Add(Me.splitContainer5)
		'
		'splitContainer3.Panel2
		'
		Me.splitContainer3.Panel2.Controls.Add(Me.vScroll)
		Me.splitContainer3.Panel2MinSize = 18
		Me.splitContainer3.Size = New System.Drawing.Size(452, 318)
		Me.splitContainer3.SplitterDistance = 430
		Me.splitContainer3.TabIndex = 0
		'
		'splitContainer5
		'
		Me.splitContainer5.Dock = System.Windows.Forms.DockStyle.Fill
		Me.splitContainer5.FixedPanel = System.Windows.Forms.FixedPanel.Panel2
		Me.splitContainer5.IsSplitterFixed = true
		Me.splitContainer5.Location = New System.Drawing.Point(0, 0)
		Me.splitContainer5.Name = "splitContainer5"
		Me.splitContainer5.Orientation = System.Windows.Forms.Orientation.Horizontal
		'
		'splitContainer5.Panel1
		'
		Me.splitContainer5.Panel1.BackColor = System.Drawing.Color.White
		Me.splitContainer5.Panel1.Controls.Add(Me.xtv)
		'
		'splitContainer5.Panel2
		'
		Me.splitContainer5.Panel2.BackColor = System.Drawing.Color.White
		Me.splitContainer5.Panel2.Controls.Add(Me.hScroll)
		Me.splitContainer5.Panel2MinSize = 18
		Me.splitContainer5.Size = New System.Drawing.Size(430, 318)
		Me.splitContainer5.SplitterDistance = 296
		Me.splitContainer5.TabIndex = 0
		'
		'xtv
		'
		Me.xtv.AllowDrop = true
		Me.xtv.BackColor = System.Drawing.Color.White
		Me.xtv.Dock = System.Windows.Forms.DockStyle.Fill
		Me.xtv.Location = New System.Drawing.Point(0, 0)
		Me.xtv.Name = "xtv"
		Me.xtv.SelectedNode = Nothing
		Me.xtv.Size = New System.Drawing.Size(430, 296)
		Me.xtv.TabIndex = 1
		Me.xtv.TabStop = true
		AddHandler Me.xtv.Leave, AddressOf Me.Tree_Leave
		AddHandler Me.xtv.DragDrop, AddressOf Me.FormDragDrop
		AddHandler Me.xtv.Enter, AddressOf Me.Tree_Enter
		AddHandler Me.xtv.DragEnter, AddressOf Me.FormDragEnter
		'
		'hScroll
		'
		Me.hScroll.Dock = System.Windows.Forms.DockStyle.Fill
		Me.hScroll.Location = New System.Drawing.Point(0, 0)
		Me.hScroll.Name = "hScroll"
		Me.hScroll.Size = New System.Drawing.Size(430, 18)
		Me.hScroll.TabIndex = 0
		AddHandler Me.hScroll.Scroll, AddressOf Me.HorizontalScrollBarScroll
		'
		'vScroll
		'
		Me.vScroll.Dock = System.Windows.Forms.DockStyle.Fill
		Me.vScroll.Location = New System.Drawing.Point(0, 0)
		Me.vScroll.Name = "vScroll"
		Me.vScroll.Size = New System.Drawing.Size(18, 318)
		Me.vScroll.TabIndex = 0
		AddHandler Me.vScroll.ValueChanged, AddressOf Me.VerticalScrollBarValueChanged
		AddHandler Me.vScroll.Scroll, AddressOf Me.VerticalScrollBarScroll
		'
		'gbx
		'
		Me.gbx.AutoScroll = true
		Me.gbx.BackColor = System.Drawing.Color.AliceBlue
		Me.gbx.Dock = System.Windows.Forms.DockStyle.Fill
		Me.gbx.Location = New System.Drawing.Point(0, 0)
		Me.gbx.Name = "gbx"
		Me.gbx.Size = New System.Drawing.Size(245, 318)
		Me.gbx.TabIndex = 0
		Me.gbx.TabStop = true
		AddHandler Me.gbx.Enter, AddressOf Me.NodePanelEnter
		'
		'splitHorz
		'
		Me.splitHorz.Dock = System.Windows.Forms.DockStyle.Top
		Me.splitHorz.FixedPanel = System.Windows.Forms.FixedPanel.Panel1
		Me.splitHorz.IsSplitterFixed = true
		Me.splitHorz.Location = New System.Drawing.Point(0, 0)
		Me.splitHorz.Name = "splitHorz"
		'
		'splitHorz.Panel1
		'
		Me.splitHorz.Panel1.Controls.Add(Me.toolStrip1)
		'
		'splitHorz.Panel2
		'
		Me.splitHorz.Panel2.Controls.Add(Me.recentFilesCombo)
		Me.splitHorz.Size = New System.Drawing.Size(701, 29)
		Me.splitHorz.SplitterDistance = 360
		Me.splitHorz.TabIndex = 0
		Me.splitHorz.TabStop = false
		'
		'toolStrip1
		'
		Me.toolStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.newToolStripButton, Me.openToolStripButton, Me.TextViewToolStripButton, Me.saveToolStripButton, Me.toolStripSeparator, Me.cutToolStripButton, Me.copyToolStripButton, Me.pasteToolStripButton, Me.toolStripSeparator4, Me.findStripButton, Me.FindTexttoolStripButton, Me.toolStripSeparator1, Me.precedingPathtoolStripButton, Me.nextPathtoolStripButton, Me.toolStripSeparator2, Me.ExpandtoolStripButton, Me.CollapsetoolStripButton, Me.toolStripSeparator3, Me.SaveFragmenttoolStripButton})
		Me.toolStrip1.Location = New System.Drawing.Point(0, 0)
		Me.toolStrip1.Name = "toolStrip1"
		Me.toolStrip1.Size = New System.Drawing.Size(360, 25)
		Me.toolStrip1.TabIndex = 0
		Me.toolStrip1.Text = "toolStrip1"
		'
		'newToolStripButton
		'
		Me.newToolStripButton.Image = CType(resources.GetObject("newToolStripButton.Image"),System.Drawing.Image)
		Me.newToolStripButton.Name = "newToolStripButton"
		Me.newToolStripButton.Size = New System.Drawing.Size(23, 22)
		Me.newToolStripButton.ToolTipText = "Create a New    XML file"
		AddHandler Me.newToolStripButton.Click, AddressOf Me.FileNew_Click
		'
		'openToolStripButton
		'
		Me.openToolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
		Me.openToolStripButton.Image = CType(resources.GetObject("openToolStripButton.Image"),System.Drawing.Image)
		Me.openToolStripButton.Name = "openToolStripButton"
		Me.openToolStripButton.Size = New System.Drawing.Size(23, 22)
		Me.openToolStripButton.Text = "Open XML in TreeView"
		Me.openToolStripButton.ToolTipText = "Open XML in Editable TreeView"
		AddHandler Me.openToolStripButton.Click, AddressOf Me.FileOpen_Click
		'
		'TextViewToolStripButton
		'
		Me.TextViewToolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
		Me.TextViewToolStripButton.Image = CType(resources.GetObject("TextViewToolStripButton.Image"),System.Drawing.Image)
		Me.TextViewToolStripButton.ImageTransparentColor = System.Drawing.Color.Magenta
		Me.TextViewToolStripButton.Name = "TextViewToolStripButton"
		Me.TextViewToolStripButton.Size = New System.Drawing.Size(23, 22)
		Me.TextViewToolStripButton.Text = "Open in Text Viewer"
		Me.TextViewToolStripButton.ToolTipText = "Open text or XML in read-only Text Viewer"
		AddHandler Me.TextViewToolStripButton.Click, AddressOf Me.ViewEditSourceClick
		'
		'saveToolStripButton
		'
		Me.saveToolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
		Me.saveToolStripButton.Image = CType(resources.GetObject("saveToolStripButton.Image"),System.Drawing.Image)
		Me.saveToolStripButton.ImageTransparentColor = System.Drawing.Color.Magenta
		Me.saveToolStripButton.Name = "saveToolStripButton"
		Me.saveToolStripButton.Size = New System.Drawing.Size(23, 22)
		Me.saveToolStripButton.Text = "&Save"
		AddHandler Me.saveToolStripButton.Click, AddressOf Me.FileSave_Click
		'
		'toolStripSeparator
		'
		Me.toolStripSeparator.Name = "toolStripSeparator"
		Me.toolStripSeparator.Size = New System.Drawing.Size(6, 25)
		'
		'cutToolStripButton
		'
		Me.cutToolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
		Me.cutToolStripButton.Image = CType(resources.GetObject("cutToolStripButton.Image"),System.Drawing.Image)
		Me.cutToolStripButton.ImageTransparentColor = System.Drawing.Color.Magenta
		Me.cutToolStripButton.Name = "cutToolStripButton"
		Me.cutToolStripButton.Size = New System.Drawing.Size(23, 22)
		Me.cutToolStripButton.Text = "C&ut"
		AddHandler Me.cutToolStripButton.Click, AddressOf Me.Cut_Clicked
		'
		'copyToolStripButton
		'
		Me.copyToolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
		Me.copyToolStripButton.Image = CType(resources.GetObject("copyToolStripButton.Image"),System.Drawing.Image)
		Me.copyToolStripButton.ImageTransparentColor = System.Drawing.Color.Magenta
		Me.copyToolStripButton.Name = "copyToolStripButton"
		Me.copyToolStripButton.Size = New System.Drawing.Size(23, 22)
		Me.copyToolStripButton.Text = "&Copy"
		AddHandler Me.copyToolStripButton.Click, AddressOf Me.Copy_Clicked
		'
		'pasteToolStripButton
		'
		Me.pasteToolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
		Me.pasteToolStripButton.Image = CType(resources.GetObject("pasteToolStripButton.Image"),System.Drawing.Image)
		Me.pasteToolStripButton.ImageTransparentColor = System.Drawing.Color.Magenta
		Me.pasteToolStripButton.Name = "pasteToolStripButton"
		Me.pasteToolStripButton.Size = New System.Drawing.Size(23, 22)
		Me.pasteToolStripButton.Text = "&Paste"
		AddHandler Me.pasteToolStripButton.Click, AddressOf Me.Paste_Clicked
		'
		'toolStripSeparator4
		'
		Me.toolStripSeparator4.Name = "toolStripSeparator4"
		Me.toolStripSeparator4.Size = New System.Drawing.Size(6, 25)
		'
		'findStripButton
		'
		Me.findStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
		Me.findStripButton.Image = CType(resources.GetObject("findStripButton.Image"),System.Drawing.Image)
		Me.findStripButton.ImageTransparentColor = System.Drawing.Color.Magenta
		Me.findStripButton.Name = "findStripButton"
		Me.findStripButton.Size = New System.Drawing.Size(23, 22)
		Me.findStripButton.Text = "Xpath query"
		Me.findStripButton.ToolTipText = "Start a new XPath query"
		AddHandler Me.findStripButton.Click, AddressOf Me.dispQueryDialog
		'
		'FindTexttoolStripButton
		'
		Me.FindTexttoolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
		Me.FindTexttoolStripButton.Image = CType(resources.GetObject("FindTexttoolStripButton.Image"),System.Drawing.Image)
		Me.FindTexttoolStripButton.ImageTransparentColor = System.Drawing.Color.Magenta
		Me.FindTexttoolStripButton.Name = "FindTexttoolStripButton"
		Me.FindTexttoolStripButton.Size = New System.Drawing.Size(23, 22)
		Me.FindTexttoolStripButton.Text = "Text Search"
		Me.FindTexttoolStripButton.ToolTipText = "Text search-replace with XML options"
		AddHandler Me.FindTexttoolStripButton.Click, AddressOf Me.Find_Click
		'
		'toolStripSeparator1
		'
		Me.toolStripSeparator1.Name = "toolStripSeparator1"
		Me.toolStripSeparator1.Size = New System.Drawing.Size(6, 25)
		'
		'precedingPathtoolStripButton
		'
		Me.precedingPathtoolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
		Me.precedingPathtoolStripButton.Image = CType(resources.GetObject("precedingPathtoolStripButton.Image"),System.Drawing.Image)
		Me.precedingPathtoolStripButton.ImageTransparentColor = System.Drawing.Color.Magenta
		Me.precedingPathtoolStripButton.Name = "precedingPathtoolStripButton"
		Me.precedingPathtoolStripButton.Size = New System.Drawing.Size(23, 22)
		Me.precedingPathtoolStripButton.ToolTipText = "Go to preceding element having same XML path.: Shift + P , if Process XML Paths o"& _ 
		"ption was checked when file was opened."
		AddHandler Me.precedingPathtoolStripButton.Click, AddressOf Me.PrecedingPath_Click
		'
		'nextPathtoolStripButton
		'
		Me.nextPathtoolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
		Me.nextPathtoolStripButton.Image = CType(resources.GetObject("nextPathtoolStripButton.Image"),System.Drawing.Image)
		Me.nextPathtoolStripButton.ImageTransparentColor = System.Drawing.Color.Magenta
		Me.nextPathtoolStripButton.Name = "nextPathtoolStripButton"
		Me.nextPathtoolStripButton.Size = New System.Drawing.Size(23, 22)
		Me.nextPathtoolStripButton.ToolTipText = "Go to next element having same XML path: Ctrl + P, if Process XML Paths option wa"& _ 
		" checked when file was opened."
		AddHandler Me.nextPathtoolStripButton.Click, AddressOf Me.NextPath_Click
		'
		'toolStripSeparator2
		'
		Me.toolStripSeparator2.Name = "toolStripSeparator2"
		Me.toolStripSeparator2.Size = New System.Drawing.Size(6, 25)
		'
		'ExpandtoolStripButton
		'
		Me.ExpandtoolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
		Me.ExpandtoolStripButton.Image = CType(resources.GetObject("ExpandtoolStripButton.Image"),System.Drawing.Image)
		Me.ExpandtoolStripButton.ImageTransparentColor = System.Drawing.Color.Magenta
		Me.ExpandtoolStripButton.Name = "ExpandtoolStripButton"
		Me.ExpandtoolStripButton.Size = New System.Drawing.Size(23, 22)
		Me.ExpandtoolStripButton.Text = "Expand "
		Me.ExpandtoolStripButton.ToolTipText = "Full depth expansion except on root"
		AddHandler Me.ExpandtoolStripButton.Click, AddressOf Me.ExpandBranch_Click
		'
		'CollapsetoolStripButton
		'
		Me.CollapsetoolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
		Me.CollapsetoolStripButton.Image = CType(resources.GetObject("CollapsetoolStripButton.Image"),System.Drawing.Image)
		Me.CollapsetoolStripButton.ImageTransparentColor = System.Drawing.Color.Magenta
		Me.CollapsetoolStripButton.Name = "CollapsetoolStripButton"
		Me.CollapsetoolStripButton.Size = New System.Drawing.Size(23, 22)
		Me.CollapsetoolStripButton.Text = "collapse"
		Me.CollapsetoolStripButton.ToolTipText = "Full depth collapse except on root"
		AddHandler Me.CollapsetoolStripButton.Click, AddressOf Me.CollapseBranch_Click
		'
		'toolStripSeparator3
		'
		Me.toolStripSeparator3.Name = "toolStripSeparator3"
		Me.toolStripSeparator3.Size = New System.Drawing.Size(6, 25)
		'
		'SaveFragmenttoolStripButton
		'
		Me.SaveFragmenttoolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
		Me.SaveFragmenttoolStripButton.Enabled = false
		Me.SaveFragmenttoolStripButton.Image = CType(resources.GetObject("SaveFragmenttoolStripButton.Image"),System.Drawing.Image)
		Me.SaveFragmenttoolStripButton.ImageTransparentColor = System.Drawing.Color.Magenta
		Me.SaveFragmenttoolStripButton.Name = "SaveFragmenttoolStripButton"
		Me.SaveFragmenttoolStripButton.Size = New System.Drawing.Size(23, 22)
		Me.SaveFragmenttoolStripButton.ToolTipText = "Save Selected Fragment to a File"
		AddHandler Me.SaveFragmenttoolStripButton.Click, AddressOf Me.SaveFragment_Click
		'
		'recentFilesCombo
		'
		Me.recentFilesCombo.Dock = System.Windows.Forms.DockStyle.Fill
		Me.recentFilesCombo.FormattingEnabled = true
		Me.recentFilesCombo.Location = New System.Drawing.Point(0, 0)
		Me.recentFilesCombo.Name = "recentFilesCombo"
		Me.recentFilesCombo.Size = New System.Drawing.Size(337, 21)
		Me.recentFilesCombo.TabIndex = 0
		Me.recentFilesCombo.TabStop = false
		AddHandler Me.recentFilesCombo.SelectionChangeCommitted, AddressOf Me.recentFilesCombo_SelectionChangeCommitted
		AddHandler Me.recentFilesCombo.Leave, AddressOf Me.recentFilesCombo_Leave
		AddHandler Me.recentFilesCombo.Enter, AddressOf Me.recentFilesCombo_Enter
		AddHandler Me.recentFilesCombo.KeyUp, AddressOf Me.recentFilesCombo_KeyUp
		'
		'splitContainer4
		'
		Me.splitContainer4.Dock = System.Windows.Forms.DockStyle.Fill
		Me.splitContainer4.FixedPanel = System.Windows.Forms.FixedPanel.Panel2
		Me.splitContainer4.IsSplitterFixed = true
		Me.splitContainer4.Location = New System.Drawing.Point(0, 0)
		Me.splitContainer4.Name = "splitContainer4"
		Me.splitContainer4.Orientation = System.Windows.Forms.Orientation.Horizontal
		'
		'splitContainer4.Panel1
		'
		Me.splitContainer4.Panel1.Controls.Add(Me.errorGrid)
		'
		'splitContainer4.Panel2
		'
		Me.splitContainer4.Panel2.Controls.Add(Me.statusStrip1)
		Me.splitContainer4.Size = New System.Drawing.Size(701, 91)
		Me.splitContainer4.SplitterDistance = 62
		Me.splitContainer4.TabIndex = 0
		'
		'errorGrid
		'
		Me.errorGrid.AllowUserToAddRows = false
		Me.errorGrid.AllowUserToDeleteRows = false
		Me.errorGrid.AllowUserToOrderColumns = true
		Me.errorGrid.AllowUserToResizeRows = false
		Me.errorGrid.AutoSizeRowsMode = System.Windows.Forms.DataGridViewAutoSizeRowsMode.DisplayedCells
		Me.errorGrid.BackgroundColor = System.Drawing.SystemColors.ControlLightLight
		Me.errorGrid.BorderStyle = System.Windows.Forms.BorderStyle.None
		DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
		DataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.Control
		DataGridViewCellStyle1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
		DataGridViewCellStyle1.ForeColor = System.Drawing.SystemColors.WindowText
		DataGridViewCellStyle1.SelectionBackColor = System.Drawing.SystemColors.Highlight
		DataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.HighlightText
		DataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
		Me.errorGrid.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle1
		Me.errorGrid.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
		Me.errorGrid.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.Column1})
		DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
		DataGridViewCellStyle2.BackColor = System.Drawing.SystemColors.Window
		DataGridViewCellStyle2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
		DataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.ControlText
		DataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight
		DataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText
		DataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
		Me.errorGrid.DefaultCellStyle = DataGridViewCellStyle2
		Me.errorGrid.Dock = System.Windows.Forms.DockStyle.Fill
		Me.errorGrid.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter
		Me.errorGrid.Location = New System.Drawing.Point(0, 0)
		Me.errorGrid.MaximumSize = New System.Drawing.Size(5000, 310)
		Me.errorGrid.MinimumSize = New System.Drawing.Size(0, 62)
		Me.errorGrid.MultiSelect = false
		Me.errorGrid.Name = "errorGrid"
		Me.errorGrid.ReadOnly = true
		DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
		DataGridViewCellStyle3.BackColor = System.Drawing.SystemColors.Control
		DataGridViewCellStyle3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
		DataGridViewCellStyle3.ForeColor = System.Drawing.SystemColors.WindowText
		DataGridViewCellStyle3.SelectionBackColor = System.Drawing.SystemColors.Highlight
		DataGridViewCellStyle3.SelectionForeColor = System.Drawing.SystemColors.HighlightText
		DataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
		Me.errorGrid.RowHeadersDefaultCellStyle = DataGridViewCellStyle3
		DataGridViewCellStyle4.ForeColor = System.Drawing.Color.DarkBlue
		DataGridViewCellStyle4.SelectionBackColor = System.Drawing.Color.LightGray
		DataGridViewCellStyle4.SelectionForeColor = System.Drawing.Color.DarkBlue
		Me.errorGrid.RowsDefaultCellStyle = DataGridViewCellStyle4
		Me.errorGrid.RowTemplate.DefaultCellStyle.ForeColor = System.Drawing.Color.Red
		Me.errorGrid.RowTemplate.DefaultCellStyle.SelectionBackColor = System.Drawing.Color.LightGray
		Me.errorGrid.RowTemplate.DefaultCellStyle.SelectionForeColor = System.Drawing.Color.Red
		Me.errorGrid.RowTemplate.DefaultCellStyle.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
		Me.errorGrid.RowTemplate.ReadOnly = true
		Me.errorGrid.RowTemplate.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
		Me.errorGrid.Size = New System.Drawing.Size(701, 62)
		Me.errorGrid.TabIndex = 8
		Me.errorGrid.TabStop = false
		AddHandler Me.errorGrid.CellDoubleClick, AddressOf Me.DataGridError_CellEnter
		AddHandler Me.errorGrid.CellClick, AddressOf Me.ErrorGrid_CellClick
		AddHandler Me.errorGrid.KeyDown, AddressOf Me.ErrorGridKeyDown
		AddHandler Me.errorGrid.Resize, AddressOf Me.errorGrid_Resize
		AddHandler Me.errorGrid.SelectionChanged, AddressOf Me.ErrorGrid_CurrentCellChanged
		'
		'Column1
		'
		Me.Column1.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
		Me.Column1.HeaderText = "Messages"
		Me.Column1.Name = "Column1"
		Me.Column1.ReadOnly = true
		'
		'statusStrip1
		'
		Me.statusStrip1.Dock = System.Windows.Forms.DockStyle.Fill
		Me.statusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.Filename, Me.Nodes, Me.FilesizeLabel, Me.Schemaname, Me.EncodingName, Me.LoadingIndicator, Me.toolStripProgressBar, Me.Deleted})
		Me.statusStrip1.Location = New System.Drawing.Point(0, 0)
		Me.statusStrip1.Name = "statusStrip1"
		Me.statusStrip1.ShowItemToolTips = true
		Me.statusStrip1.Size = New System.Drawing.Size(701, 25)
		Me.statusStrip1.TabIndex = 9
		Me.statusStrip1.Text = "statusStrip1"
		'
		'Filename
		'
		Me.Filename.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.Right
		Me.Filename.BorderStyle = System.Windows.Forms.Border3DStyle.RaisedInner
		Me.Filename.Name = "Filename"
		Me.Filename.Size = New System.Drawing.Size(4, 20)
		'
		'Nodes
		'
		Me.Nodes.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.Right
		Me.Nodes.Name = "Nodes"
		Me.Nodes.Size = New System.Drawing.Size(4, 20)
		'
		'Filesize
		'
		Me.FilesizeLabel.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.Right
		Me.FilesizeLabel.Name = "Filesize"
		Me.FilesizeLabel.Size = New System.Drawing.Size(4, 20)
		'
		'Schemaname
		'
		Me.Schemaname.Name = "Schemaname"
		Me.Schemaname.Size = New System.Drawing.Size(0, 20)
		'
		'EncodingName
		'
		Me.EncodingName.Name = "EncodingName"
		Me.EncodingName.Size = New System.Drawing.Size(0, 20)
		'
		'LoadingIndicator
		'
		Me.LoadingIndicator.BackColor = System.Drawing.SystemColors.Control
		Me.LoadingIndicator.Name = "LoadingIndicator"
		Me.LoadingIndicator.Size = New System.Drawing.Size(0, 20)
		Me.LoadingIndicator.TextAlign = System.Drawing.ContentAlignment.MiddleRight
		'
		'toolStripProgressBar
		'
		Me.toolStripProgressBar.Name = "toolStripProgressBar"
		Me.toolStripProgressBar.Size = New System.Drawing.Size(100, 19)
		'
		'Deleted
		'
		Me.Deleted.Name = "Deleted"
		Me.Deleted.Size = New System.Drawing.Size(0, 20)
		'
		'textBox1
		'
		Me.textBox1.BorderStyle = System.Windows.Forms.BorderStyle.None
		Me.textBox1.CausesValidation = false
		Me.textBox1.Location = New System.Drawing.Point(603, 0)
		Me.textBox1.Name = "textBox1"
		Me.textBox1.ShortcutsEnabled = false
		Me.textBox1.Size = New System.Drawing.Size(26, 13)
		Me.textBox1.TabIndex = 5
		Me.textBox1.Tag = ""
		Me.textBox1.Text = "textBox1"
		Me.textBox1.Visible = false
		AddHandler Me.textBox1.KeyUp, AddressOf Me.Editor_KeyUp
		AddHandler Me.textBox1.Enter, AddressOf Me.cb_Enter
		'
		'label1
		'
		Me.label1.AutoSize = true
		Me.label1.BackColor = System.Drawing.Color.AliceBlue
		Me.label1.ForeColor = System.Drawing.Color.Gray
		Me.label1.Location = New System.Drawing.Point(566, 6)
		Me.label1.Name = "label1"
		Me.label1.Size = New System.Drawing.Size(13, 13)
		Me.label1.TabIndex = 6
		Me.label1.Tag = "template for groupbox labels"
		Me.label1.Text = "+"
		Me.label1.TextAlign = System.Drawing.ContentAlignment.BottomLeft
		Me.label1.Visible = false
		'
		'textBox2
		'
		Me.textBox2.CausesValidation = false
		Me.textBox2.DetectUrls = false
		Me.textBox2.Location = New System.Drawing.Point(487, 7)
		Me.textBox2.Multiline = false
		Me.textBox2.Name = "textBox2"
		Me.textBox2.ShortcutsEnabled = false
		Me.textBox2.Size = New System.Drawing.Size(73, 12)
		Me.textBox2.TabIndex = 9
		Me.textBox2.TabStop = false
		Me.textBox2.Text = ""
		Me.textBox2.Visible = false
		AddHandler Me.textBox2.KeyDown, AddressOf Me.xTextBox_KeyDown
		AddHandler Me.textBox2.DoubleClick, AddressOf Me.ExpandTextBox
		AddHandler Me.textBox2.Leave, AddressOf Me.Editor_Leave
		AddHandler Me.textBox2.KeyUp, AddressOf Me.Editor_KeyUp
		AddHandler Me.textBox2.Click, AddressOf Me.textBox2_Click
		'
		'Form1
		'
		Me.AllowDrop = true
		Me.AutoScaleDimensions = New System.Drawing.SizeF(6!, 13!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.BackColor = System.Drawing.SystemColors.Control
		Me.CausesValidation = false
		Me.ClientSize = New System.Drawing.Size(701, 466)
		Me.Controls.Add(Me.textBox2)
		Me.Controls.Add(Me.label1)
		Me.Controls.Add(Me.textBox1)
		Me.Controls.Add(Me.splitContainer1)
		Me.Controls.Add(Me.menuStrip1)
		Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
		'The form-level key handlers below (KeyPress, KeyUp, KeyDown) only see keys typed into child controls with KeyPreview; it was left off, and only leaving the recent-files combo turned it on.
		Me.KeyPreview = true
		Me.MainMenuStrip = Me.menuStrip1
		Me.Name = "Form1"
		AddHandler Me.Load, AddressOf Me.Form1_Load
		AddHandler Me.SizeChanged, AddressOf Me.FormSizeChanged
		AddHandler Me.Shown, AddressOf Me.Form1_Shown
		AddHandler Me.KeyPress, AddressOf Me.FormKeyPress
		AddHandler Me.KeyUp, AddressOf Me.Form1_KeyUp
		AddHandler Me.KeyDown, AddressOf Me.FormKeyDown
		AddHandler Me.FormClosing, AddressOf Me.Form1_FormClosing
		AddHandler Me.ResizeEnd, AddressOf Me.FormResizeEnd
		Me.menuStrip1.ResumeLayout(false)
		Me.menuStrip1.PerformLayout
		Me.splitContainer1.Panel1.ResumeLayout(false)
		Me.splitContainer1.Panel2.ResumeLayout(false)
		Me.splitContainer1.ResumeLayout(false)
		Me.splitContainer2.Panel1.ResumeLayout(false)
		Me.splitContainer2.Panel2.ResumeLayout(false)
		Me.splitContainer2.ResumeLayout(false)
		Me.splitContainer3.Panel1.ResumeLayout(false)
		Me.splitContainer3.Panel2.ResumeLayout(false)
		Me.splitContainer3.ResumeLayout(false)
		Me.splitContainer5.Panel1.ResumeLayout(false)
		Me.splitContainer5.Panel2.ResumeLayout(false)
		Me.splitContainer5.ResumeLayout(false)
		Me.splitHorz.Panel1.ResumeLayout(false)
		Me.splitHorz.Panel1.PerformLayout
		Me.splitHorz.Panel2.ResumeLayout(false)
		Me.splitHorz.ResumeLayout(false)
		Me.toolStrip1.ResumeLayout(false)
		Me.toolStrip1.PerformLayout
		Me.splitContainer4.Panel1.ResumeLayout(false)
		Me.splitContainer4.Panel2.ResumeLayout(false)
		Me.splitContainer4.Panel2.PerformLayout
		Me.splitContainer4.ResumeLayout(false)
		CType(Me.errorGrid,System.ComponentModel.ISupportInitialize).EndInit
		Me.statusStrip1.ResumeLayout(false)
		Me.statusStrip1.PerformLayout
		Me.ResumeLayout(false)
		Me.PerformLayout
	End Sub
#End Region
	''' <summary>
	''' Alt+F opens this menu. Its seven items are wired to their click handlers in
	''' InitializeComponent above, and File_New shares FileNew_Click with newToolStripButton.
	''' </summary>
	Friend WithEvents FileMenuItem As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents File_New As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents File_OpenMenuItem As System.Windows.Forms.ToolStripMenuItem
	''' <summary>
	''' Uses ViewEditSourceClick, the same handler as tools_ViewSource and TextViewToolStripButton,
	''' so a change to that handler affects all three entry points.
	''' </summary>
	Friend WithEvents File_OpenSourceView As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents File_Close As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents File_Save As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents File_SaveAs As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents File_Exit As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents EditMenuItem As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents Edit_Copy As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents Edit_Cut As System.Windows.Forms.ToolStripMenuItem
	''' <summary>
	''' Starts disabled. pasteToolStripButton calls the same Paste_Clicked but starts enabled, so
	''' the two must be kept in step at run time.
	''' </summary>
	Friend WithEvents Edit_Paste As System.Windows.Forms.ToolStripMenuItem
	''' <summary>
	''' A CheckOnClick toggle that starts checked. Its Checked state is the setting that
	''' PasteOption_Clicked and the paste code can read.
	''' </summary>
	Friend WithEvents Edit_PasteOption As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents Edit_FindText As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents Edit_FindNext As System.Windows.Forms.ToolStripMenuItem
	''' <summary>
	''' This item and the two rename items start disabled. Something at run time must enable them
	''' for the right selection, or they stay unusable.
	''' </summary>
	Friend WithEvents Edit_DeleteAttribute As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents Edit_RenameAttribute As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents Edit_RenameElement As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents Edit_GoTo As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents Edit_GoToNode As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents Edit_Xmldeclaration As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents Edit_EolConversion As System.Windows.Forms.ToolStripMenuItem
	''' <summary>
	''' The three EOL items each toggle themselves with CheckOnClick, and Edit_Eol_unix starts
	''' checked. Nothing in this layout unchecks the other two, so keeping a single choice is up to
	''' the three click handlers.
	''' </summary>
	Friend WithEvents Edit_Eol_win As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents Edit_Eol_unix As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents Edit_Eol_remove As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents InsertMenuItem As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents Insert_Element As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents Insert_Element_After As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents Insert_Element_Before As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents Insert_Element_Child As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents Insert_Attribute As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents Insert_Comment As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents Insert_Comment_After As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents Insert_Comment_Before As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents Insert_Comment_Child As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents Insert_Cdata As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents Insert_Cdata_After As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents Insert_Cdata_Before As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents Insert_Cdata_Child As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents Insert_ProcessingInstruction As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents Insert_PI_After As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents Insert_PI_Before As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents Insert_PI_Child As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents Insert_XmlDeclaration As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents Insert_Fragment As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents Insert_Root As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents SchemaMenuItem As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents Schema_File As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents Schema_Validate As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents Close_Schema As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents Create_Schema As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents XpathMenuItem As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents mnuNewXpath As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents ToolsMenuItem As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents Tools_RemoveIllegalChars As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents Tools_ConvertDateTime As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents Tools_DeleteRange As System.Windows.Forms.ToolStripMenuItem
	''' <summary>
	''' The Ctrl+B, Ctrl+E and Ctrl+D hints are only text in the captions. These items have no
	''' ShortcutKeys, so any such keys must be handled elsewhere, for example by the form's key
	''' handlers.
	''' </summary>
	Friend WithEvents Tools_DeleteRange_Begin As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents Tools_DeleteRange_End As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents Tools_DeleteRange_Delete As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents Tools_DeleteRange_Clear As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents tools_ViewSource As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents tools_Xslt As System.Windows.Forms.ToolStripMenuItem
	''' <summary>
	''' Ctrl+T is set as a real ShortcutKeys value here, unlike the bracketed hints on the
	''' delete-range items.
	''' </summary>
	Friend WithEvents toolsViewPaths As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents OptionsMenuItem As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents HelpMenuItem As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents HelpContents As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents HelpTips As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents HelpAbout As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents Register As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents HelpFeedback As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents helpPurchase As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents mnuXpathQuery As System.Windows.Forms.ToolStripMenuItem
	''' <summary>
	''' Panel2 has a fixed splitter and an 18-pixel minimum, and it holds vScroll. Panel1 holds
	''' splitContainer5, which stacks the tree above hScroll in the same way.
	''' </summary>
	Friend WithEvents splitContainer3 As System.Windows.Forms.SplitContainer
	Friend WithEvents splitContainer5 As System.Windows.Forms.SplitContainer
	''' <summary>
	''' The tree fills its panel and accepts drops. DragEnter and DragDrop go to the form's
	''' FormDragEnter and FormDragDrop, and Tree_Enter and Tree_Leave follow focus.
	''' </summary>
	Friend WithEvents xtv As TreeViewEx
	''' <summary>
	''' Declared Shadows because the form inherits an HScroll member from ScrollableControl. Visual
	''' Basic ignores case, so this field hides that member inside Form1.
	''' </summary>
	Friend Shadows WithEvents hScroll As System.Windows.Forms.HScrollBar
	''' <summary>
	''' An AliceBlue, auto-scrolling panel in the right pane of splitContainer2, which keeps a fixed
	''' width when the form resizes. NodePanelEnter runs when focus enters it.
	''' </summary>
	Friend WithEvents gbx As System.Windows.Forms.Panel
	''' <summary>
	''' Its toolbar panel has a fixed width and a fixed splitter. Only the recent-files combo in
	''' Panel2 grows with the form.
	''' </summary>
	Friend WithEvents splitHorz As System.Windows.Forms.SplitContainer
	Friend WithEvents newToolStripButton As System.Windows.Forms.ToolStripButton
	Friend WithEvents openToolStripButton As System.Windows.Forms.ToolStripButton
	Friend WithEvents TextViewToolStripButton As System.Windows.Forms.ToolStripButton
	Friend WithEvents toolStripSeparator As System.Windows.Forms.ToolStripSeparator
	Friend WithEvents cutToolStripButton As System.Windows.Forms.ToolStripButton
	Friend WithEvents copyToolStripButton As System.Windows.Forms.ToolStripButton
	Friend WithEvents pasteToolStripButton As System.Windows.Forms.ToolStripButton
	Friend WithEvents toolStripSeparator4 As System.Windows.Forms.ToolStripSeparator
	Friend WithEvents findStripButton As System.Windows.Forms.ToolStripButton
	Friend WithEvents FindTexttoolStripButton As System.Windows.Forms.ToolStripButton
	Friend WithEvents toolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
	''' <summary>
	''' The tooltip states that this button and nextPathtoolStripButton work only if path processing
	''' was on when the file was opened.
	''' </summary>
	Friend WithEvents precedingPathtoolStripButton As System.Windows.Forms.ToolStripButton
	Friend WithEvents nextPathtoolStripButton As System.Windows.Forms.ToolStripButton
	Friend WithEvents toolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
	Friend WithEvents ExpandtoolStripButton As System.Windows.Forms.ToolStripButton
	Friend WithEvents CollapsetoolStripButton As System.Windows.Forms.ToolStripButton
	Friend WithEvents toolStripSeparator3 As System.Windows.Forms.ToolStripSeparator
	''' <summary>
	''' Starts disabled until code enables it for a selection.
	''' </summary>
	Friend WithEvents SaveFragmenttoolStripButton As System.Windows.Forms.ToolStripButton
	''' <summary>
	''' TabStop is off, so users reach it by mouse. SelectionChangeCommitted, Enter, Leave and KeyUp
	''' each have their own handler.
	''' </summary>
	Friend WithEvents recentFilesCombo As System.Windows.Forms.ComboBox
	''' <summary>
	''' The error grid's only column, in Fill mode. Rows are read-only and use the red row template.
	''' </summary>
	Friend WithEvents Column1 As System.Windows.Forms.DataGridViewTextBoxColumn
	Friend WithEvents Nodes As System.Windows.Forms.ToolStripStatusLabel
	Friend WithEvents Schemaname As System.Windows.Forms.ToolStripStatusLabel
	Friend WithEvents EncodingName As System.Windows.Forms.ToolStripStatusLabel
	Friend WithEvents LoadingIndicator As System.Windows.Forms.ToolStripStatusLabel
	Friend WithEvents toolStripProgressBar As System.Windows.Forms.ToolStripProgressBar
	Friend WithEvents Deleted As System.Windows.Forms.ToolStripStatusLabel
	''' <summary>
	''' Hidden and borderless with shortcuts off. It is the TextBox editor, with KeyUp going to
	''' Editor_KeyUp and Enter going to cb_Enter.
	''' </summary>
	Friend WithEvents textBox1 As System.Windows.Forms.TextBox
	''' <summary>
	''' Hidden. Its Tag marks it as the template whose gray "+" style is copied for labels in the
	''' node panel.
	''' </summary>
	Friend WithEvents label1 As System.Windows.Forms.Label
	''' <summary>
	''' A hidden, single-line RichTextBox editor with URL detection and shortcuts off. It shares
	''' Editor_KeyUp with textBox1 and also handles KeyDown, DoubleClick (ExpandTextBox), Click and
	''' Leave.
	''' </summary>
	Friend WithEvents textBox2 As System.Windows.Forms.RichTextBox
	''' <summary>
	''' The status strip shows Filename, Nodes and FilesizeLabel first, each with a right border.
	''' </summary>
	Friend WithEvents Filename As System.Windows.Forms.ToolStripStatusLabel
	''' <summary>
	''' The Name property is "Filesize", not the field name, so any lookup by control name must use
	''' "Filesize".
	''' </summary>
	Friend WithEvents FilesizeLabel As System.Windows.Forms.ToolStripStatusLabel

End Class
'end namespace
