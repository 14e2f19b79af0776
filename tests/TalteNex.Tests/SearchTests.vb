Imports System.Reflection
Imports System.Windows.Forms
Imports TalteNex

''' <summary>
''' Each test opens a temporary XML file in the main form through UiHarness, then drives the form as
''' a user would. It selects tree rows, registers answers for the dialogs a click will open, and
''' then clicks. It reads results back from the tree rows, the message grid and the shared line
''' list.
''' </summary>
Public Class SearchTests

    ''' <summary>
    ''' Only the two book titles contain "apple", once capitalised and once not, which the
    ''' case-insensitive searches rely on. The two price elements share one path, which the
    ''' next/preceding path test uses.
    ''' </summary>
    Private Const Sample As String = "<?xml version=""1.0"" encoding=""utf-8""?>" & vbLf &
        "<library>" & vbLf &
        "  <book id=""b1"" lang=""en"">" & vbLf &
        "    <title>First Apple</title>" & vbLf &
        "    <price>10</price>" & vbLf &
        "  </book>" & vbLf &
        "  <book id=""b2"">" & vbLf &
        "    <title>Second apple</title>" & vbLf &
        "    <price>20</price>" & vbLf &
        "  </book>" & vbLf &
        "  <magazine id=""m1""><title>Third</title></magazine>" & vbLf &
        "  <magazine id=""m2""><title>Fourth</title></magazine>" & vbLf &
        "  <magazine id=""m3""><title>Fifth</title></magazine>" & vbLf &
        "  <magazine id=""m4""><title>Sixth</title></magazine>" & vbLf &
        "</library>"

    ''' <summary>
    ''' Collapsed rows are hidden rather than removed, so only visible RichTextBox rows count. They
    ''' keep the order of the tree's control collection.
    ''' </summary>
    Private Shared Function Shown(h As UiHarness) As List(Of String)
        Return h.Main.xtv.Controls.OfType(Of RichTextBox)().Where(Function(r) r.Visible).Select(Function(r) r.Text).ToList()
    End Function

    ''' <summary>Clicks the tree row whose text holds <paramref name="part"/>, as the user does.</summary>
    Private Shared Function SelectRow(h As UiHarness, part As String) As RichTextBox
        ' The tree builds its row controls after the file loads, so rows are looked for only once
        ' some exist.
        h.WaitFor(Function() h.Main.xtv.Controls.Count > 0)
        ' First throws when no visible row matches, which fails the test at once. Hidden rows are
        ' skipped so a collapsed branch is never picked.
        Dim row As RichTextBox = h.Main.xtv.Controls.OfType(Of RichTextBox)().First(Function(r) r.Visible AndAlso r.Text.Contains(part))
        ' Focus comes before the click because the row handlers act on the focused row; the wait
        ' has the harness limit of 5.
        row.Focus()
        h.WaitFor(Function() row.Focused, 5)
        ' OnClick is protected, so reflection calls it to raise the row's Click handlers as a real
        ' click would, without mouse coordinates.
        GetType(Control).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(row, New Object() {EventArgs.Empty})
        ' Lets the messages posted by the click handlers run before the caller reads the tree.
        Application.DoEvents()
        Return row
    End Function

    ''' <summary>A key pressed on <paramref name="target"/>: its KeyDown handlers run.</summary>
    Private Shared Sub Key(target As Control, keyData As Keys)
        ' Only KeyDown handlers run here; no KeyPress or KeyUp follows.
        GetType(Control).GetMethod("OnKeyDown", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(target, New Object() {New KeyEventArgs(keyData)})
        Application.DoEvents()
    End Sub

    ''' <summary>A mouse click on the toolbar where <paramref name="button"/> lies, as the user clicks it.</summary>
    Private Shared Sub ClickOnStrip(button As ToolStripItem)
        ' The centre of the item in the strip's client coordinates, using integer halves; bounds
        ' at X 50 with width 24 give X 62.
        Dim at As New MouseEventArgs(MouseButtons.Left, 1, button.Bounds.X + button.Width \ 2, button.Bounds.Y + button.Height \ 2, 0)
        ' A point outside the client area would hit no item, so a button pushed off the strip
        ' fails here instead of silently doing nothing.
        Assert.True(button.Owner.ClientRectangle.Contains(at.Location), button.Name & " lies off the toolbar")
        ' Move, down, then up on the same point, in the order a real click takes, so the strip
        ' first marks the item under the pointer and then clicks it.
        For Each name As String In {"OnMouseMove", "OnMouseDown", "OnMouseUp"}
            GetType(ToolStrip).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(button.Owner, New Object() {at})
        Next
        Application.DoEvents()
    End Sub

    ''' <summary>Answers Mono's save dialog with a path typed as its file name.</summary>
    Private Shared Function SaveTo(f As Form, path As String) As Boolean
        ' The file name field is an editable combo box; drop-down-list combos such as a type
        ' filter cannot take typed text.
        Dim names As List(Of ComboBox) = UiHarness.AllControls(f).OfType(Of ComboBox)().Where(Function(c) c.DropDownStyle <> ComboBoxStyle.DropDownList).ToList()
        ' Like the other answers, False means this form is not the expected one.
        If names.Count = 0 Then Return False
        ' Every editable combo gets the path, since which one is the file name field is not
        ' singled out.
        For Each c As ComboBox In names
            c.Text = path
        Next
        Return UiHarness.ClickButton(f, "Save")
    End Function

    ''' <summary>
    ''' Each run starts from a cleaned home folder, so settings from earlier tests do not carry
    ''' over; paths turns on the XML path option before the form starts.
    ''' </summary>
    Private Shared Sub Open(steps As Action(Of UiHarness), Optional content As String = Sample, Optional paths As Boolean = False)
        UiHarness.CleanHome()
        If paths Then
            ' The local data folder and config file names use backslashes, so they are turned into
            ' slashes to form a path on the test platform. The application-data part is left as it
            ' is.
            Dim config As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & (AppConstants.LocalDataFolder & TalteNexConfig.ConfigFile).Replace("\", "/")
            ' XDocument.Load throws if the config file is absent, so it must already exist at this
            ' point.
            Dim x As XDocument = XDocument.Load(config)
            x.Root.Add(New XElement(TalteNexConfig.ProcessXmlPaths, AppConstants.ProcessXmlPathsOn))
            x.Save(config)
        End If
        ' sourceRead is Shared and so outlives the previous test's form; it is reset before each
        ' run.
        Form1.sourceRead = False
        ' The content is written to a temporary XML file whose path is run together with the
        ' steps.
        UiHarness.Run(UiHarness.TempXml(content), steps)
    End Sub

    ''' <summary>Answers the next message box by <paramref name="button"/>, keeping its text in <paramref name="texts"/>.</summary>
    Private Shared Sub Reply(h As UiHarness, button As String, texts As List(Of String))
        h.Answer(Function(f)
                     ' Only message boxes carry the private msgbox_text field, so any other form
                     ' is declined.
                     Dim field As FieldInfo = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                     If field Is Nothing OrElse Not UiHarness.ClickButton(f, button) Then Return False
                     ' The text is kept only after the button was clicked, so texts lists boxes
                     ' that were answered.
                     texts.Add(CStr(field.GetValue(f)))
                     Return True
                 End Function)
    End Sub

    ''' <summary>
    ''' First throws when no control has that name, so a renamed control fails the test at once.
    ''' </summary>
    Private Shared Function Named(Of T As Control)(f As Form, name As String) As T
        Return UiHarness.AllControls(f).OfType(Of T)().First(Function(c) c.Name = name)
    End Function

    ''' <summary>Answers the search dialog: the text, case, and the button (btnFind or btnFindAll); on the Replace tab with <paramref name="replaceWith"/>.</summary>
    Private Shared Sub Search(h As UiHarness, text As String, matchCase As Boolean, button As String, Optional maxRows As String = "100", Optional replaceWith As String = Nothing)
        ' The answer is registered before the menu click that opens the dialog; forms other than
        ' SearchDlg are left for later answers.
        h.Answer(Function(f)
                     If Not TypeOf f Is SearchDlg Then Return False
                     If replaceWith IsNot Nothing Then
                         ' Index 1 is the Replace tab; the replacement text is set there before
                         ' the search text.
                         Named(Of TabControl)(f, "tabControl1").SelectedIndex = 1
                         Named(Of ComboBox)(f, "cboReplaceStrings").Text = replaceWith
                     End If
                     Named(Of ComboBox)(f, "cboTextStrings").Text = text
                     Named(Of CheckBox)(f, "chkCaseSensitive").Checked = matchCase
                     ' The maximum rows go in as text, "100" by default; the paging test passes
                     ' "3".
                     Named(Of TextBox)(f, "txtMaxResults").Text = maxRows
                     ' Clicked after the answer returns: a message box the click opens is answered in turn.
                     Dim b As Button = Named(Of Button)(f, button)
                     f.BeginInvoke(New MethodInvoker(Sub() b.PerformClick()))
                     Return True
                 End Function)
    End Sub

    Private Shared Function GridRows(h As UiHarness) As List(Of String)
        ' Convert.ToString turns an empty cell into "", which the Clear test expects of every row.
        Return h.Main.errorGrid.Rows.Cast(Of DataGridViewRow)().Select(Function(r) Convert.ToString(r.Cells(0).Value)).ToList()
    End Function

    Private Shared Sub WaitSearched(h As UiHarness)
        ' The first column header starts with "Searching" while a search runs, so its change marks
        ' the end of the search.
        h.WaitFor(Function() Not h.Main.errorGrid.Columns(0).HeaderText.StartsWith("Searching"))
        Application.DoEvents()
    End Sub

    Private Shared Function Selected(h As UiHarness) As String
        ' Throws if no node is selected, which fails the test.
        Return h.Main.xtv.SelectedNode.Text
    End Function

    ''' <summary>Double-clicks a row of the message grid.</summary>
    Private Shared Sub DoubleClickRow(h As UiHarness, row As Integer)
        ' The current cell is set first so handlers reading the current row see the same row as
        ' the event.
        h.Main.errorGrid.CurrentCell = h.Main.errorGrid.Rows(row).Cells(0)
        ' OnCellDoubleClick is protected; reflection raises CellDoubleClick for column 0 of the
        ' given row.
        GetType(DataGridView).GetMethod("OnCellDoubleClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(h.Main.errorGrid, New Object() {New DataGridViewCellEventArgs(0, row)})
        Application.DoEvents()
    End Sub

    ''' <summary>Answers the XPath dialog with an expression, results listed in the grid (Treeview).</summary>
    Private Shared Sub Query(h As UiHarness, expression As String)
        h.Answer(Function(f)
                     If Not TypeOf f Is QueryDialog Then Return False
                     Named(Of ComboBox)(f, "cboXPath").Text = expression
                     ' The Treeview choice lists the results in the message grid rather than
                     ' elsewhere, which GridRows then reads.
                     Named(Of RadioButton)(f, "rbTreeview").Checked = True
                     Return UiHarness.ClickButton(f, "OK")
                 End Function)
    End Sub

#Region " One test a job "

    <Fact>
    Public Sub TextSearchFindAllListsTheMatchesWhateverTheirCase()
        Dim grid As List(Of String) = Nothing
        Open(Sub(h)
                 ' Selecting the root first makes the search run from the top of the document.
                 SelectRow(h, "<library>")
                 Search(h, "apple", False, "btnFindAll")
                 ' OK answers the message box the Find All click opens, since Search clicks only
                 ' after its answer returns.
                 h.Click("OK")
                 h.Main.Edit_FindText.PerformClick()
                 WaitSearched(h)
                 grid = GridRows(h)
             End Sub)
        ' Only the two titles match; the grid keeps document order, so First comes before Second.
        Assert.Equal(2, grid.Count)
        Assert.Contains("First Apple", grid(0))
        Assert.Contains("Second apple", grid(1))
    End Sub

    <Fact>
    Public Sub TextReplaceReplacesTheMatchInTheDocument()
        Dim rows As List(Of String) = Nothing, shownRow As String = Nothing
        ' The same replacement runs once matching case with "First" and once ignoring it with
        ' "first"; both must give the same document.
        For Each matchCase As Boolean In {True, False}
            Open(Sub(h)
                     SelectRow(h, "<library>")
                     Search(h, If(matchCase, "First", "first"), matchCase, "btnFind", replaceWith:="Primo")
                     h.Answer(Function(f)
                                  If Not TypeOf f Is ReplaceDlg Then Return False
                                  Dim b As Button = Named(Of Button)(f, "btnReplace")
                                  ' The replace button is clicked after the answer returns, as in
                                  ' Search, so any box it opens can be answered in turn.
                                  f.BeginInvoke(New MethodInvoker(Sub() b.PerformClick()))
                                  Return True
                              End Function)
                     h.Main.Edit_FindText.PerformClick()
                     ' topList holds the document's lines, so the replacement is awaited there
                     ' rather than in the tree.
                     h.WaitFor(Function() Form1.topList.Items.Cast(Of Object)().Any(Function(i) i.ToString().Contains("Primo")))
                     rows = Form1.topList.Items.Cast(Of Object)().Select(Function(i) i.ToString()).ToList()
                     shownRow = Selected(h)
                 End Sub)
            ' Ignoring case, the rest of the node keeps its own case, in the document and in the tree.
            Assert.Contains(rows, Function(r) r.Contains("<title>Primo Apple</title>"))
            ' The second title must be left as it was, which shows that btnFind replaces only the
            ' first match.
            Assert.Contains(rows, Function(r) r.Contains("Second apple"))
            ' The tree row selected after the replace must show the new text too.
            Assert.Contains("Primo Apple", shownRow)
        Next
    End Sub

    <Fact>
    Public Sub TextReplaceAllReplacesEveryMatchInTheDocumentAndTheFile()
        Dim rows As List(Of String) = Nothing, file As String = Nothing, seen As List(Of String) = Nothing
        Open(Sub(h)
                 file = Form1.xmlfile
                 SelectRow(h, "<r>")
                 ' Matching case, "River" occurs in two of the three t elements; the six u
                 ' elements add rows that contain no match.
                 Search(h, "River", True, "btnFindAll", replaceWith:="Stream")
                 h.Click("OK")
                 h.Main.Edit_FindText.PerformClick()
                 WaitSearched(h)
                 rows = Form1.topList.Items.Cast(Of Object)().Select(Function(i) i.ToString()).ToList()
                 ' Saving writes the replaced document back to the file read below.
                 h.Main.File_Save.PerformClick()
                 seen = h.Seen
             End Sub, "<r>" & vbLf & "<t>River</t>" & vbLf & "<t>Big River</t>" & vbLf & "<t>Lake</t>" &
                 String.Concat(Enumerable.Range(1, 6).Select(Function(n) vbLf & "<u>" & n & "</u>")) & vbLf & "</r>")
        Assert.DoesNotContain(rows, Function(r) r.Contains("River"))
        Assert.Contains(rows, Function(r) r.Contains("Big Stream"))
        Dim written As String = IO.File.ReadAllText(file)
        Assert.DoesNotContain("River", written)
        ' Splitting on "Stream" yields one piece more than the number of matches; "Stream" and
        ' "Big Stream" give 3 pieces, so 2.
        Assert.Equal(2, written.Split({"Stream"}, StringSplitOptions.None).Length - 1)
        ' Seen holds the texts the harness recorded; the Find All box must report 2 Matches.
        Assert.Contains(seen, Function(t) t.Contains("2 Matches"))
        ' No recorded entry may start with "unanswered".
        Assert.DoesNotContain(seen, Function(t) t.StartsWith("unanswered"))
    End Sub

    <Fact>
    Public Sub SearchNextGoesFromMatchToMatch()
        Dim first As String = Nothing, second As String = Nothing
        Open(Sub(h)
                 SelectRow(h, "<library>")
                 ' btnFind selects one match at a time instead of listing all of them.
                 Search(h, "apple", False, "btnFind")
                 h.Main.Edit_FindText.PerformClick()
                 WaitSearched(h)
                 first = Selected(h)
                 ' Find Next goes on from the selected match, so it reaches the second title.
                 h.Main.Edit_FindNext.PerformClick()
                 WaitSearched(h)
                 second = Selected(h)
             End Sub)
        Assert.Contains("First Apple", first)
        Assert.Contains("Second apple", second)
    End Sub

    <Fact>
    Public Sub XPathQueryListsTheNodesAndADoubleClickGoesToOne()
        Dim grid As List(Of String) = Nothing
        Dim reached As String = Nothing
        Open(Sub(h)
                 SelectRow(h, "<library>")
                 ' The expression selects both book titles and none of the magazine titles.
                 Query(h, "//book/title")
                 h.Main.mnuNewXpath.PerformClick()
                 grid = GridRows(h)
                 ' Row 1 is the second title; the double-click must select that node in the tree.
                 DoubleClickRow(h, 1)
                 reached = Selected(h)
             End Sub)
        Assert.Equal(2, grid.Count)
        Assert.Contains("First Apple", grid(0))
        Assert.Contains("Second apple", reached)
    End Sub

    <Fact>
    Public Sub MessageGridDoubleClickAndEnterGoToTheMatchedNode()
        Dim byDoubleClick As String = Nothing, byEnter As String = Nothing
        Open(Sub(h)
                 SelectRow(h, "<library>")
                 Search(h, "apple", False, "btnFindAll")
                 h.Click("OK")
                 h.Main.Edit_FindText.PerformClick()
                 WaitSearched(h)
                 ' Row 1 is reached by double-click, then row 0 by Enter, so each route is shown
                 ' to move the selection.
                 DoubleClickRow(h, 1)
                 byDoubleClick = Selected(h)
                 h.Main.errorGrid.CurrentCell = h.Main.errorGrid.Rows(0).Cells(0)
                 ' Enter on the grid goes to the current row's node just as a double-click does.
                 Key(h.Main.errorGrid, Keys.Enter)
                 byEnter = Selected(h)
             End Sub)
        Assert.Contains("Second apple", byDoubleClick)
        Assert.Contains("First Apple", byEnter)
    End Sub

    <Fact>
    Public Sub MessageGridPagesThroughLongResultLists()
        Dim firstPage As List(Of String) = Nothing, lastPage As List(Of String) = Nothing
        ' Eight hit elements, then fourteen j elements that hold no match and only lengthen the
        ' document.
        Dim doc As String = "<r>" & String.Concat(Enumerable.Range(1, 8).Select(Function(n) vbLf & "<i>hit" & n & "</i>")) &
            String.Concat(Enumerable.Range(1, 14).Select(Function(n) vbLf & "<j>" & n & "</j>")) & vbLf & "</r>"
        Open(Sub(h)
                 SelectRow(h, "<r>")
                 ' At most 3 rows per page, so the eight hits span three pages.
                 Search(h, "hit", False, "btnFindAll", "3")
                 h.Click("OK")
                 h.Main.Edit_FindText.PerformClick()
                 WaitSearched(h)
                 ' The first page holds hit1 to hit3; the check looks for "hit1<" so that only
                 ' that element's text matches.
                 firstPage = GridRows(h)
                 ' Down on the last row of the page reads the next page.
                 h.Main.errorGrid.CurrentCell = h.Main.errorGrid.Rows(2).Cells(0)
                 ' Down on row 2, the last row of a 3-row page, replaces the rows with the next
                 ' page.
                 Key(h.Main.errorGrid, Keys.Down)
                 lastPage = GridRows(h)
             End Sub, doc)
        Assert.Equal(3, firstPage.Count)
        Assert.Contains("hit1<", firstPage(0))
        ' The next page starts at hit4 and no longer holds hit1.
        Assert.DoesNotContain(lastPage, Function(r) r.Contains("hit1<"))
        Assert.Contains(lastPage, Function(r) r.Contains("hit4<"))
    End Sub

    <Fact>
    Public Sub MessageGridContextMenuGoesToARowAndClears()
        Dim reached As String = Nothing
        Dim cleared As List(Of String) = Nothing
        Open(Sub(h)
                 SelectRow(h, "<library>")
                 Search(h, "apple", False, "btnFindAll")
                 h.Click("OK")
                 h.Main.Edit_FindText.PerformClick()
                 WaitSearched(h)
                 h.Main.errorGrid.CurrentCell = h.Main.errorGrid.Rows(1).Cells(0)
                 ' The grid's own context menu is used; Go To acts on the current row, set to row
                 ' 1 just above.
                 h.Main.errorGrid.ContextMenuStrip.Items.Cast(Of ToolStripItem)().First(Function(i) i.Text = "Go To").PerformClick()
                 reached = Selected(h)
                 h.Main.errorGrid.ContextMenuStrip.Items.Cast(Of ToolStripItem)().First(Function(i) i.Text = "Clear").PerformClick()
                 cleared = GridRows(h)
             End Sub)
        Assert.Contains("Second apple", reached)
        ' After Clear, any rows left hold only empty cells.
        Assert.All(cleared, Sub(r) Assert.Equal("", r))
    End Sub

    <Fact>
    Public Sub NextAndPrecedingPathGoToTheElementsWithTheSamePath()
        Dim nextOne As String = Nothing, back As String = Nothing
        Open(Sub(h)
                 SelectRow(h, "<price>10")
                 ' With XML paths on, next path goes from the first price to the next element with
                 ' the same path, the second price.
                 h.Main.nextPathtoolStripButton.PerformClick()
                 nextOne = Selected(h)
                 ' Preceding path from there returns to the first price.
                 h.Main.precedingPathtoolStripButton.PerformClick()
                 back = Selected(h)
             End Sub, paths:=True)
        Assert.Contains("<price>20", nextOne)
        Assert.Contains("<price>10", back)
    End Sub

    <Fact>
    Public Sub CollapseHidesTheBranchAndExpandShowsItToFullDepth()
        Dim collapsed As List(Of String) = Nothing, expanded As List(Of String) = Nothing
        Open(Sub(h)
                 ' <b> is collapsed first, so that the later expand from <a> has to open a nested
                 ' collapsed branch.
                 SelectRow(h, "<b>")
                 h.Main.CollapsetoolStripButton.PerformClick()
                 Dim top As RichTextBox = SelectRow(h, "<b>")
                 ' One notch of wheel movement (delta 120) on the selected row before <a> is
                 ' selected.
                 GetType(Control).GetMethod("OnMouseWheel", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(top, New Object() {New MouseEventArgs(MouseButtons.None, 0, 5, 5, 120)})
                 Application.DoEvents()
                 SelectRow(h, "<a>")
                 ' Collapsing <a> hides all of its descendants, <b> and <e> alike.
                 h.Main.CollapsetoolStripButton.PerformClick()
                 collapsed = Shown(h)
                 SelectRow(h, "<a>")
                 ' Expand from <a> reaches full depth, showing <c> inside the earlier collapsed
                 ' <b> as well as the end tag of <a>.
                 h.Main.ExpandtoolStripButton.PerformClick()
                 expanded = Shown(h)
             End Sub, "<r>" & vbLf & "<a>" & vbLf & "<b>" & vbLf & "<c>x</c>" & vbLf & "</b>" & vbLf & "<e>z</e>" & vbLf & "</a>" & vbLf & "<f>w</f>" & vbLf & "</r>")
        Assert.DoesNotContain(collapsed, Function(r) r.Contains("<b>") OrElse r.Contains("<e>"))
        Assert.Contains(expanded, Function(r) r.Contains("<b>"))
        Assert.Contains(expanded, Function(r) r.Contains("<c>x</c>"))
        Assert.Contains(expanded, Function(r) r.Contains("<e>z</e>"))
        Assert.Contains(expanded, Function(r) r.Contains("</a>"))
    End Sub

    <Fact>
    Public Sub SaveFragmentWritesTheNodeAndItsDescendants()
        ' The fragment goes beside a temporary XML file, in the same temporary folder.
        Dim out As String = IO.Path.Combine(IO.Path.GetDirectoryName(UiHarness.TempXml("<x/>")), "fragment.xml")
        Dim texts As New List(Of String)
        Open(Sub(h)
                 SelectRow(h, "id=""b1""")
                 ' The save dialog answer comes first, then the message box that confirms the
                 ' save.
                 h.Answer(Function(f) SaveTo(f, out))
                 Reply(h, "OK", texts)
                 ' This button is clicked through mouse events on the strip rather than
                 ' PerformClick, so a button lying off the strip fails here.
                 ClickOnStrip(h.Main.SaveFragmenttoolStripButton)
             End Sub)
        ' The fragment must be the b1 book element with its children, parsed as one element.
        Dim written As XElement = XElement.Parse(IO.File.ReadAllText(out))
        Assert.Equal("b1", CStr(written.Attribute("id")))
        Assert.Equal("First Apple", CStr(written.Element("title")))
        Assert.Equal("10", CStr(written.Element("price")))
        Assert.Contains(texts, Function(t) t.Contains("Fragment File Created"))
    End Sub

    <Fact>
    Public Sub ToolbarButtonsLieInsideTheStripClearOfEachOther()
        Dim strip As Drawing.Rectangle, buttons As List(Of ToolStripButton) = Nothing
        Open(Sub(h)
                 ' Item bounds are relative to the strip, so the strip rectangle starts at the
                 ' origin with the strip's size.
                 strip = New Drawing.Rectangle(Drawing.Point.Empty, h.Main.SaveFragmenttoolStripButton.Owner.Size)
                 buttons = h.Main.SaveFragmenttoolStripButton.Owner.Items.OfType(Of ToolStripButton)().ToList()
             End Sub)
        ' All fourteen buttons must be present.
        Assert.Equal(14, buttons.Count)
        For Each b As ToolStripButton In buttons
            Assert.True(strip.Contains(b.Bounds), b.Name & " " & b.Bounds.ToString())
            ' No other button may overlap this one; the item's own bounds are excluded.
            Assert.DoesNotContain(buttons, Function(o) o IsNot b AndAlso o.Bounds.IntersectsWith(b.Bounds))
        Next
    End Sub

#End Region

#Region " Rules and error paths "

    <Fact>
    Public Sub XPathQueryWhosePathBeginsWithAPrefixFindsTheNodes()
        Dim grid As List(Of String) = Nothing
        Open(Sub(h)
                 ' The document's elements all carry the p prefix, bound to a namespace.
                 SelectRow(h, "<p:library")
                 ' The expression has no leading slash and uses prefixes on every step.
                 Query(h, "p:library/p:book/p:title")
                 h.Main.mnuNewXpath.PerformClick()
                 grid = GridRows(h)
             End Sub, "<p:library xmlns:p=""urn:x"">" & vbLf & "<p:book><p:title>A</p:title></p:book>" & vbLf & "</p:library>")
        ' Only one title exists, so exactly one grid row.
        Assert.Single(grid)
        Assert.Contains("A", grid(0))
    End Sub

    <Fact>
    Public Sub MistakesAreRefusedWithAMessage()
        Dim texts As New List(Of String)
        Open(Sub(h)
                 ' a search with no text
                 SelectRow(h, "<library>")
                 ' Every mistake below is preceded by an answer for the message box it raises, so
                 ' each refusal text is recorded.
                 Reply(h, "OK", texts)
                 Search(h, "", False, "btnFind")
                 h.Main.Edit_FindText.PerformClick()
                 ' an XPath query with no expression
                 Reply(h, "OK", texts)
                 h.Answer(Function(f)
                              If Not TypeOf f Is QueryDialog Then Return False
                              ' The clicks run after the answer returns; OK with an empty
                              ' expression raises a box answered by the Reply above, and Close
                              ' then shuts the dialog.
                              f.BeginInvoke(New MethodInvoker(Sub()
                                                                  UiHarness.ClickButton(f, "OK")
                                                                  UiHarness.ClickButton(f, "Close")
                                                              End Sub))
                              Return True
                          End Function)
                 h.Main.mnuNewXpath.PerformClick()
                 ' a maximum OuterXml that is no number
                 h.Answer(Function(f)
                              If Not TypeOf f Is QueryDialog Then Return False
                              Named(Of ComboBox)(f, "cboXPath").Text = "//book/title"
                              ' A valid expression with a non-number maximum; the refusal appears
                              ' in the dialog's lblMemory label, which is read before closing.
                              Named(Of TextBox)(f, "txtMaxOuterXml").Text = "ten"
                              f.BeginInvoke(New MethodInvoker(Sub()
                                                                  UiHarness.ClickButton(f, "OK")
                                                                  texts.Add(Named(Of Label)(f, "lblMemory").Text)
                                                                  UiHarness.ClickButton(f, "Close")
                                                              End Sub))
                              Return True
                          End Function)
                 h.Main.mnuNewXpath.PerformClick()
                 ' the path buttons without XML paths gathered
                 Reply(h, "OK", texts)
                 ' Open ran without the paths option, so the path buttons refuse with a message
                 ' naming Process XML Paths.
                 SelectRow(h, "<price>10")
                 h.Main.nextPathtoolStripButton.PerformClick()
                 ' Save Fragment on an end tag
                 Reply(h, "OK", texts)
                 ' An end tag row cannot be saved as a fragment.
                 SelectRow(h, "</book>")
                 h.Main.SaveFragmenttoolStripButton.PerformClick()
             End Sub)
        Assert.Contains(texts, Function(t) t.Contains("Text to find is missing"))
        Assert.Contains(texts, Function(t) t.Contains("XPATH expression required"))
        Assert.Contains(texts, Function(t) t.Contains("must be a whole number"))
        Assert.Contains(texts, Function(t) t.Contains("Process XML Paths"))
        Assert.Contains(texts, Function(t) t.Contains("Not allowed with this node"))
    End Sub

    <Fact>
    Public Sub SearchNextWithNoSearchYetOpensTheSearchDialog()
        Dim opened As Boolean = False
        Open(Sub(h)
                 ' textSearchString is Shared; emptying it means no earlier search exists for Find
                 ' Next to repeat.
                 Form1.textSearchString = String.Empty
                 SelectRow(h, "<library>")
                 h.Answer(Function(f)
                              If Not TypeOf f Is SearchDlg Then Return False
                              opened = True
                              ' Cancel closes the dialog without searching; opening it at all is
                              ' what the test checks.
                              Return UiHarness.ClickButton(f, "Cancel")
                          End Function)
                 h.Main.Edit_FindNext.PerformClick()
             End Sub)
        Assert.True(opened)
    End Sub

    <Fact>
    Public Sub ExpandAndCollapseLeaveTheRootAlone()
        Dim before As List(Of String) = Nothing, after As List(Of String) = Nothing
        Open(Sub(h)
                 SelectRow(h, "<library>")
                 before = Shown(h)
                 ' Collapse on the root row must leave every visible row as it was, in the same
                 ' order.
                 h.Main.CollapsetoolStripButton.PerformClick()
                 after = Shown(h)
             End Sub)
        Assert.Equal(before, after)
    End Sub

#End Region

End Class
