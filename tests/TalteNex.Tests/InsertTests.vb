Imports System.Windows.Forms
Imports System.Xml
Imports System.Xml.Linq
Imports TalteNex

' The Insert menu: Element, Comment, CDATA and Processing Instruction (After, Before, Child),
' Attribute, XmlDeclaration, Fragment and Root, each run from its menu item on the selected tree row;
' the result is looked for in the tree and in the file saved afterwards. Then the refusals they rest on.
Public Class InsertTests

    ' Rows: 0 declaration, 1 <library>, 2 <book b1>, 3 <title>First</title>, 4 <price>, 5 </book>,
    ' 6 <book b2>, 7 <title>Second</title>, 8 </book>, 9 </library>.
    Private Const Sample As String = "<?xml version=""1.0"" encoding=""utf-8""?>" & vbLf &
        "<library>" & vbLf & "  <book id=""b1"" lang=""en"">" & vbLf & "    <title>First</title>" & vbLf &
        "    <price>10</price>" & vbLf & "  </book>" & vbLf & "  <book id=""b2"">" & vbLf &
        "    <title>Second</title>" & vbLf & "  </book>" & vbLf & "</library>"

    ''' <summary>
    ''' Inserted, it shows as three rows: &lt;note kind="x"&gt;, &lt;p&gt;hello&lt;/p&gt; and
    ''' &lt;/note&gt;. The fragment test counts on this: Sample's 10 rows plus these 3 give 13
    ''' nodes.
    ''' </summary>
    Private Const Fragment As String = "<note kind=""x""><p>hello</p></note>"

    ''' <summary>Opens <paramref name="content"/> at start, runs the steps, and leaves no open document behind.</summary>
    Private Shared Sub Open(file As String, steps As Action(Of UiHarness))
        ' A clean home folder, so settings from an earlier test do not reach this window.
        UiHarness.CleanHome()
        ' Shared state of an earlier window: a resize in the next one's designer code would read it.
        Form1.sourceRead = False
        ' The Finally resets sourceRead even when a step throws, so a failing test does not leave
        ' it set for the next one.
        Try
            UiHarness.Run(file, Sub(h)
                                    ' SelectRow looks rows up among the tree's controls with First
                                    ' and would throw on an empty tree, so the steps wait until
                                    ' the document has been laid out.
                                    h.WaitFor(Function() TreeRows(h).Count > 0)
                                    steps(h)
                                End Sub)
        Finally
            Form1.sourceRead = False
        End Try
    End Sub

    ''' <summary>The rows shown highlighted (selected): after an insert, the new node alone.</summary>
    Private Shared Function Highlighted(h As UiHarness) As String()
        ' As the user sees it, once the focus changes are handled.
        Dim until As Date = Date.Now.AddMilliseconds(300)
        ' The condition depends on time alone, so this is a fixed pause of about 300 ms before the
        ' colours are read.
        h.WaitFor(Function() Date.Now > until)
        ' A row counts as highlighted when its BackColor is anything but white. Texts are trimmed
        ' so they compare equal to the tests' literal strings.
        Return h.Main.xtv.Controls.OfType(Of TalteNexTreeNode)().Where(Function(c) c.BackColor <> Drawing.Color.White).Select(Function(c) c.Text.Trim()).ToArray()
    End Function

    Private Shared Function TreeRows(h As UiHarness) As List(Of String)
        ' The tests use positions in this list as document order: IndexOf("</book>") + 1 is taken
        ' as the row after the first book's end tag.
        Return h.Main.xtv.Controls.OfType(Of TalteNexTreeNode)().Select(Function(c) c.Text.Trim()).ToList()
    End Function

    ''' <summary>Clicks the tree row that shows list row <paramref name="key"/>, as a user does.</summary>
    Private Shared Sub SelectRow(h As UiHarness, key As Integer)
        ' Keys are row numbers as listed above Sample, for example 2 for <book id="b1">. First
        ' throws if no shown row carries the key.
        Dim node As Control = h.Main.xtv.Controls.OfType(Of TalteNexTreeNode)().First(Function(c) c.linkedXmlKey = key)
        node.Focus()
        ' OnClick is protected on Control, so it is reached through reflection. Focusing first and
        ' then raising Click follows a user's click order.
        GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(node, {EventArgs.Empty})
    End Sub

    ''' <summary>Answers the next input box with <paramref name="text"/> and OK.</summary>
    Private Shared Sub Type(h As UiHarness, text As String)
        ' Registered before the menu item is clicked. Any form that is not an InBox gets False, so
        ' this answer is left for the input box alone.
        h.Answer(Function(f)
                     If Not TypeOf f Is InBox Then Return False
                     UiHarness.AllControls(f).OfType(Of TextBox)().First().Text = text
                     Return UiHarness.ClickButton(f, "OK")
                 End Function)
    End Sub

    ''' <summary>Answers every message box with OK (or Yes), keeping its text in <paramref name="texts"/>.</summary>
    Private Shared Sub Messages(h As UiHarness, texts As List(Of String), Optional count As Integer = 1)
        ' One answer per expected message box. Refused and the fragment test register one.
        For i As Integer = 1 To count
            h.Answer(Function(f)
                         ' Matched by type name, since the message box is not a type these tests
                         ' name.
                         If Not f.GetType().FullName.Contains("MessageBox") Then Return False
                         ' Mono's message box draws its text; it keeps it in this field.
                         Dim field = f.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                         ' Without that field, the form's own Text (its caption) is kept instead.
                         texts.Add(If(field Is Nothing, f.Text, CStr(field.GetValue(f))))
                         ' OK is tried first. A box without OK is answered with Yes, for example a
                         ' question.
                         Return UiHarness.ClickButton(f, "OK") OrElse UiHarness.ClickButton(f, "Yes")
                     End Function)
        Next
    End Sub

    Private Shared Sub ChooseFile(h As UiHarness, path As String)
        ' The harness answers the open-file dialog with this path.
        h.Answer(Function(f) UiHarness.ChooseFile(f, path))
    End Sub

    Private Shared Function Saved(h As UiHarness, file As String) As XDocument
        ' The file is read back from disk after the save. Asserts on the result see what the
        ' program wrote, not what the tree shows.
        h.Main.File_Save.PerformClick()
        Return XDocument.Load(file)
    End Function

    Private Shared Function Book1(doc As XDocument) As XElement
        ' The first book in document order, the one with id b1.
        Return doc.Root.Elements("book").First()
    End Function

    Private Shared Function MenuItem(h As UiHarness, name As String) As ToolStripMenuItem
        ' The menu items are reached by name through a non-public instance property of Form1. A
        ' name with no such property makes GetProperty return Nothing, and the call throws.
        Return DirectCast(GetType(Form1).GetProperty(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(h.Main), ToolStripMenuItem)
    End Function

#Region "The jobs"

    <Fact>
    Public Sub ElementAfterGoesAfterTheSelectedElementsEndTag()
        Dim doc As XDocument = Nothing, rows As List(Of String) = Nothing, shown As String() = Nothing
        Dim file As String = UiHarness.TempXml(Sample)
        Open(file, Sub(h)
                                ' Row 2 is <book id="b1">. The name answer is queued before the
                                ' click so the input box the insert opens is answered.
                                SelectRow(h, 2)
                                Type(h, "shelf")
                                h.Main.Insert_Element_After.PerformClick()
                                rows = TreeRows(h)
                                shown = Highlighted(h)
                                doc = Saved(h, file)
                            End Sub)
        ' The new element follows b1's end tag: </book> at row 5, so <shelf/> at row 6.
        Assert.Equal("<shelf/>", rows(rows.IndexOf("</book>") + 1))
        ' After the insert, only the new row is highlighted. The book it was made from is no
        ' longer selected.
        Assert.Equal({"<shelf/>"}, shown)
        Assert.Equal({"book", "shelf", "book"}, doc.Root.Elements().Select(Function(x) x.Name.LocalName).ToArray())
    End Sub

    <Fact>
    Public Sub ElementBeforeGoesBeforeTheSelectedElement()
        Dim doc As XDocument = Nothing, rows As List(Of String) = Nothing
        Dim file As String = UiHarness.TempXml(Sample)
        Open(file, Sub(h)
                                SelectRow(h, 2)
                                Type(h, "shelf")
                                h.Main.Insert_Element_Before.PerformClick()
                                rows = TreeRows(h)
                                doc = Saved(h, file)
                            End Sub)
        ' The new row sits right above b1's start tag, found by its prefix because the row also
        ' carries the attributes.
        Assert.Equal("<shelf/>", rows(rows.FindIndex(Function(r) r.StartsWith("<book id=""b1""")) - 1))
        Assert.Equal({"shelf", "book", "book"}, doc.Root.Elements().Select(Function(x) x.Name.LocalName).ToArray())
    End Sub

    <Fact>
    Public Sub ElementChildGoesInsideTheSelectedLeafElement()
        Dim doc As XDocument = Nothing, rows As List(Of String) = Nothing
        Dim file As String = UiHarness.TempXml(Sample)
        Open(file, Sub(h)
                                ' Row 3 is <title>First</title>, a leaf shown on one row. Once it
                                ' has a child element, it is shown as an open row, the child and a
                                ' close row.
                                SelectRow(h, 3)
                                Type(h, "sub")
                                h.Main.Insert_Element_Child.PerformClick()
                                rows = TreeRows(h)
                                doc = Saved(h, file)
                            End Sub)
        Assert.Equal({"<title>First", "<sub/>", "</title>"}, rows.Skip(rows.IndexOf("<title>First")).Take(3).ToArray())
        Dim title As XElement = Book1(doc).Element("title")
        ' The title's text survives the insert as its first text node.
        Assert.Equal("First", title.Nodes().OfType(Of XText)().First().Value.Trim())
        Assert.NotNull(title.Element("sub"))
    End Sub

    <Fact>
    Public Sub AttributeGoesIntoTheSelectedElement()
        Dim doc As XDocument = Nothing, rows As List(Of String) = Nothing
        Dim file As String = UiHarness.TempXml(Sample)
        Open(file, Sub(h)
                                SelectRow(h, 2)
                                Type(h, "year")
                                h.Main.Insert_Attribute.PerformClick()
                                rows = TreeRows(h)
                                doc = Saved(h, file)
                            End Sub)
        ' The new attribute has an empty value and goes after the existing id and lang.
        Assert.Contains("<book id=""b1"" lang=""en"" year="""">", rows)
        Assert.Equal("", CStr(Book1(doc).Attribute("year")))
        ' Only the selected book gets the attribute. The second book is untouched.
        Assert.Null(doc.Root.Elements("book").Last().Attribute("year"))
    End Sub

    ' Comment, CDATA and Processing Instruction, each After and Before the first title, and as the
    ' last child of the first book.
    <Theory>
    <InlineData("Insert_Comment_After", 3, "after", Nothing, "<!---->", XmlNodeType.Comment)>
    <InlineData("Insert_Comment_Before", 3, "before", Nothing, "<!---->", XmlNodeType.Comment)>
    <InlineData("Insert_Comment_Child", 2, "child", Nothing, "<!---->", XmlNodeType.Comment)>
    <InlineData("Insert_Cdata_After", 3, "after", Nothing, "<![CDATA[ ]]>", XmlNodeType.CDATA)>
    <InlineData("Insert_Cdata_Before", 3, "before", Nothing, "<![CDATA[ ]]>", XmlNodeType.CDATA)>
    <InlineData("Insert_Cdata_Child", 2, "child", Nothing, "<![CDATA[ ]]>", XmlNodeType.CDATA)>
    <InlineData("Insert_PI_After", 3, "after", "pi1", "<?pi1 ?>", XmlNodeType.ProcessingInstruction)>
    <InlineData("Insert_PI_Before", 3, "before", "pi1", "<?pi1 ?>", XmlNodeType.ProcessingInstruction)>
    <InlineData("Insert_PI_Child", 2, "child", "pi1", "<?pi1 ?>", XmlNodeType.ProcessingInstruction)>
    Public Sub NodeGoesAfterBeforeOrIntoTheSelectedNode(item As String, row As Integer, where As String, name As String, shown As String, kind As XmlNodeType)
        ' Row 3 (the first title) is the anchor for After and Before. Row 2 (the first book) is
        ' the anchor for Child.
        Dim doc As XDocument = Nothing, rows As List(Of String) = Nothing, marked As String() = Nothing
        Dim file As String = UiHarness.TempXml(Sample)
        Open(file, Sub(h)
                                SelectRow(h, row)
                                ' Only the processing instruction asks for a name; Comment and
                                ' CDATA open no input box.
                                If name IsNot Nothing Then Type(h, name)
                                MenuItem(h, item).PerformClick()
                                rows = TreeRows(h)
                                marked = Highlighted(h)
                                doc = Saved(h, file)
                            End Sub)
        ' Holds when every highlighted row shows the new node's text.
        Assert.DoesNotContain(marked, Function(r) r <> shown)
        ' The title keeps its one-row form, since nothing goes inside it in this theory.
        Dim title As Integer = rows.IndexOf("<title>First</title>")
        Dim titleNode As XNode = Book1(doc).Element("title")
        Select Case where
            Case "after"
                Assert.Equal(shown, rows(title + 1))
                Assert.Equal(kind, titleNode.NextNode.NodeType)
            Case "before"
                Assert.Equal(shown, rows(title - 1))
                Assert.Equal(kind, titleNode.PreviousNode.NodeType)
            Case Else
                ' As the book's last child, the new node goes just before the first </book>, which
                ' is b1's.
                Assert.Equal(shown, rows(rows.IndexOf("</book>") - 1))
                Assert.Equal(kind, Book1(doc).LastNode.NodeType)
        End Select
        ' The first processing instruction found anywhere in the saved document must carry the
        ' typed name as its target.
        If kind = XmlNodeType.ProcessingInstruction Then Assert.Equal(name, DirectCast(doc.Descendants().SelectMany(Function(x) x.Nodes()).First(Function(n) n.NodeType = kind), XProcessingInstruction).Target)
    End Sub

    ' The three Child inserts on the middle book of a document longer than the window (23 rows).
    <Fact>
    Public Sub ChildNodesGoIntoAnElementOfADocumentLongerThanTheWindow()
        ' Five books of four rows each, plus the declaration, <library> and </library>, make 23
        ' rows. Book b3 starts at row 2 + 2×4 = 10, and its </book> is at row 13.
        Dim books As String = String.Concat(Enumerable.Range(1, 5).Select(Function(i) "  <book id=""b" & i & """>" & vbLf & "    <title>T" & i & "</title>" & vbLf & "    <author>A" & i & "</author>" & vbLf & "  </book>" & vbLf))
        Dim file As String = UiHarness.TempXml("<?xml version=""1.0"" encoding=""utf-8""?>" & vbLf & "<library>" & vbLf & books & "</library>")
        Dim doc As XDocument = Nothing, rows As List(Of String) = Nothing, seen As List(Of String) = Nothing
        Open(file, Sub(h)
                       For Each item As String In {"Insert_Comment_Child", "Insert_Cdata_Child", "Insert_PI_Child"}
                           ' Row 10 is selected again before each item. Each child is appended
                           ' last, so the three end up in the order comment, CDATA, PI, just
                           ' before b3's end tag.
                           SelectRow(h, 10) ' <book id="b3">
                           If item = "Insert_PI_Child" Then Type(h, "pi1")
                           MenuItem(h, item).PerformClick()
                       Next
                       ' Rows are read from Form1.topList, not from the tree's controls, because
                       ' the window shows only part of this document. Each item keeps its text
                       ' before the first '&'.
                       rows = Form1.topList.Items.Cast(Of Object)().Select(Function(r) r.ToString().Split("&"c)(0).Trim()).ToList()
                       doc = Saved(h, file)
                       seen = h.Seen.ToList()
                   End Sub)
        ' The three inserts take rows 13 to 15, which pushes b3's </book> from row 13 to row 16.
        Assert.Equal({"<!---->", "<![CDATA[ ]]>", "<?pi1 ?>", "</book>"}, rows.Skip(13).Take(4).ToArray())
        ' XDocument.Load drops the indentation whitespace, so Skip(2) passes over title and author
        ' and leaves the three inserted nodes.
        Assert.Equal({XmlNodeType.Comment, XmlNodeType.CDATA, XmlNodeType.ProcessingInstruction}, doc.Root.Elements("book").ElementAt(2).Nodes().Skip(2).Select(Function(n) n.NodeType).ToArray())
        Assert.Contains("Processing Instruction name:", Assert.Single(seen)) ' and no message box
    End Sub

    <Fact>
    Public Sub XmlDeclarationIsModifiedThroughItsDialog()
        Dim doc As XDocument = Nothing, rows As List(Of String) = Nothing
        Dim file As String = UiHarness.TempXml(Sample)
        Open(file, Sub(h)
                                ' Row 0 is the XML declaration.
                                SelectRow(h, 0)
                                h.Answer(Function(f)
                                             If Not TypeOf f Is Xmldeclaration Then Return False
                                             ' Only the standalone combo box is changed; the other
                                             ' fields keep what the dialog filled in.
                                             UiHarness.AllControls(f).OfType(Of ComboBox)().First(Function(c) c.Name = "cboStandalone").Text = "yes"
                                             Return UiHarness.ClickButton(f, "OK")
                                         End Function)
                                h.Main.Insert_XmlDeclaration.PerformClick()
                                rows = TreeRows(h)
                                doc = Saved(h, file)
                            End Sub)
        Assert.Contains("standalone=""yes""", rows(0))
        Assert.Equal("yes", doc.Declaration.Standalone)
        ' Rewriting the declaration leaves the body as it was: both books remain.
        Assert.Equal(2, doc.Root.Elements("book").Count())
    End Sub

    <Fact>
    Public Sub FragmentFromAFileGoesInAtTheSelectedNode()
        ' The fragment is written to its own file under the given name, for the Insert Fragment
        ' file chooser to pick.
        Dim fragmentFile As String = UiHarness.TempXml(Fragment, "fragment.xml")
        Dim doc As XDocument = Nothing, rows As List(Of String) = Nothing, status As String = Nothing
        Dim file As String = UiHarness.TempXml(Sample)
        Open(file, Sub(h)
                                ' With the first title selected, the fragment goes in just before
                                ' it, inside the first book.
                                SelectRow(h, 3)
                                ChooseFile(h, fragmentFile)
                                h.Main.Insert_Fragment.PerformClick()
                                rows = TreeRows(h)
                                status = h.Main.statusStrip1.Items("Nodes").Text
                                doc = Saved(h, file)
                            End Sub)
        Assert.Equal({"<note kind=""x"">", "<p>hello</p>", "</note>", "<title>First</title>"}, rows.Skip(rows.IndexOf("<note kind=""x"">")).Take(4).ToArray())
        ' In the saved file, note comes first among b1's children, ahead of title and price.
        Assert.Equal({"note", "title", "price"}, Book1(doc).Elements().Select(Function(x) x.Name.LocalName).ToArray())
        Assert.Equal("hello", Book1(doc).Element("note").Element("p").Value)
        Assert.EndsWith(" of 13 Nodes", status) ' 10 rows and the fragment's 3
    End Sub

    <Fact>
    Public Sub RootWrapsTheOldRootAndTheFileIsReloaded()
        Dim rows As List(Of String) = Nothing
        Dim file As String = UiHarness.TempXml(Sample)
        Open(file, Sub(h)
                                ' Row 1 is the root element <library>, the only row Insert Root
                                ' accepts.
                                SelectRow(h, 1)
                                Type(h, "catalog")
                                ' Answers the reload question that comes after the insert has
                                ' saved the file.
                                h.Click("Yes") ' File saved OK. Reload it now?
                                h.Answer(Function(f)
                                             If Not TypeOf f Is FormNag Then Return False
                                             ' Reopening the file can bring up FormNag. It is
                                             ' closed, not answered with a button.
                                             f.Close() ' the trial's reminder on a later open
                                             Return True
                                         End Function)
                                h.Main.Insert_Root.PerformClick()
                                ' Reloading rebuilds the tree, so the test waits until both the
                                ' new root and the old root's end tag are shown.
                                h.WaitFor(Function() TreeRows(h).Contains("<catalog>") AndAlso TreeRows(h).Contains("</library>"))
                                rows = TreeRows(h)
                            End Sub)
        Assert.True(rows.IndexOf("<catalog>") < rows.IndexOf("<library>"))
        Assert.True(rows.IndexOf("</library>") < rows.IndexOf("</catalog>"))
        ' Read straight from disk with no Saved call: the insert itself wrote the file before
        ' offering the reload.
        Dim doc As XDocument = XDocument.Load(file)
        Assert.Equal("catalog", doc.Root.Name.LocalName)
        Assert.Equal("library", doc.Root.Elements().Single().Name.LocalName)
        Assert.Equal(2, doc.Root.Element("library").Elements("book").Count())
    End Sub

#End Region

#Region "Rules and refusals"

    ''' <summary>Runs one menu item on one row and gives back the messages shown and the row count after.</summary>
    Private Shared Function Refused(row As Integer, item As String, answer As String, Optional content As String = Sample) As Tuple(Of List(Of String), Integer, Integer)
        Dim texts As New List(Of String)
        Dim before As Integer, after As Integer
        Open(UiHarness.TempXml(content), Sub(h)
                          ' Counts are taken from topList, which holds every row whether or not it
                          ' is shown in the window.
                          before = Form1.topList.Items.Count
                          SelectRow(h, row)
                          If answer IsNot Nothing Then Type(h, answer)
                          ' The message answer is queued before the click, so the refusal's text
                          ' is kept.
                          Messages(h, texts)
                          MenuItem(h, item).PerformClick()
                          after = Form1.topList.Items.Count
                      End Sub)
        ' Item1 holds the messages shown. Equal Item2 and Item3 mean no row was added.
        Return Tuple.Create(texts, before, after)
    End Function

    <Fact>
    Public Sub ANameThatIsNotAnXmlNameIsRefused()
        ' A name that starts with a digit and contains a space.
        Dim r = Refused(2, "Insert_Element_After", "1 bad")
        Assert.Equal({"Illegal character in tag name"}, r.Item1)
        Assert.Equal(r.Item2, r.Item3)
    End Sub

    <Fact>
    Public Sub AnEmptyNameInsertsNothing()
        ' An empty name gets no message at all, and no row.
        Dim r = Refused(2, "Insert_Element_Child", "")
        Assert.Empty(r.Item1)
        Assert.Equal(r.Item2, r.Item3)
    End Sub

    <Fact>
    Public Sub NothingGoesAfterTheRootElement()
        ' Row 1 is <library>, the root. After it is outside the document element.
        Dim r = Refused(1, "Insert_Element_After", "shelf")
        Assert.Equal({"Operation not allowed on this node"}, r.Item1)
        Assert.Equal(r.Item2, r.Item3)
    End Sub

    <Fact>
    Public Sub AChildGoesOnlyIntoAnElement()
        ' Row 5 is b1's </book>, an end tag, which cannot take a child.
        Dim r = Refused(5, "Insert_Comment_Child", Nothing)
        Assert.Equal({"Operation not allowed on this node"}, r.Item1)
        Assert.Equal(r.Item2, r.Item3)
    End Sub

    <Fact>
    Public Sub CdataIsRefusedBesideTheRootElement()
        ' Row 1 is the root. CDATA cannot stand outside the document element.
        Dim r = Refused(1, "Insert_Cdata_After", Nothing)
        Assert.Equal({"Operation not allowed on this node"}, r.Item1)
        Assert.Equal(r.Item2, r.Item3)
    End Sub

    <Fact>
    Public Sub AnAttributeGoesOnlyIntoAStartTag()
        ' Row 5 is an end tag. The test checks that row's text rather than the count, because an
        ' attribute would add no row.
        Dim r = Refused(5, "Insert_Attribute", "year")
        Assert.Equal({"Operation not allowed on this node"}, r.Item1)
        ' The end tag at row 5 must not have gained the attribute.
        Assert.DoesNotContain("year", Form1.topList.Items(5).ToString())
    End Sub

    <Fact>
    Public Sub NothingGoesBeforeTheXmlDeclaration()
        ' Row 0 is the declaration, which must stay the document's first node.
        Dim r = Refused(0, "Insert_Comment_Before", Nothing)
        Assert.Equal({"Operation not allowed before this node"}, r.Item1)
        Assert.Equal(r.Item2, r.Item3)
    End Sub

    <Fact>
    Public Sub AProcessingInstructionNamedXmlIsRefused()
        ' A processing instruction target of "xml" is refused, here after the first title.
        Dim r = Refused(3, "Insert_PI_After", "xml")
        Assert.Equal({"xml not allowed."}, r.Item1)
        Assert.Equal(r.Item2, r.Item3)
    End Sub

    <Fact>
    Public Sub TheDeclarationTakesOnlyEncodingOrStandaloneAsAttribute()
        ' On the declaration row, Insert Attribute takes only the two names the message lists.
        Dim r = Refused(0, "Insert_Attribute", "lang")
        Assert.Equal({"'encoding' or 'standalone' only. Lower-case only."}, r.Item1)
        Assert.DoesNotContain("lang", Form1.topList.Items(0).ToString())
    End Sub

    <Fact>
    Public Sub AnXmlDeclarationIsInsertedWhereThereIsNone()
        Dim doc As XDocument = Nothing, rows As List(Of String) = Nothing
        ' With no declaration, row 0 is the root <a x="1">. After the insert, the declaration is
        ' row 0 and the root moves to row 1.
        Dim file As String = UiHarness.TempXml("<a x=""1""><b>t</b><c/></a>")
        Open(file, Sub(h)
                                                      SelectRow(h, 0)
                                                      ' OK is clicked with the dialog's own values, which
                                                      ' give version 1.0.
                                                      h.Answer(Function(f) TypeOf f Is Xmldeclaration AndAlso UiHarness.ClickButton(f, "OK"))
                                                      h.Main.Insert_XmlDeclaration.PerformClick()
                                                      rows = TreeRows(h)
                                                      doc = Saved(h, file)
                                                  End Sub)
        Assert.StartsWith("<?xml version=""1.0""", rows(0))
        Assert.Equal("<a x=""1"">", rows(1))
        Assert.Equal("1.0", doc.Declaration.Version)
        Assert.Equal({"b", "c"}, doc.Root.Elements().Select(Function(x) x.Name.LocalName).ToArray())
    End Sub

    <Fact>
    Public Sub AnXmlDeclarationIsRefusedBelowTheFirstNode()
        ' Row 2 is <book id="b1">, below the first node, where a declaration may not go.
        Dim r = Refused(2, "Insert_XmlDeclaration", Nothing)
        Assert.Equal({"Not allowed here."}, r.Item1)
        Assert.Equal(r.Item2, r.Item3)
    End Sub

    <Fact>
    Public Sub AFragmentThatIsNotWellFormedIsRefused()
        ' <p> is never closed, so this file cannot be parsed as XML.
        Dim fragmentFile As String = UiHarness.TempXml("<note><p>hello</note>", "bad.xml")
        Dim texts As New List(Of String)
        Dim before As Integer, after As Integer
        Open(UiHarness.TempXml(Sample), Sub(h)
                         before = Form1.topList.Items.Count
                         SelectRow(h, 3)
                         ChooseFile(h, fragmentFile)
                         Messages(h, texts)
                         h.Main.Insert_Fragment.PerformClick()
                         after = Form1.topList.Items.Count
                     End Sub)
        ' The message names the chosen file by its full path.
        Assert.Equal({fragmentFile & " is not well-formed XML."}, texts)
        Assert.Equal(before, after)
    End Sub

    <Fact>
    Public Sub AFragmentIsRefusedAtTheRootsLevel()
        ' Row 1 is the root, where a fragment is refused.
        Dim r = Refused(1, "Insert_Fragment", Nothing)
        Assert.Equal({"Operation not allowed on or before root nor on EndElement"}, r.Item1)
        Assert.Equal(r.Item2, r.Item3)
    End Sub

    <Fact>
    Public Sub RootIsRefusedUnlessTheRootIsSelected()
        ' Row 2 is a book, not the root, so the name given is never used.
        Dim r = Refused(2, "Insert_Root", "catalog")
        Assert.Equal({"The current root element must be the selected tree node."}, r.Item1)
        Assert.Equal(r.Item2, r.Item3)
    End Sub

#End Region

End Class
