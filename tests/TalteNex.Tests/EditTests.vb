Imports System.Reflection
Imports System.Windows.Forms
Imports TalteNex

' The Edit menu, the tree's context menu and the node panel beside the tree.
Public Class EditTests
    Implements IDisposable

    ''' <summary>
    ''' The sample opens as ten tree rows: the declaration, &lt;library&gt;, &lt;book id="b1"&gt;,
    ''' the First title, &lt;price&gt;, &lt;/book&gt;, &lt;book id="b2"&gt;, the Second title,
    ''' &lt;/book&gt; and &lt;/library&gt;. The counts asserted below rest on this: "of 10 Nodes",
    ''' ten rows left after a refused cut, and node number 4 being the First title.
    ''' </summary>
    Private Const Sample As String = "<?xml version=""1.0"" encoding=""utf-8""?>" & vbLf &
        "<library>" & vbLf &
        "  <book id=""b1"" lang=""en"">" & vbLf &
        "    <title>First</title>" & vbLf &
        "    <price>10</price>" & vbLf &
        "  </book>" & vbLf &
        "  <book id=""b2"">" & vbLf &
        "    <title>Second</title>" & vbLf &
        "  </book>" & vbLf &
        "</library>"

    ''' <summary>The document's rows as the tree keeps them (deleted rows are blank).</summary>
    Private Shared last As List(Of String)

    ''' <summary>
    ''' Returns the snapshot that Open stores after its steps have run. It is only meaningful once
    ''' Open has returned; during the steps it still holds Nothing or an earlier snapshot.
    ''' </summary>
    Private Shared Function Rows() As List(Of String)
        Return last
    End Function

    Private Shared Function LiveRows() As List(Of String)
        ' Reads the shared Form1.topList. Each item's text is the row's markup followed by its
        ' fields, such as "&v=1&e=true&nodetype=Text&". Rows that are blank after trimming are
        ' dropped, so rows emptied by a cut or delete do not count.
        Return Form1.topList.Items.Cast(Of Object)().Select(Function(o) o.ToString()).Where(Function(s) s.Trim().Length > 0).ToList()
    End Function

    ''' <summary>
    ''' This is a substring count, so one part can match several rows. After b1 is copied over b2,
    ''' Count("id=""b1""") is 2, since both start tags hold it.
    ''' </summary>
    Private Shared Function Count(part As String) As Integer
        Return Rows().Where(Function(r) r.Contains(part)).Count()
    End Function

    ''' <summary>Clicks the tree row whose text holds <paramref name="part"/>, as the user does.</summary>
    Private Shared Function SelectRow(h As UiHarness, part As String) As RichTextBox
        ' The tree draws each row as a RichTextBox child of xtv. Until the first one exists there
        ' is nothing to click.
        h.WaitFor(Function() h.Main.xtv.Controls.Count > 0)
        ' Only visible rows are searched, and the first match wins. For "<r><a/>e</r>", the part
        ' "e" skips "<r>" and "<a/>" and finds the text node. First throws when nothing matches,
        ' which fails the test.
        Dim row As RichTextBox = h.Main.xtv.Controls.OfType(Of RichTextBox)().First(Function(r) r.Visible AndAlso r.Text.Contains(part))
        ' The focus is given and awaited before the click, so the click lands on a row that
        ' already holds the focus, as a real one does.
        ' AClickSelectsItsRowThoughTheFocusHasNotArrived covers the opposite order.
        row.Focus()
        h.WaitFor(Function() row.Focused, 5)
        ' OnClick is protected on Control, so reflection calls it to raise the row's Click without
        ' a mouse.
        GetType(Control).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(row, New Object() {EventArgs.Empty})
        ' Lets the handlers queued by the click run, such as filling the node panel, before the
        ' caller reads the panel.
        Application.DoEvents()
        Return row
    End Function

    ''' <summary>The node panel's edit box of the attribute <paramref name="name"/>.</summary>
    Private Shared Function PanelBox(h As UiHarness, name As String) As RichTextBox
        ' Attribute boxes in the node panel are tagged "Attribute:" plus the attribute name, and
        ' the text box is tagged "Text". First throws if the selected node has no such attribute.
        Return h.Main.gbx.Controls.OfType(Of RichTextBox)().First(Function(c) String.Equals(c.Tag, "Attribute:" & name))
    End Function

    ''' <summary>
    ''' A fresh start for the next window: its own home, and the shared state an earlier window of
    ''' this process left (the "file read" flag, which lets the resize handler run before the
    ''' controls are joined, and the EOL choice, which the designer's check marks do not reset).
    ''' </summary>
    Private Shared Sub Fresh()
        ' Runs before any config edit in Open, so that edit lands in the home the next window
        ' reads.
        UiHarness.CleanHome()
        Form1.sourceRead = False
        Form1.lineEndings = 1
    End Sub

    ' xunit disposes the class after each test: the shared state goes back as well, so that a window
    ' of another test class, started next, does not meet it.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Only these two fields are reset here. The home folder is cleaned at the start of the
        ' next test by Fresh.
        Form1.sourceRead = False
        Form1.lineEndings = 1
    End Sub

    ''' <summary>
    ''' Runs the steps in a window opened on a temporary file holding the content. When paths is
    ''' set, the config is changed before the window starts, because the paths are only gathered
    ''' while the file opens.
    ''' </summary>
    Private Shared Sub Open(steps As Action(Of UiHarness), Optional content As String = Sample, Optional paths As Boolean = False)
        Fresh()
        If paths Then
            ' Options > "display XML paths" as the program saves it: the paths are gathered on open.
            Dim config As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & (AppConstants.LocalDataFolder & TalteNexConfig.ConfigFile).Replace("\", "/")
            Dim x As XDocument = XDocument.Load(config)
            x.Root.Add(New XElement(TalteNexConfig.ProcessXmlPaths, AppConstants.ProcessXmlPathsOn))
            x.Save(config)
        End If
        ' Cleared first, so that if this run never reaches its snapshot, Rows does not return the
        ' rows of the previous Open.
        last = Nothing
        UiHarness.Run(UiHarness.TempXml(content), Sub(h)
                                                     steps(h)
                                                     ' The snapshot is taken inside the callback, while
                                                     ' the window and its row list are still live.
                                                     last = LiveRows()
                                                 End Sub)
    End Sub

    <Fact>
    Public Sub NodePanelShowsTheSelectedNodeAndItsEditGoesIntoTheDocument()
        ' The labels are copied out inside the window, because the panel goes away with it.
        Dim captions As New List(Of String)
        Open(Sub(h)
                 SelectRow(h, "id=""b1""")
                 captions.AddRange(h.Main.gbx.Controls.OfType(Of Label)().Select(Function(l) l.Text))
                 Dim box As RichTextBox = PanelBox(h, "id")
                 box.Focus()
                 ' The new text stays in the box until the focus leaves it. Selecting another row
                 ' on the next line is what carries the edit into the document.
                 box.Text = "b9"
                 SelectRow(h, "Second")
             End Sub)
        Assert.Contains("@ lang", captions)
        ' The "&" right after ">" pins the end of the row text: the row is exactly the start tag
        ' with id changed and lang kept.
        Assert.Equal(1, Count("<book id=""b9"" lang=""en"">&"))
        Assert.Equal(0, Count("id=""b1"""))
        ' A text node of its own whose text also stands in the row's fields: only the text changes.
        Open(Sub(h)
                 ' "e" picks the text node row of "<r><a/>e</r>", and selecting "<a" afterwards
                 ' commits the edit.
                 SelectRow(h, "e")
                 Dim box As RichTextBox = h.Main.gbx.Controls.OfType(Of RichTextBox)().First(Function(c) String.Equals(c.Tag, "Text"))
                 box.Focus()
                 box.Text = "x"
                 SelectRow(h, "<a")
             End Sub, "<r><a/>e</r>")
        ' The row text becomes "x", while the fields after it (v=1, e=true, nodetype=Text) keep
        ' their values.
        Assert.Equal(1, Count("x&v=1&e=true&nodetype=Text&"))
    End Sub

    <Fact>
    Public Sub AClickSelectsItsRowThoughTheFocusHasNotArrived()
        Dim selected As String = Nothing
        Open(Sub(h)
                 ' Unlike SelectRow, no focus is given or awaited here. The click is raised
                 ' straight away, and SelectedNode is read with no DoEvents in between.
                 h.WaitFor(Function() h.Main.xtv.Controls.Count > 0)
                 ' Under Mono the first click after a dialog reaches the row before its focus does.
                 Dim row As RichTextBox = h.Main.xtv.Controls.OfType(Of RichTextBox)().First(Function(r) r.Text.Contains("Second"))
                 GetType(Control).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(row, New Object() {EventArgs.Empty})
                 selected = h.Main.xtv.SelectedNode.Text
             End Sub)
        Assert.Contains("Second", selected)
    End Sub

    <Fact>
    Public Sub CopyThenPasteOverwritesTheSelectedNode()
        Open(Sub(h)
                 SelectRow(h, "id=""b1""")
                 ' Copying a non-root node enables Paste; the next line checks this before
                 ' anything is pasted.
                 h.Main.Edit_Copy.PerformClick()
                 Assert.True(h.Main.Edit_Paste.Enabled)
                 SelectRow(h, "id=""b2""")
                 ' Paste overwrites by default. The b2 book and its rows are replaced by a copy of
                 ' b1, so "Second" is gone and id="b1" appears twice.
                 h.Main.Edit_Paste.PerformClick()
             End Sub)
        Assert.Equal(2, Count("id=""b1"""))
        Assert.Equal(0, Count("id=""b2"""))
        Assert.Equal(0, Count("Second"))
    End Sub

    <Fact>
    Public Sub PasteOverAOneRowNodeKeepsTheNodeCount()
        Dim status As String = Nothing
        Open(Sub(h)
                 ' <price>10</price> fills one row and so does the Second title. Pasting one over
                 ' the other swaps one node for one, and the count stays at 10.
                 SelectRow(h, "<price>")
                 h.Main.Edit_Copy.PerformClick()
                 SelectRow(h, "Second")
                 h.Main.Edit_Paste.PerformClick()
                 status = h.Main.statusStrip1.Items("Nodes").Text
             End Sub)
        Assert.Equal(0, Count("Second"))
        Assert.Equal(2, Count("<price>"))
        Assert.EndsWith(" of 10 Nodes", status)
    End Sub

    <Fact>
    Public Sub PasteWithPasteOverwritesOffPastesAfterTheSelectedNode()
        Dim status As String = Nothing
        Open(Sub(h)
                 ' One click turns the option off, which shows that it starts checked.
                 h.Main.Edit_PasteOption.PerformClick()
                 Assert.False(h.Main.Edit_PasteOption.Checked)
                 SelectRow(h, "id=""b1""")
                 h.Main.Edit_Copy.PerformClick()
                 SelectRow(h, "id=""b2""")
                 h.Main.Edit_Paste.PerformClick()
                 status = h.Main.statusStrip1.Items("Nodes").Text
             End Sub)
        Assert.EndsWith(" of 14 Nodes", status) ' 10 rows and the 4 pasted
        Assert.Equal(2, Count("id=""b1"""))
        Assert.Equal(1, Count("Second"))
        Dim r As List(Of String) = Rows()
        ' The last id="b1" row is the pasted copy. It lies after the Second title of b2, so the
        ' copy went in after the selected node rather than in its place.
        Assert.True(r.FindIndex(Function(x) x.Contains("Second")) < r.FindLastIndex(Function(x) x.Contains("id=""b1""")))
    End Sub

    <Fact>
    Public Sub CutDeletesTheSelectedNode()
        Dim shown As List(Of String) = Nothing
        Open(Sub(h)
                 SelectRow(h, "id=""b2""")
                 ' Cutting b2 removes its three rows (<book id="b2">, the Second title, </book>),
                 ' leaving 10 − 3 = 7, as asserted below.
                 h.Main.Edit_Cut.PerformClick()
                 ' Only row controls with text are counted, so emptied rows left in the tree are
                 ' not.
                 shown = h.Main.xtv.Controls.OfType(Of RichTextBox)().Select(Function(r) r.Text.Trim()).Where(Function(t) t.Length > 0).ToList()
             End Sub)
        Assert.Equal(0, Count("id=""b2"""))
        Assert.Equal(0, Count("Second"))
        Assert.Equal(1, Count("First"))
        ' The tree shows what is left, down to the end of the document.
        Assert.Equal(7, shown.Count)
        Assert.Equal("</library>", shown.Last())
    End Sub

    <Fact>
    Public Sub DeleteAttributeRemovesTheAttributeWhoseBoxIsSelected()
        Open(Sub(h)
                 SelectRow(h, "id=""b1""")
                 ' Focusing an attribute's box makes it the selected attribute. DoEvents lets the
                 ' focus handlers set the menu state before the click.
                 PanelBox(h, "lang").Focus()
                 Application.DoEvents()
                 h.Main.Edit_DeleteAttribute.PerformClick()
             End Sub)
        Assert.Equal(0, Count("lang="))
        Assert.Equal(1, Count("id=""b1"""))
    End Sub

    <Fact>
    Public Sub RenameAttributeRenamesTheSelectedAttribute()
        ' Runs the window directly instead of through Open, because the file path is needed
        ' afterwards to read what was saved.
        Dim file As String = UiHarness.TempXml(Sample)
        Dim row As String = Nothing, unanswered As List(Of String) = Nothing
        Fresh()
        UiHarness.Run(file,
            Sub(h)
                SelectRow(h, "id=""b1""")
                PanelBox(h, "lang").Focus()
                Application.DoEvents()
                ' The answer is registered before the click, because the click opens the InBox
                ' that it must fill.
                h.Answer(Function(f) AnswerInBox(f, "language"))
                h.Main.Edit_RenameAttribute.PerformClick()
                row = h.Main.xtv.Controls.OfType(Of RichTextBox)().First(Function(r) r.Text.Contains("b1")).Text
                ' An empty list means every registered answer found its dialog.
                unanswered = h.Unanswered
                h.Main.File_Save.PerformClick()
            End Sub)
        Assert.Empty(unanswered)
        Assert.Contains("language=", row)
        Dim saved As String = IO.File.ReadAllText(file)
        Assert.Contains("<book id=""b1"" language=""en"">", saved)
        Assert.DoesNotContain(" lang=", saved)
    End Sub

    <Fact>
    Public Sub RenameElementRenamesStartAndEndTag()
        Open(Sub(h)
                 SelectRow(h, "id=""b2""")
                 h.Answer(Function(f) AnswerInBox(f, "volume"))
                 h.Main.Edit_RenameElement.PerformClick()
             End Sub)
        ' Both tags of b2 are renamed, while the end tag of b1 stays as the single remaining
        ' </book>.
        Assert.Equal(1, Count("<volume id=""b2"""))
        Assert.Equal(1, Count("</volume>"))
        Assert.Equal(1, Count("</book>"))
    End Sub

    <Fact>
    Public Sub GoToStartOrEndTagSelectsTheMatchingTag()
        Dim selected As String = Nothing
        Open(Sub(h)
                 SelectRow(h, "id=""b2""")
                 ' From the start tag of b2, GoTo moves to its </book> row. DoEvents lets the new
                 ' selection settle before it is read.
                 h.Main.Edit_GoTo.PerformClick()
                 Application.DoEvents()
                 selected = h.Main.xtv.SelectedNode.Text
             End Sub)
        Assert.Contains("</book>", selected)
    End Sub

    <Fact>
    Public Sub GoToTreeNodeSelectsTheNodeByItsNumber()
        Dim selected As String = Nothing
        Open(Sub(h)
                 SelectRow(h, "library")
                 ' Nodes are numbered from the top starting at 1: 1 is the declaration, 2 is
                 ' <library>, 3 is <book id="b1"> and 4 is the First title, which the assert
                 ' expects.
                 h.Answer(Function(f) AnswerInBox(f, "4"))
                 h.Main.Edit_GoToNode.PerformClick()
                 Application.DoEvents()
                 selected = h.Main.xtv.SelectedNode.Text
             End Sub)
        Assert.Contains("First", selected)
    End Sub

    <Fact>
    Public Sub XmlDeclarationEditsTheDeclaration()
        Open(Sub(h)
                 SelectRow(h, "<?xml")
                 h.Answer(Function(f)
                              If f.Text <> "XML Declaration" Then Return False
                              ' The dialog's last combo box is taken as the standalone choice.
                              Dim boxes As List(Of ComboBox) = UiHarness.AllControls(f).OfType(Of ComboBox)().ToList()
                              Dim standalone As ComboBox = boxes.Last()
                              ' Picks the list item whose text is "yes" instead of typing it.
                              standalone.SelectedItem = standalone.Items.Cast(Of Object)().First(Function(i) i.ToString() = "yes")
                              Return UiHarness.ClickButton(f, "OK")
                          End Function)
                 h.Main.Edit_Xmldeclaration.PerformClick()
             End Sub)
        Assert.Equal(1, Count("standalone=""yes"""))
        ' An encoding typed into the dialog, none of the listed ones, is the one the document is saved in.
        Dim file As String = Nothing
        Open(Sub(h)
                 SelectRow(h, "<?xml")
                 h.Answer(Function(f)
                              If f.Text <> "XML Declaration" Then Return False
                              ' The first combo box with an editable text field takes a typed
                              ' encoding that is not in its list.
                              UiHarness.AllControls(f).OfType(Of ComboBox)().First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = "US-ASCII"
                              Return UiHarness.ClickButton(f, "OK")
                          End Function)
                 h.Main.Edit_Xmldeclaration.PerformClick()
                 ' The document's path is read while the window is open, so the saved file can be
                 ' checked after it closes.
                 file = Form1.xmlfile
                 h.Main.File_Save.PerformClick()
             End Sub)
        Assert.Contains("encoding=""US-ASCII""?>", IO.File.ReadAllText(file))
        ' The rest of the document survives being saved in the typed encoding.
        Assert.Contains("<title>Second</title>", IO.File.ReadAllText(file))
    End Sub

    <Fact>
    Public Sub EolConversionIsAppliedWhenTheFileIsSaved()
        Dim file As String = UiHarness.TempXml(Sample)
        Fresh()
        UiHarness.Run(file,
            Sub(h)
                SelectRow(h, "id=""b1""")
                ' Choosing Windows line endings clears the Unix check mark, so only one choice is
                ' marked at a time.
                h.Main.Edit_Eol_win.PerformClick()
                Assert.False(h.Main.Edit_Eol_unix.Checked)
                Dim box As RichTextBox = PanelBox(h, "id")
                box.Focus()
                box.Text = "b7"
                SelectRow(h, "Second")
                h.Main.File_Save.PerformClick()
            End Sub)
        Dim saved As String = IO.File.ReadAllText(file)
        Assert.Contains("b7", saved)
        Assert.Contains("</title>" & vbCrLf, saved)
    End Sub

    <Fact>
    Public Sub TreeContextMenuCopiesPastesAndCutsTheNode()
        Open(Sub(h)
                 ' The declaration is selected first, so each right-clicked row is not the
                 ' selected one and the menu must act on the clicked row.
                 SelectRow(h, "<?xml")
                 RightClickItem(h, "id=""b1""", "Copy")
                 RightClickItem(h, "id=""b2""", "Paste")
                 RightClickItem(h, "<price>", "Cut")
             End Sub)
        ' The copy of b1 brings a second <price> row, and the cut removes one of them, so one
        ' <price> is left. The declaration is untouched.
        Assert.Equal(2, Count("id=""b1"""))
        Assert.Equal(0, Count("id=""b2"""))
        Assert.Equal(1, Count("<price>"))
        Assert.Equal(1, Count("<?xml"))
    End Sub

    ''' <summary>Opens the context menu of the row holding <paramref name="part"/>, as a right click does, and picks an item.</summary>
    Private Shared Sub RightClickItem(h As UiHarness, part As String, item As String)
        Dim row As RichTextBox = h.Main.xtv.Controls.OfType(Of RichTextBox)().First(Function(r) r.Visible AndAlso r.Text.Contains(part))
        ' The window message of a right click (WM_CONTEXTMENU) at the row's top left corner.
        Dim at As Drawing.Point = row.PointToScreen(New Drawing.Point(5, 5))
        ' lParam packs the screen point with Y in the high 16 bits and X in the low 16 bits.
        Dim message As Message = Message.Create(row.Handle, &H7B, row.Handle, New IntPtr((at.Y << 16) Or at.X))
        ' WndProc is protected, so reflection hands the message to the row, which then opens its
        ' ContextMenuStrip.
        GetType(Control).GetMethod("WndProc", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(row, New Object() {message})
        Application.DoEvents()
        MenuItem(row, item).PerformClick()
        ' The menu is closed so the next call starts with no menu open.
        row.ContextMenuStrip.Close()
        Application.DoEvents()
    End Sub

    <Fact>
    Public Sub TreeContextMenuCopyPathPutsTheNodesPathOnTheClipboard()
        Dim path As String = Nothing
        Dim enabled As Boolean
        Open(Sub(h)
                 Dim row As RichTextBox = SelectRow(h, "Second")
                 Dim item As ToolStripItem = MenuItem(row, "Copy Path")
                 enabled = item.Enabled
                 item.PerformClick()
                 path = Clipboard.GetText()
             End Sub, paths:=True)
        Assert.True(enabled)
        ' The path names each step without a position, so the Second title of the second book is
        ' simply /library/book/title.
        Assert.Equal("/library/book/title", path)
    End Sub

    <Fact>
    Public Sub NodePanelTextMenuCopiesCutsAndPastesTheSelectedText()
        Open(Sub(h)
                 SelectRow(h, "id=""b1""")
                 Dim box As RichTextBox = PanelBox(h, "lang")
                 box.Focus()
                 box.Text = "abab"
                 ' Cut and Paste over a selection act on the selected characters, not on every "a" or "b".
                 box.Select(0, 1)
                 MenuItem(box, "Copy").PerformClick()
                 MenuItem(box, "Cut").PerformClick()
                 Assert.Equal("bab", box.Text)
                 box.Select(0, 1)
                 MenuItem(box, "Paste").PerformClick()
                 Assert.Equal("aab", box.Text)
                 box.SelectionStart = box.TextLength
                 MenuItem(box, "Paste").PerformClick()
                 SelectRow(h, "Second")
             End Sub)
        Assert.Equal(1, Count("lang=""aaba"""))
    End Sub

    ' ---- the harmless mistakes the jobs' code checks for ----

    <Fact>
    Public Sub CopyOfTheDocumentElementIsRefused()
        Dim pasteEnabled As Boolean = True
        Dim seen As New List(Of String)
        Open(Sub(h)
                 SelectRow(h, "<library>")
                 ' The reply is registered before the click that raises the message box.
                 Reply(h, "OK", seen)
                 h.Main.Edit_Copy.PerformClick()
                 ' Read after the refusal: since nothing was copied, Paste stays off.
                 pasteEnabled = h.Main.Edit_Paste.Enabled
             End Sub)
        Assert.Contains(seen, Function(t) t.Contains("Unable to copy selected node"))
        Assert.False(pasteEnabled)
    End Sub

    <Fact>
    Public Sub PasteOverTheDocumentElementIsRefused()
        Dim seen As New List(Of String)
        Open(Sub(h)
                 SelectRow(h, "id=""b1""")
                 h.Main.Edit_Copy.PerformClick()
                 SelectRow(h, "<library>")
                 Reply(h, "OK", seen)
                 h.Main.Edit_Paste.PerformClick()
             End Sub)
        ' The document is unchanged: b1 and b2 each appear once.
        Assert.Contains(seen, Function(t) t.Contains("Operation not allowed on this node"))
        Assert.Equal(1, Count("id=""b1"""))
        Assert.Equal(1, Count("id=""b2"""))
    End Sub

    <Fact>
    Public Sub CutOfTheDocumentElementAsksAndNoKeepsIt()
        Dim seen As New List(Of String)
        Open(Sub(h)
                 SelectRow(h, "<library>")
                 ' "No" answers the question about the root, so nothing is cut and all ten rows
                 ' remain.
                 Reply(h, "No", seen)
                 h.Main.Edit_Cut.PerformClick()
             End Sub)
        Assert.Contains(seen, Function(t) t.Contains("Xml must have a root element"))
        Assert.Equal(10, Rows().Count)
    End Sub

    <Fact>
    Public Sub CutOfAnEndTagIsRefused()
        Dim seen As New List(Of String)
        Open(Sub(h)
                 SelectRow(h, "</book>")
                 Reply(h, "OK", seen)
                 h.Main.Edit_Cut.PerformClick()
             End Sub)
        Assert.Contains(seen, Function(t) t.Contains("Cannot delete this node"))
        Assert.Equal(10, Rows().Count)
    End Sub

    <Fact>
    Public Sub RenameElementToAnIllegalNameIsRefused()
        Dim seen As New List(Of String)
        Open(Sub(h)
                 SelectRow(h, "id=""b2""")
                 ' Two answers are queued: the InBox takes "1bad", and the message box that
                 ' follows is answered "OK". Each helper returns False for a form it does not
                 ' handle, so each answer waits for its own dialog. "1bad" begins with a digit,
                 ' which an XML name may not.
                 h.Answer(Function(f) AnswerInBox(f, "1bad"))
                 Reply(h, "OK", seen)
                 h.Main.Edit_RenameElement.PerformClick()
             End Sub)
        Assert.Contains(seen, Function(t) t.Contains("Illegal character in tag name"))
        Assert.Equal(2, Count("<book id="))
        Assert.Equal(0, Count("1bad"))
    End Sub

    <Fact>
    Public Sub RenameAttributeToAnIllegalNameIsRefused()
        Dim seen As New List(Of String)
        Open(Sub(h)
                 SelectRow(h, "id=""b1""")
                 PanelBox(h, "lang").Focus()
                 Application.DoEvents()
                 ' A space is not allowed in an XML name.
                 h.Answer(Function(f) AnswerInBox(f, "a b"))
                 Reply(h, "OK", seen)
                 h.Main.Edit_RenameAttribute.PerformClick()
             End Sub)
        Assert.Contains(seen, Function(t) t.Contains("Illegal character in tag name"))
        Assert.Equal(1, Count("lang=""en"""))
    End Sub

    <Fact>
    Public Sub DeleteAndRenameAttributeAreOffOutsideAnAttributeBox()
        Dim deleteOn, renameOn, deleteOnDeclaration As Boolean
        Open(Sub(h)
                 SelectRow(h, "id=""b1""")
                 ' With the focus in the Text box, no attribute is selected, so both attribute
                 ' items are checked to be off.
                 h.Main.gbx.Controls.OfType(Of RichTextBox)().First(Function(c) String.Equals(c.Tag, "Text")).Focus()
                 Application.DoEvents()
                 deleteOn = h.Main.Edit_DeleteAttribute.Enabled
                 renameOn = h.Main.Edit_RenameAttribute.Enabled
                 SelectRow(h, "<?xml")
                 ' On the declaration, even an attribute box leaves Delete Attribute off.
                 PanelBox(h, "encoding").Focus()
                 Application.DoEvents()
                 deleteOnDeclaration = h.Main.Edit_DeleteAttribute.Enabled
             End Sub)
        Assert.False(deleteOn)
        Assert.False(renameOn)
        Assert.False(deleteOnDeclaration)
    End Sub

    <Fact>
    Public Sub GoToStartOrEndTagOnAnElementClosedOnItsOwnLineStaysPut()
        Dim selected As String = Nothing
        Open(Sub(h)
                 ' The Second title opens and closes on one row, so GoTo has no other tag to move
                 ' to.
                 SelectRow(h, "Second")
                 h.Main.Edit_GoTo.PerformClick()
                 Application.DoEvents()
                 selected = h.Main.xtv.SelectedNode.Text
             End Sub)
        Assert.Contains("<title>Second</title>", selected)
    End Sub

    <Fact>
    Public Sub GoToTreeNodePastTheLastNodeStaysPut()
        Dim selected As String = Nothing
        Open(Sub(h)
                 SelectRow(h, "id=""b2""")
                 ' 99 is past the tenth and last node, so the selection stays on b2.
                 h.Answer(Function(f) AnswerInBox(f, "99"))
                 h.Main.Edit_GoToNode.PerformClick()
                 Application.DoEvents()
                 selected = h.Main.xtv.SelectedNode.Text
             End Sub)
        Assert.Contains("id=""b2""", selected)
    End Sub

    <Fact>
    Public Sub XmlDeclarationWithAnotherNodeSelectedIsRefused()
        Dim seen As New List(Of String)
        Open(Sub(h)
                 SelectRow(h, "id=""b1""")
                 Reply(h, "OK", seen)
                 h.Main.Edit_Xmldeclaration.PerformClick()
             End Sub)
        Assert.Contains(seen, Function(t) t.Contains("The selected node must be XmlDeclaration"))
        ' The "&" after "?>" shows the declaration row's text is unchanged.
        Assert.Equal(1, Count("<?xml version=""1.0"" encoding=""utf-8""?>&"))
    End Sub

    <Fact>
    Public Sub NodePanelTextThatIsNotWellFormedIsRefused()
        Dim seen As New List(Of String)
        Dim refused As List(Of String) = Nothing
        Dim keptFocus As Boolean
        Open(Sub(h)
                 SelectRow(h, "Second")
                 Dim box As RichTextBox = h.Main.gbx.Controls.OfType(Of RichTextBox)().First(Function(c) String.Equals(c.Tag, "Text"))
                 box.Focus()
                 ' "a<b" holds an unescaped "<", so the text is not well-formed.
                 box.Text = "a<b"
                 Reply(h, "Ignore", seen)
                 ' Moving the focus to another row is what triggers the check. The message box
                 ' appears afterwards, so the next line waits for it to be answered.
                 h.Main.xtv.Controls.OfType(Of RichTextBox)().First(Function(r) r.Text.Contains("id=""b1""")).Focus()
                 h.WaitFor(Function() seen.Count > 0)
                 Application.DoEvents()
                 keptFocus = box.Focused
                 refused = LiveRows()
                 ' The box keeps the focus until its text is well-formed again.
                 box.Text = "Second"
                 SelectRow(h, "id=""b1""")
             End Sub)
        Assert.Contains(seen, Function(t) t.Contains("Position"))
        Assert.True(keptFocus)
        Assert.Contains(refused, Function(r) r.Contains("<title>Second</title>"))
        Assert.DoesNotContain(refused, Function(r) r.Contains("a<b"))
    End Sub

    ' ---- the rules the jobs rest on ----

    <Fact>
    Public Sub PasteAfterANodeOfAnotherDepthTakesThatDepth()
        Open(Sub(h)
                 ' Turns paste-overwrite off, so the copy is inserted rather than written over.
                 h.Main.Edit_PasteOption.PerformClick()
                 SelectRow(h, "id=""b2""")
                 h.Main.Edit_Copy.PerformClick()
                 SelectRow(h, "First")
                 h.Main.Edit_Paste.PerformClick()
             End Sub)
        Dim r As List(Of String) = Rows()
        ' The three pasted rows follow the First title directly and come before <price>. Their v
        ' fields read 2, 3 and 2.
        Dim at As Integer = r.FindIndex(Function(x) x.Contains("First")) + 1
        Assert.Contains("<book id=""b2"">&v=2&", r(at))
        Assert.Contains("&v=3&", r(at + 1))
        Assert.Contains("</book>&v=2&", r(at + 2))
        Assert.Contains("<price>", r(at + 3))
    End Sub

    <Fact>
    Public Sub EolConversionLineFeedOnlyIsTheDefaultAndNoneJoinsTheLines()
        ' The Unix file starts with CRLF endings, so a save that keeps none of the CR characters
        ' shows the conversion. The second file keeps LF endings for the remove option.
        Dim unixFile As String = UiHarness.TempXml(Sample.Replace(vbLf, vbCrLf))
        Dim noneFile As String = UiHarness.TempXml(Sample)
        For Each file As String In {unixFile, noneFile}
            Dim target As String = file
            Fresh()
            UiHarness.Run(target,
                Sub(h)
                    ' Line feeds only is the choice checked when a window opens after Fresh.
                    Assert.True(h.Main.Edit_Eol_unix.Checked)
                    If target = noneFile Then h.Main.Edit_Eol_remove.PerformClick()
                    SelectRow(h, "id=""b1""")
                    Dim box As RichTextBox = PanelBox(h, "id")
                    box.Focus()
                    box.Text = "b7"
                    SelectRow(h, "Second")
                    h.Main.File_Save.PerformClick()
                End Sub)
        Next
        Dim unixText As String = IO.File.ReadAllText(unixFile)
        Assert.Contains("</title>" & vbLf, unixText)
        Assert.DoesNotContain(vbCr, unixText)
        Dim noneText As String = IO.File.ReadAllText(noneFile)
        Assert.Contains("b7", noneText)
        Assert.DoesNotContain(vbLf, noneText)
        Assert.DoesNotContain(vbCr, noneText)
    End Sub

    ''' <summary>Answers the next message box by <paramref name="button"/>, keeping its text in <paramref name="texts"/>.</summary>
    Private Shared Sub Reply(h As UiHarness, button As String, texts As List(Of String))
        h.Answer(Function(f)
                     ' A message box is recognised by its private field msgbox_text. Any other
                     ' form returns False so that another answer can take it.
                     Dim field As FieldInfo = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                     If field Is Nothing OrElse Not UiHarness.ClickButton(f, button) Then Return False
                     ' The text is read from the form after the button is clicked, as the form
                     ' object is still held.
                     texts.Add(CStr(field.GetValue(f)))
                     Return True
                 End Function)
    End Sub

    Private Shared Function MenuItem(owner As Control, text As String) As ToolStripItem
        ' Matches the exact item text. First throws when the owner's menu has no such item.
        Return owner.ContextMenuStrip.Items.Cast(Of ToolStripItem)().First(Function(i) i.Text = text)
    End Function

    Private Shared Function AnswerInBox(f As Form, text As String) As Boolean
        If Not TypeOf f Is InBox Then Return False
        ' The InBox's first TextBox takes the answer before OK is clicked.
        UiHarness.AllControls(f).OfType(Of TextBox)().First().Text = text
        Return UiHarness.ClickButton(f, "OK")
    End Function

End Class
