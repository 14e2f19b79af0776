Imports System.Reflection
Imports System.Windows.Forms
Imports TalteNex

' The File menu and toolbar: New, Open in TreeView, Open in Text Viewer, Close, Save, Save As, Exit,
' the recent-files combo, a file dropped onto the tree, and the trial nag on a second open.
Public Class FileTests
    Implements IDisposable

    ' Form1's shared load state outlives a window: a document left "read" by one test makes the next
    ' window's designer code re-page a tree it has not made yet. Each test starts and ends without one.
    Public Sub New()
        Form1.sourceRead = False
        Form1.topList.Items.Clear()
        Form1.bufferedSegments.Clear()
        Form1.segmentCount = 0
        ' Each trial flag set by an earlier test is cleared as well, so no test starts with it.
        Form1.IsTrialOver = False
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Only the load flag is reset here, because the constructor of the next test clears the
        ' rest.
        Form1.sourceRead = False
    End Sub

    Private Const Library As String = "<?xml version=""1.0"" encoding=""utf-8""?>" & vbLf &
        "<library>" & vbLf &
        "  <book id=""b1"" lang=""en"">" & vbLf &
        "    <title>First</title>" & vbLf &
        "    <price cur=""EUR"">10</price>" & vbLf &
        "  </book>" & vbLf &
        "  <book id=""b2""><title>Second</title></book>" & vbLf &
        "</library>"

    ''' <summary>
    ''' The whole shop is on one line after the declaration, yet the drop test finds "&lt;shop
    ''' name=""corner""&gt;" and "&lt;n&gt;Pear&lt;/n&gt;" as separate rows.
    ''' </summary>
    Private Const Shop As String = "<?xml version=""1.0"" encoding=""utf-8""?>" & vbLf &
        "<shop name=""corner""><item sku=""1""><n>Apple</n></item><item sku=""2""><n>Pear</n></item></shop>"

#Region " Steps a user takes "

    ''' <summary>The texts of the tree's rows, top to bottom.</summary>
    Private Shared Function TreeRows(h As UiHarness) As List(Of String)
        ' Rows are ordered by their Top position, which is screen order, and trailing CR and LF
        ' are removed so that texts compare cleanly.
        Return h.Main.xtv.Controls.Cast(Of Control)().Where(Function(c) TypeOf c Is RichTextBox).
            OrderBy(Function(c) c.Top).Select(Function(c) c.Text.TrimEnd(ChrW(10), ChrW(13))).ToList()
    End Function

    ''' <summary>Answers the next file dialog (open or save) with <paramref name="path"/>.</summary>
    Private Shared Sub ChooseNext(h As UiHarness, path As String)
        h.Answer(Function(f) FileDialogForm(f) AndAlso UiHarness.ChooseFile(f, path))
    End Sub

    Private Shared Function FileDialogForm(f As Form) As Boolean
        ' A file dialog is told apart by having a combo box and a button reading Open or Save; the
        ' "&" mnemonic is stripped before comparing.
        Return UiHarness.AllControls(f).OfType(Of ComboBox)().Any() AndAlso
            (UiHarness.AllControls(f).Any(Function(c) TypeOf c Is Button AndAlso {"Open", "Save"}.Contains(c.Text.Replace("&", ""))))
    End Function

    ''' <summary>Answers the next input box with <paramref name="text"/>, as typed and confirmed.</summary>
    Private Shared Sub TypeNext(h As UiHarness, text As String)
        h.Answer(Function(f)
                     If Not TypeOf f Is InBox Then Return False
                     UiHarness.AllControls(f).OfType(Of TextBox)().First().Text = text
                     Return UiHarness.ClickButton(f, "OK")
                 End Function)
    End Sub

    ''' <summary>Answers the trial nag by letting it run out, and counts it.</summary>
    Private Shared Sub LetNagRun(h As UiHarness, seen As List(Of Date))
        ' Returns True without clicking anything, so the nag stays until it closes itself. Each
        ' showing adds one time to seen.
        h.Answer(Function(f)
                     If Not TypeOf f Is FormNag Then Return False
                     seen.Add(Date.Now)
                     Return True
                 End Function)
    End Sub

    Private Shared Sub OpenInTree(h As UiHarness, path As String)
        ' The answer is queued first, because the menu click opens the dialog it answers.
        ChooseNext(h, path)
        h.Main.File_OpenMenuItem.PerformClick()
        ' Opening counts as done once the path is set and the tree shows more than one row.
        h.WaitFor(Function() Form1.xmlfile = path AndAlso TreeRows(h).Count > 1)
    End Sub

    Private Shared Sub NewDocument(h As UiHarness, root As String)
        TypeNext(h, root)
        h.Main.File_New.PerformClick()
    End Sub

    ''' <summary>Raises a control's own event (its protected On... method), as a user's action does.</summary>
    Private Shared Sub Raise(target As Control, onMethod As String, args As EventArgs)
        ' The method is looked up by the exact type of args, public or not, so the matching On...
        ' overload is called.
        Dim m As MethodInfo = target.GetType().GetMethod(onMethod, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public, Nothing, {args.GetType()}, Nothing)
        m.Invoke(target, {args})
    End Sub

    Private Shared Sub DropFile(h As UiHarness, path As String)
        Dim data As New DataObject(DataFormats.FileDrop, New String() {path})
        ' DragEnter comes first with no effect allowed, so the tree's handler can accept the data.
        ' DragDrop then carries the file path and opens it.
        Raise(h.Main.xtv, "OnDragEnter", New DragEventArgs(data, 0, 10, 10, DragDropEffects.All, DragDropEffects.None))
        Raise(h.Main.xtv, "OnDragDrop", New DragEventArgs(data, 0, 10, 10, DragDropEffects.All, DragDropEffects.All))
    End Sub

    ''' <summary>Picks entry <paramref name="index"/> of the open recent-files list.</summary>
    Private Shared Sub PickRecent(h As UiHarness, index As Integer)
        Dim combo As ComboBox = h.Main.recentFilesCombo
        combo.SelectedIndex = index
        ' The list is dropped down while the commit is raised, as it is when a user picks an
        ' entry, and is closed afterwards.
        combo.DroppedDown = True
        Raise(combo, "OnSelectionChangeCommitted", EventArgs.Empty)
        combo.DroppedDown = False
    End Sub

    Private Shared Function SettingsFolder() As String
        ' Returns the folder only; callers append the file name.
        Return Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & AppConstants.LocalDataFolder.Replace("\", "/")
    End Function

#End Region

#Region " The jobs "

    <Fact>
    Public Sub NewAsksForTheRootNameAndShowsItsStartAndEndRows()
        UiHarness.CleanHome()
        Dim rows As List(Of String) = Nothing
        Dim items As Integer = 0
        UiHarness.Run(Nothing,
            Sub(h)
                NewDocument(h, "catalog")
                rows = TreeRows(h)
                items = Form1.topList.Items.Count
            End Sub)
        Assert.Equal(New String() {"<catalog>", "</catalog>"}, rows.ToArray())
        ' The new document is two items in the shared row list, its start tag and its end tag.
        Assert.Equal(2, items)
    End Sub

    <Theory>
    <InlineData("")>
    <InlineData("1 bad")>
    Public Sub NewRefusesAnEmptyOrIllegalRootName(name As String)
        UiHarness.CleanHome()
        Dim rows As List(Of String) = Nothing
        UiHarness.Run(Nothing,
            Sub(h)
                ' For the illegal name, "OK" answers the error box. For the empty name no box is
                ' awaited, as the WaitFor condition holds at once.
                h.Click("OK")
                NewDocument(h, name)
                h.WaitFor(Function() h.Seen.Count > 0 OrElse name = "", 5)
                rows = TreeRows(h)
            End Sub)
        Assert.Empty(rows)
        ' If the name was refused, no document was set up under temp.xml.
        Assert.NotEqual("temp.xml", IO.Path.GetFileName(Form1.xmlfile))
    End Sub

    <Fact>
    Public Sub OpenInTreeViewShowsTheChosenFileWithItsAttributes()
        UiHarness.CleanHome()
        Dim file As String = UiHarness.TempXml(Library)
        Dim rows As List(Of String) = Nothing
        UiHarness.Run(Nothing,
            Sub(h)
                OpenInTree(h, file)
                rows = TreeRows(h)
            End Sub)
        Assert.Contains(rows, Function(r) r.Contains("<book id=""b1"" lang=""en"">"))
        Assert.Contains(rows, Function(r) r.Contains("<price cur=""EUR"">10</price>"))
        Assert.Contains(rows, Function(r) r.Contains("</library>"))
    End Sub

    <Fact>
    Public Sub OpenInTextViewerShowsTheFileSource()
        UiHarness.CleanHome()
        Dim file As String = UiHarness.TempXml(Library)
        Dim source As String = Nothing
        UiHarness.Run(Nothing,
            Sub(h)
                ChooseNext(h, file)
                h.Answer(Function(f)
                             ' The text viewer opens as an XmlErrors form. Its first RichTextBox
                             ' is read, then the form is closed so that Run can finish.
                             If Not TypeOf f Is XmlErrors Then Return False
                             source = UiHarness.AllControls(f).OfType(Of RichTextBox)().First().Text
                             f.Close()
                             Return True
                         End Function)
                h.Main.File_OpenSourceView.PerformClick()
            End Sub)
        ' Line breaks are removed from both sides, so LF or CRLF in the viewer does not matter.
        Assert.Equal(Library.Replace(vbLf, ""), source.Replace(vbLf, "").Replace(vbCr, ""))
    End Sub

    <Fact>
    Public Sub CloseAsksToSaveAChangedDocumentThenEmptiesTheTree()
        UiHarness.CleanHome()
        Dim rowsAfter As Integer = -1
        Dim seen As List(Of String) = Nothing
        UiHarness.Run(Nothing,
            Sub(h)
                NewDocument(h, "catalog")
                ' "No" answers the save question that closing a new, unsaved document raises.
                h.Click("No")
                h.Main.File_Close.PerformClick()
                rowsAfter = TreeRows(h).Count
                seen = h.Seen.ToList()
            End Sub)
        ' Mono's message box draws its text: the question shows as one more answered dialog.
        Assert.Equal(2, seen.Count)
        Assert.Equal(0, rowsAfter)
    End Sub

    <Fact>
    Public Sub SaveWritesTheOpenedFileWithTheChosenLineEndings()
        UiHarness.CleanHome()
        Dim file As String = UiHarness.TempXml(Library)
        ' lineEndings is shared, so it is saved here and restored in Finally even when the run
        ' fails.
        Dim saved As Integer = Form1.lineEndings
        Try
            UiHarness.Run(Nothing,
                Sub(h)
                    OpenInTree(h, file)
                    Form1.lineEndings = 0   ' Options > Windows line endings
                    h.Main.File_Save.PerformClick()
                    ' Waits for the tree to be shown again after the save.
                    h.WaitFor(Function() TreeRows(h).Count > 1)
                End Sub)
        Finally
            Form1.lineEndings = saved
        End Try
        Dim written As String = IO.File.ReadAllText(file)
        Assert.Contains("<book id=""b1"" lang=""en"">" & vbCrLf, written)
        Assert.Contains("<price cur=""EUR"">10</price>", written)
        Assert.DoesNotContain(vbLf & vbLf, written)
        ' Once every CRLF is removed, no LF is left: every line ends in CRLF.
        Assert.Equal(0, written.Replace(vbCrLf, "").Count(Function(c) c = ChrW(10)))
    End Sub

    <Fact>
    Public Sub SaveAsWritesTheDocumentUnderTheChosenNameWithItsLineEndingsAndEncoding()
        UiHarness.CleanHome()
        ' TempXml is used only for its folder; the target sits beside it under a new name.
        Dim target As String = IO.Path.Combine(IO.Path.GetDirectoryName(UiHarness.TempXml("<x/>")), "catalog.xml")
        Dim saved As Integer = Form1.lineEndings
        Dim nags As New List(Of Date)
        Dim nameShown As String = Nothing
        Try
            UiHarness.Run(Nothing,
                Sub(h)
                    NewDocument(h, "catalog")
                    Form1.lineEndings = 0
                    ' If the save shows a nag, it is let run out.
                    LetNagRun(h, nags)
                    ChooseNext(h, target)
                    h.Main.File_SaveAs.PerformClick()
                    h.WaitFor(Function() Form1.xmlfile = target)
                    nameShown = Form1.xmlfile
                End Sub)
        Finally
            Form1.lineEndings = saved
        End Try
        Dim bytes As Byte() = IO.File.ReadAllBytes(target)
        Assert.Equal(New Byte() {&HEF, &HBB, &HBF}, bytes.Take(3).ToArray())
        ' Read as UTF-8, the two rows are joined by CRLF, because lineEndings was 0.
        Assert.Contains("<catalog>" & vbCrLf & "</catalog>", Text.Encoding.UTF8.GetString(bytes))
        Assert.Equal(target, nameShown)
    End Sub

    <Fact>
    Public Sub ExitAsksToSaveThenKeepsTheSettings()
        UiHarness.CleanHome()
        Dim config As String = SettingsFolder() & TalteNexConfig.ConfigFile.Replace("\", "/")
        Dim before As String = IO.File.ReadAllText(config)
        Dim seen As List(Of String) = Nothing
        UiHarness.Run(Nothing,
            Sub(h)
                NewDocument(h, "catalog")
                ' "No" declines saving the new document when Exit asks.
                h.Click("No")
                seen = h.Seen
                h.Main.File_Exit.PerformClick()
            End Sub)
        Assert.Equal(2, seen.Count)
        Dim after As String = IO.File.ReadAllText(config)
        ' Exit rewrote the settings file, and the intro value is stored as False.
        Assert.NotEqual(before, after)
        Assert.Contains("<" & TalteNexConfig.introValue & ">False<", after)
    End Sub

    <Fact>
    Public Sub RecentFilesComboReopensAListedFile()
        UiHarness.CleanHome()
        Dim first As String = UiHarness.TempXml(Library, "first.xml")
        Dim second As String = UiHarness.TempXml(Shop, "second.xml")
        Dim listed As List(Of String) = Nothing
        Dim rows As List(Of String) = Nothing
        Dim shown As New List(Of String)
        Dim nags As New List(Of Date)
        UiHarness.Run(Nothing,
            Sub(h)
                OpenInTree(h, first)
                LetNagRun(h, nags)
                OpenInTree(h, second)
                ' Read after the second open: the newest file is listed first.
                listed = h.Main.recentFilesCombo.Items.Cast(Of Object)().Select(Function(o) o.ToString()).ToList()
                shown.Add(h.Main.recentFilesCombo.Text)
                LetNagRun(h, nags)
                ' The entry is picked by its position in the list read above.
                PickRecent(h, listed.IndexOf(first))
                h.WaitFor(Function() Form1.xmlfile = first AndAlso TreeRows(h).Count > 1)
                rows = TreeRows(h)
                shown.Add(h.Main.recentFilesCombo.Text)
            End Sub)
        Assert.Equal(New String() {second, first}, listed.Take(2).ToArray())
        ' The box text follows the open file: second after it opened, then first once it was
        ' picked again.
        Assert.Equal(New String() {second, first}, shown.ToArray()) ' the box shows the file that is open
        Assert.Contains(rows, Function(r) r.Contains("<book id=""b1"" lang=""en"">"))
    End Sub

    <Fact>
    Public Sub AFileDroppedOnTheTreeOpensInIt()
        UiHarness.CleanHome()
        Dim file As String = UiHarness.TempXml(Shop)
        Dim rows As List(Of String) = Nothing
        UiHarness.Run(Nothing,
            Sub(h)
                DropFile(h, file)
                h.WaitFor(Function() TreeRows(h).Count > 1)
                rows = TreeRows(h)
            End Sub)
        Assert.Contains(rows, Function(r) r.Contains("<shop name=""corner"">"))
        Assert.Contains(rows, Function(r) r.Contains("<n>Pear</n>"))
    End Sub

    <Fact>
    Public Sub ASecondOpenShowsTheTrialNagForItsSeconds()
        UiHarness.CleanHome()
        Dim first As String = UiHarness.TempXml(Library)
        Dim second As String = UiHarness.TempXml(Shop)
        Dim nags As New List(Of Date)
        Dim start As Date
        Dim done As Date
        UiHarness.Run(Nothing,
            Sub(h)
                OpenInTree(h, first)
                ' The first open shows no nag.
                Assert.Empty(nags)
                LetNagRun(h, nags)
                start = Date.Now
                ' OpenInTree returns only after the tree shows, which waits on the nag running
                ' out. The assert below counts one nag and at least 3.5 seconds between start and
                ' done.
                OpenInTree(h, second)
                done = Date.Now
            End Sub)
        Assert.Single(nags)
        Assert.True(done - start >= TimeSpan.FromSeconds(3.5), "the nag closed after " & (done - start).TotalSeconds & " s")
    End Sub

#End Region

End Class
