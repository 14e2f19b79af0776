Imports System.Reflection
Imports System.Windows.Forms
Imports TalteNex

' The Edit menu, the tree's context menu and the node panel beside the tree.
Public Class EditTests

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

    Private Shared Function Rows() As List(Of String)
        Return last
    End Function

    Private Shared Function LiveRows() As List(Of String)
        Return Form1.topList.Items.Cast(Of Object)().Select(Function(o) o.ToString()).Where(Function(s) s.Trim().Length > 0).ToList()
    End Function

    Private Shared Function Count(part As String) As Integer
        Return Rows().Where(Function(r) r.Contains(part)).Count()
    End Function

    ''' <summary>Clicks the tree row whose text holds <paramref name="part"/>, as the user does.</summary>
    Private Shared Function SelectRow(h As UiHarness, part As String) As RichTextBox
        h.WaitFor(Function() h.Main.xtv.Controls.Count > 0)
        Dim row As RichTextBox = h.Main.xtv.Controls.OfType(Of RichTextBox)().First(Function(r) r.Visible AndAlso r.Text.Contains(part))
        row.Focus()
        h.WaitFor(Function() row.Focused, 5)
        GetType(Control).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(row, New Object() {EventArgs.Empty})
        Application.DoEvents()
        Return row
    End Function

    ''' <summary>The node panel's edit box of the attribute <paramref name="name"/>.</summary>
    Private Shared Function PanelBox(h As UiHarness, name As String) As RichTextBox
        Return h.Main.gbx.Controls.OfType(Of RichTextBox)().First(Function(c) String.Equals(c.Tag, "Attribute:" & name))
    End Function

    Private Shared Sub Open(steps As Action(Of UiHarness), Optional content As String = Sample, Optional paths As Boolean = False)
        UiHarness.CleanHome()
        If paths Then
            ' Options > "display XML paths" as the program saves it: the paths are gathered on open.
            Dim config As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & (AppConstants.LocalDataFolder & TalteNexConfig.ConfigFile).Replace("\", "/")
            Dim x As XDocument = XDocument.Load(config)
            x.Root.Add(New XElement(TalteNexConfig.ProcessXmlPaths, AppConstants.ProcessXmlPathsOn))
            x.Save(config)
        End If
        last = Nothing
        ' A window of an earlier test leaves the shared "file read" flag set, and the next window's
        ' resize handler then runs before its controls are joined.
        Form1.sourceRead = False
        UiHarness.Run(UiHarness.TempXml(content), Sub(h)
                                                     steps(h)
                                                     last = LiveRows()
                                                     IO.File.AppendAllText("/tmp/je/rows.txt", "seen: " & String.Join(" | ", h.Seen) & vbLf)
                                                     IO.File.AppendAllText("/tmp/je/rows.txt", "----" & vbLf & String.Join(vbLf, Form1.topList.Items.Cast(Of Object)()) & vbLf)
                                                 End Sub)
    End Sub

    <Fact>
    Public Sub NodePanelShowsTheSelectedNodeAndItsEditGoesIntoTheDocument()
        Dim captions As New List(Of String)
        Open(Sub(h)
                 SelectRow(h, "id=""b1""")
                 captions.AddRange(h.Main.gbx.Controls.OfType(Of Label)().Select(Function(l) l.Text))
                 Dim box As RichTextBox = PanelBox(h, "id")
                 box.Focus()
                 box.Text = "b9"
                 SelectRow(h, "Second")
             End Sub)
        Assert.Contains("@ lang", captions)
        Assert.Equal(1, Count("<book id=""b9"" lang=""en"">&"))
        Assert.Equal(0, Count("id=""b1"""))
    End Sub

    <Fact>
    Public Sub CopyThenPasteOverwritesTheSelectedNode()
        Open(Sub(h)
                 SelectRow(h, "id=""b1""")
                 h.Main.Edit_Copy.PerformClick()
                 Assert.True(h.Main.Edit_Paste.Enabled)
                 SelectRow(h, "id=""b2""")
                 h.Main.Edit_Paste.PerformClick()
             End Sub)
        Assert.Equal(2, Count("id=""b1"""))
        Assert.Equal(0, Count("id=""b2"""))
        Assert.Equal(0, Count("Second"))
    End Sub

    <Fact>
    Public Sub PasteWithPasteOverwritesOffPastesAfterTheSelectedNode()
        Open(Sub(h)
                 h.Main.Edit_PasteOption.PerformClick()
                 Assert.False(h.Main.Edit_PasteOption.Checked)
                 SelectRow(h, "id=""b1""")
                 h.Main.Edit_Copy.PerformClick()
                 SelectRow(h, "id=""b2""")
                 h.Main.Edit_Paste.PerformClick()
             End Sub)
        Assert.Equal(2, Count("id=""b1"""))
        Assert.Equal(1, Count("Second"))
        Dim r As List(Of String) = Rows()
        Assert.True(r.FindIndex(Function(x) x.Contains("Second")) < r.FindLastIndex(Function(x) x.Contains("id=""b1""")))
    End Sub

    <Fact>
    Public Sub CutDeletesTheSelectedNode()
        Open(Sub(h)
                 SelectRow(h, "id=""b2""")
                 IO.File.AppendAllText("/tmp/je/rows.txt", "--before--" & h.Main.xtv.SelectedNode.BackColor.ToString() & vbLf & String.Join(vbLf, Form1.topList.Items.Cast(Of Object)()) & vbLf)
                 h.Main.Edit_Cut.PerformClick()
             End Sub)
        Assert.Equal(0, Count("id=""b2"""))
        Assert.Equal(0, Count("Second"))
        Assert.Equal(1, Count("First"))
    End Sub

    <Fact>
    Public Sub DeleteAttributeRemovesTheAttributeWhoseBoxIsSelected()
        Open(Sub(h)
                 SelectRow(h, "id=""b1""")
                 PanelBox(h, "lang").Focus()
                 Application.DoEvents()
                 h.Main.Edit_DeleteAttribute.PerformClick()
             End Sub)
        Assert.Equal(0, Count("lang="))
        Assert.Equal(1, Count("id=""b1"""))
    End Sub

    <Fact>
    Public Sub RenameAttributeRenamesTheSelectedAttribute()
        Open(Sub(h)
                 SelectRow(h, "id=""b1""")
                 PanelBox(h, "lang").Focus()
                 Application.DoEvents()
                 h.Answer(Function(f) AnswerInBox(f, "language"))
                 h.Main.Edit_RenameAttribute.PerformClick()
             End Sub)
        Assert.Equal(1, Count("language=""en"""))
        Assert.Equal(0, Count(" lang="))
    End Sub

    <Fact>
    Public Sub RenameElementRenamesStartAndEndTag()
        Open(Sub(h)
                 SelectRow(h, "id=""b2""")
                 h.Answer(Function(f) AnswerInBox(f, "volume"))
                 h.Main.Edit_RenameElement.PerformClick()
             End Sub)
        Assert.Equal(1, Count("<volume id=""b2"""))
        Assert.Equal(1, Count("</volume>"))
        Assert.Equal(1, Count("</book>"))
    End Sub

    <Fact>
    Public Sub GoToStartOrEndTagSelectsTheMatchingTag()
        Dim selected As String = Nothing
        Open(Sub(h)
                 SelectRow(h, "id=""b2""")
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
                              Dim boxes As List(Of ComboBox) = UiHarness.AllControls(f).OfType(Of ComboBox)().ToList()
                              Dim standalone As ComboBox = boxes.Last()
                              standalone.SelectedItem = standalone.Items.Cast(Of Object)().First(Function(i) i.ToString() = "yes")
                              Return UiHarness.ClickButton(f, "OK")
                          End Function)
                 h.Main.Edit_Xmldeclaration.PerformClick()
             End Sub)
        Assert.Equal(1, Count("standalone=""yes"""))
    End Sub

    <Fact>
    Public Sub EolConversionIsAppliedWhenTheFileIsSaved()
        Dim file As String = UiHarness.TempXml(Sample)
        UiHarness.CleanHome()
        Form1.sourceRead = False
        UiHarness.Run(file,
            Sub(h)
                SelectRow(h, "id=""b1""")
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
    Public Sub TreeContextMenuCopiesAndPastesTheNode()
        Open(Sub(h)
                 Dim row As RichTextBox = SelectRow(h, "id=""b1""")
                 row.ContextMenuStrip.Items.Cast(Of ToolStripItem)().First(Function(i) i.Text = "Copy").PerformClick()
                 row = SelectRow(h, "id=""b2""")
                 row.ContextMenuStrip.Items.Cast(Of ToolStripItem)().First(Function(i) i.Text = "Paste").PerformClick()
             End Sub)
        Assert.Equal(2, Count("id=""b1"""))
        Assert.Equal(0, Count("id=""b2"""))
    End Sub

    <Fact>
    Public Sub TreeContextMenuCopyPathPutsTheNodesPathOnTheClipboard()
        Dim path As String = Nothing
        Dim enabled As Boolean
        Open(Sub(h)
                 Dim row As RichTextBox = SelectRow(h, "Second")
                 Dim item As ToolStripItem = row.ContextMenuStrip.Items.Cast(Of ToolStripItem)().First(Function(i) i.Text = "Copy Path")
                 enabled = item.Enabled
                 item.PerformClick()
                 path = Clipboard.GetText()
             End Sub, paths:=True)
        Assert.True(enabled)
        Assert.Equal("/library/book/title", path)
    End Sub

    <Fact>
    Public Sub NodePanelTextMenuCutsAndPastesTheSelectedText()
        Open(Sub(h)
                 SelectRow(h, "id=""b1""")
                 Dim box As RichTextBox = PanelBox(h, "lang")
                 box.Focus()
                 box.SelectAll()
                 box.ContextMenuStrip.Items.Cast(Of ToolStripItem)().First(Function(i) i.Text = "Cut").PerformClick()
                 Assert.Equal("", box.Text)
                 box.ContextMenuStrip.Items.Cast(Of ToolStripItem)().First(Function(i) i.Text = "Paste").PerformClick()
                 box.ContextMenuStrip.Items.Cast(Of ToolStripItem)().First(Function(i) i.Text = "Paste").PerformClick()
                 SelectRow(h, "Second")
             End Sub)
        Assert.Equal(1, Count("lang=""enen"""))
    End Sub

    Private Shared Function AnswerInBox(f As Form, text As String) As Boolean
        If Not TypeOf f Is InBox Then Return False
        UiHarness.AllControls(f).OfType(Of TextBox)().First().Text = text
        Return UiHarness.ClickButton(f, "OK")
    End Function

End Class
