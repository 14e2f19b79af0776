Imports System.Reflection
Imports System.Windows.Forms
Imports TalteNex

' The Validate and Tools menus and the Options dialog: each job started from its menu item through
' Form1, its dialogs answered as a user does, the result looked for in the document, the tree or the
' file written. Then the rules and error paths these jobs rest on.
Public Class ToolsTests

    ''' <summary>
    ''' The second book's price "abc" is no decimal, so validating against BooksXsd gives exactly
    ''' one error. Lines end in vbLf alone, and one test compares the file to this text character
    ''' for character.
    ''' </summary>
    Private Const Books As String = "<?xml version=""1.0"" encoding=""utf-8""?>" & vbLf &
        "<library>" & vbLf &
        "  <book id=""b1""><title>First</title><price>10</price></book>" & vbLf &
        "  <book id=""b2""><title>Second</title><price>abc</price></book>" & vbLf &
        "</library>" & vbLf

    ''' <summary>
    ''' A library holding any number of books, each with a string title followed by a decimal price
    ''' and an optional id attribute. Without a targetNamespace it applies to the unqualified
    ''' elements of Books.
    ''' </summary>
    Private Const BooksXsd As String = "<?xml version=""1.0"" encoding=""utf-8""?>" & vbLf &
        "<xs:schema xmlns:xs=""http://www.w3.org/2001/XMLSchema"" elementFormDefault=""qualified"">" &
        "<xs:element name=""library""><xs:complexType><xs:sequence>" &
        "<xs:element name=""book"" maxOccurs=""unbounded""><xs:complexType><xs:sequence>" &
        "<xs:element name=""title"" type=""xs:string""/><xs:element name=""price"" type=""xs:decimal""/>" &
        "</xs:sequence><xs:attribute name=""id"" type=""xs:string""/></xs:complexType></xs:element>" &
        "</xs:sequence></xs:complexType></xs:element></xs:schema>"

    ' Rows of Books as the tree shows them: 6 is <book id="b2">, 9 its end tag.
    Private Const SecondBook As Integer = 6
    ''' <summary>
    ''' Rows 6 to 9 are the second book's four rows; the delete range tests expect them emptied,
    ''' while the first book stays at row 2 and &lt;/library&gt; stays at row 10.
    ''' </summary>
    Private Const SecondBookEnd As Integer = 9

#Region "helpers"

    ''' <summary>
    ''' UiHarness.Run, after putting back Form1.sourceRead: it is Shared and stays True after an
    ''' earlier run, and a new Form1's InitializeComponent then runs FormSizeChanged on its unset tree.
    ''' </summary>
    Private Shared Sub Run(file As String, steps As Action(Of UiHarness))
        Form1.sourceRead = False
        ' the schema set and file are Shared too: each run starts with none, as the program does
        Form1.schemaSet = Nothing
        Form1.xsdfile = String.Empty
        ' (and no dialog's message loop puts Mono's context back in place of it)
        WindowsFormsSynchronizationContext.AutoInstall = False
        Try
            UiHarness.Run(file, Sub(h)
                                    ' The context is set first in the steps, before any job can
                                    ' start a worker, so that every worker started by the steps
                                    ' picks it up.
                                    ThisWindowRunsWorkerEnds(h.Main)
                                    ' The program leaves the dialogs it shows with ShowDialog undisposed; their
                                    ' finalizers, run when the test domain unloads, throw in Mono's Form.Dispose
                                    ' and stop the runner. The dialogs of this run are disposed here.
                                    Dim dialogs As New HashSet(Of Form)
                                    ' This first answer returns False for every form it is
                                    ' offered. It only records the form, and the answers that
                                    ' steps registers later do the answering.
                                    h.Answer(Function(f)
                                                 dialogs.Add(f)
                                                 Return False
                                             End Function)
                                    Try
                                        steps(h)
                                    Finally
                                        For Each f As Form In dialogs
                                            ' Only dialogs that are no longer visible are
                                            ' disposed; a dialog still showing is left as it is.
                                            If Not f.Visible Then f.Dispose()
                                        Next
                                    End Try
                                End Sub)
        Finally
            ' AutoInstall is put back in Finally, so a test that fails does not leave it off for
            ' the tests that follow.
            WindowsFormsSynchronizationContext.AutoInstall = True
            ' and leaves them as it found them for the tests that follow
            Form1.sourceRead = False
            Form1.schemaSet = Nothing
            Form1.xsdfile = String.Empty
        End Try
    End Sub

    ' A BackgroundWorker ends (RunWorkerCompleted) through the synchronization context it started
    ' under. Mono's WinForms context posts to the first thread that made one, which in a test process
    ' is the first test's window thread, gone after that test: this one posts to this run's window.
    Private Shared Sub ThisWindowRunsWorkerEnds(window As Control)
        ' SetSynchronizationContext applies only to the calling thread, so this has to run on the
        ' thread where the jobs start their workers.
        Threading.SynchronizationContext.SetSynchronizationContext(New WindowContext(window))
    End Sub

    ''' <summary>
    ''' Post goes through BeginInvoke and returns at once, while Send goes through Invoke and waits;
    ''' both run the callback on the window's thread. CreateCopy returns a new context on the same
    ''' window, so copies still reach it.
    ''' </summary>
    Private NotInheritable Class WindowContext
        Inherits Threading.SynchronizationContext
        Private ReadOnly window As Control
        Sub New(window As Control)
            Me.window = window
        End Sub
        Public Overrides Sub Post(d As Threading.SendOrPostCallback, state As Object)
            window.BeginInvoke(d, state)
        End Sub
        Public Overrides Sub Send(d As Threading.SendOrPostCallback, state As Object)
            window.Invoke(d, state)
        End Sub
        Public Overrides Function CreateCopy() As Threading.SynchronizationContext
            Return New WindowContext(window)
        End Function
    End Class

    ''' <summary>The text of a message box (Mono draws it, no label holds it), else the form's title.</summary>
    Private Shared Function MessageText(f As Form) As String
        ' msgbox_text is a private instance field read by reflection. On a form type without it
        ' the lookup gives Nothing and the title is returned instead, so any form can be passed
        ' in.
        Dim fi As FieldInfo = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
        If fi Is Nothing Then Return f.Text
        Return CStr(fi.GetValue(f))
    End Function

    ''' <summary>Answers the next message box holding <paramref name="text"/> with <paramref name="button"/>, keeping its text.</summary>
    Private Shared Sub Reply(h As UiHarness, text As String, button As String, Optional said As List(Of String) = Nothing)
        h.Answer(Function(f)
                     Dim m As String = MessageText(f)
                     ' The box is left for another answer (False) when its text does not match or
                     ' the button cannot be clicked. The text is read before the click, because
                     ' the click closes the box.
                     If Not m.Contains(text) OrElse Not UiHarness.ClickButton(f, button) Then Return False
                     ' Only answered boxes are added, so the count in said is the number of
                     ' matching boxes answered.
                     If said IsNot Nothing Then said.Add(m)
                     Return True
                 End Function)
    End Sub

    ''' <summary>Answers the next file dialog with <paramref name="path"/>.</summary>
    Private Shared Sub Choose(h As UiHarness, path As String)
        ' AndAlso keeps ChooseFile from being tried on any form that FileDialogForm does not take
        ' for a file dialog.
        h.Answer(Function(f) FileDialogForm(f) AndAlso UiHarness.ChooseFile(f, path))
    End Sub

    ''' <summary>Edit > Go to tree node, answered with <paramref name="number"/>.</summary>
    Private Shared Sub GoToNode(h As UiHarness, number As String)
        h.Answer(Function(f)
                     If Not TypeOf f Is InBox Then Return False
                     ' The number goes into the dialog's first text box, and OK is clicked to go
                     ' to that node.
                     UiHarness.AllControls(f).OfType(Of TextBox)().First().Text = number
                     Return UiHarness.ClickButton(f, "OK")
                 End Function)
        ' The answer has to be registered before the click, because the click shows the InBox as a
        ' modal dialog and returns only after it has been answered.
        h.Main.Edit_GoToNode.PerformClick()
    End Sub

    ''' <summary>
    ''' Tools > Remove Illegal XML Characters on <paramref name="target"/> while <paramref name="file"/>
    ''' is open; returns the file open afterwards.
    ''' </summary>
    Private Shared Function Strip(file As String, target As String, said As List(Of String)) As String
        Dim current As String = Nothing
        Run(file,
            Sub(h)
                ' The answers below are registered in the order the job asks: the file dialog, the
                ' StripIllegalDialog, then the "Done." box.
                h.WaitFor(Function() Opened(h))
                Choose(h, target)
                h.Answer(Function(f) TypeOf f Is StripIllegalDialog AndAlso UiHarness.ClickButton(f, "OK"))
                Reply(h, "Done.", "OK", said)
                h.Main.Tools_RemoveIllegalChars.PerformClick()
                ' The "Done." box can come after PerformClick returns, so the steps wait for it
                ' before reading xmlfile.
                h.WaitFor(Function() said.Count > 0)
                ' xmlfile is read after the job, so the caller can check that the open document
                ' did not change to the stripped file.
                current = Form1.xmlfile
            End Sub)
        Return current
    End Function

    ' Steps on a dialog that open a message box of their own: run from the dialog's message loop, not
    ' from inside the harness's answering timer (Mono fires no timer tick while its last one runs, so a
    ' message box opened there would never be answered).
    Private Shared Sub Later(f As Form, steps As Action)
        ' BeginInvoke queues the steps on the dialog's thread and returns at once, so the answer
        ' returns True and its timer tick ends before the steps open their message box.
        f.BeginInvoke(New MethodInvoker(Sub() steps()))
    End Sub

    Private Shared Function FileDialogForm(f As Form) As Boolean
        ' Any form whose type lies in the System.Windows.Forms namespace, except a message box, is
        ' taken for a file dialog.
        Return f.GetType().FullName.StartsWith("System.Windows.Forms.") AndAlso Not f.GetType().FullName.Contains("MessageBox")
    End Function

    Private Shared Function Ctl(Of T As Control)(f As Control, name As String) As T
        ' First throws when no control of type T has that name, so a renamed control fails the
        ' test at once.
        Return UiHarness.AllControls(f).OfType(Of T)().First(Function(c) c.Name = name)
    End Function

    Private Shared Function Member(o As Object, name As String) As Object
        ' Static and instance flags are both given, so Shared members of Form1 are found too; for
        ' those the object passed in is ignored.
        Dim flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.Static
        Dim fi As FieldInfo = GetType(Form1).GetField(name, flags)
        If fi IsNot Nothing Then Return fi.GetValue(o)
        ' When neither a field nor a property has the name, GetProperty gives Nothing and the call
        ' throws.
        Return GetType(Form1).GetProperty(name, flags).GetValue(o)
    End Function

    Private Shared Sub SetMember(o As Object, name As String, value As Object)
        Dim flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.Static
        Dim fi As FieldInfo = GetType(Form1).GetField(name, flags)
        ' Uses the same lookup as Member: a field first, else a property of the same name.
        If fi IsNot Nothing Then fi.SetValue(o, value) Else GetType(Form1).GetProperty(name, flags).SetValue(o, value)
    End Sub

    Private Shared Sub Invoke(o As Object, name As String, ParamArray args() As Object)
        ' Only instance methods are looked up, and args must match the handler's parameters in
        ' number and type.
        GetType(Form1).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance).Invoke(o, args)
    End Sub

    ''' <summary>A file beside <paramref name="near"/>, in the same folder.</summary>
    Private Shared Function Beside(near As String, name As String, content As String) As String
        Dim path As String = IO.Path.Combine(IO.Path.GetDirectoryName(near), name)
        ' WriteAllText replaces any file of that name, so each test gets its content afresh.
        IO.File.WriteAllText(path, content)
        Return path
    End Function

    Private Shared Function Rows() As List(Of String)
        ' Deleted rows stay in topList as empty strings (the delete tests expect ""), so every
        ' other row keeps its index.
        Return Form1.topList.Items.Cast(Of Object)().Select(Function(r) r.ToString()).ToList()
    End Function

    Private Shared Sub SelectRow(h As UiHarness, row As Integer)
        ' First throws when no node with that key is shown in the tree, so rows far down have to
        ' be reached another way, as GoToNode does.
        h.Main.xtv.SelectedNode = h.Main.xtv.Controls.Cast(Of Control)().First(Function(c) CType(c, TalteNexTreeNode).linkedXmlKey = row)
    End Sub

    Private Shared Function Opened(h As UiHarness) As Boolean
        ' The document counts as opened once the tree holds at least one node control.
        Return h.Main.xtv.Controls.Count > 0
    End Function

    ''' <summary>Adds <paramref name="xsd"/> through Validate > Select Schema File.</summary>
    Private Shared Sub AddSchema(h As UiHarness, xsd As String)
        ' Choose is registered before the click, because the menu item shows the file dialog
        ' modally.
        Choose(h, xsd)
        h.Main.Schema_File.PerformClick()
    End Sub

    ''' <summary>Sets a line of the program's settings file in the home CleanHome made.</summary>
    Private Shared Sub Setting(name As String, value As String)
        ' This has to be called after CleanHome has made the settings file and before Run, so that
        ' the start reads the line.
        Dim file As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & AppConstants.LocalDataFolder.Replace("\", "/") & TalteNexConfig.ConfigFile.Replace("\", "/")
        Dim text As String = IO.File.ReadAllText(file)
        ' The new tag goes just before the closing root tag. For example,
        ' Setting("ProcessXmlPaths", "True") inserts <ProcessXmlPaths>True</ProcessXmlPaths>
        ' there. If the closing tag is not found, the file stays as it was.
        IO.File.WriteAllText(file, text.Replace("</" & TalteNexConfig.RootDocNode & ">", "<" & name & ">" & value & "</" & name & "></" & TalteNexConfig.RootDocNode & ">"))
    End Sub

#End Region

#Region "jobs"

    <Fact>
    Public Sub SelectSchemaFileAddsTheXsdToTheSchemaSet()
        UiHarness.CleanHome()
        Dim file As String = UiHarness.TempXml(Books)
        Dim xsd As String = Beside(file, "books.xsd", BooksXsd)
        Dim status As String = Nothing, count As Integer = -1
        Run(file,
            Sub(h)
                h.WaitFor(Function() Opened(h))
                AddSchema(h, xsd)
                status = h.Main.Schemaname.Text
                ' The schema set is read by reflection as an XmlSchemaSet; a count of 1 means the
                ' one xsd added.
                count = CType(Member(h.Main, "schemaSet"), Xml.Schema.XmlSchemaSet).Count
            End Sub)
        ' The status shows "Schema " followed by the file name, without its folder.
        Assert.Equal("Schema books.xsd", status)
        Assert.Equal(1, count)
    End Sub

    <Fact>
    Public Sub ValidateDocumentListsEachErrorAndGoesToItsNode()
        UiHarness.CleanHome()
        Dim file As String = UiHarness.TempXml(Books)
        Dim xsd As String = Beside(file, "books.xsd", BooksXsd)
        Dim said As New List(Of String), errors As New List(Of String), node As String = Nothing, again As String = Nothing
        Run(file,
            Sub(h)
                h.WaitFor(Function() Opened(h))
                AddSchema(h, xsd)
                Reply(h, "Validation Errors", "OK", said)
                h.Main.Schema_Validate.PerformClick()
                ' Rows whose first cell is empty are dropped, so only rows holding a message are
                ' counted.
                errors.AddRange(h.Main.errorGrid.Rows.Cast(Of DataGridViewRow)().Select(Function(r) Convert.ToString(r.Cells(0).Value)).Where(Function(t) t <> ""))
                h.Main.errorGrid.CurrentCell = h.Main.errorGrid.Rows(0).Cells(0)
                ' The handler is called directly with row 0, column 0, the arguments entering that
                ' cell gives; the test expects it to select the error's node in the tree.
                Invoke(h.Main, "DataGridError_CellEnter", h.Main.errorGrid, New DataGridViewCellEventArgs(0, 0))
                node = h.Main.xtv.SelectedNode.Text
                ' The declaration edited in place adds no node: the row still goes to the same one.
                GoToNode(h, "1")
                h.Answer(Function(f) TypeOf f Is Xmldeclaration AndAlso UiHarness.ClickButton(f, "OK"))
                h.Main.Edit_Xmldeclaration.PerformClick()
                ' The handler runs again after the declaration dialog is closed with OK; the price
                ' row is expected again, so the error row still leads to its node.
                Invoke(h.Main, "DataGridError_CellEnter", h.Main.errorGrid, New DataGridViewCellEventArgs(0, 0))
                again = h.Main.xtv.SelectedNode.Text
            End Sub)
        Assert.Equal(1, errors.Count)
        Assert.Contains("'price' element is invalid", errors(0))
        ' The message box gives the number of errors, here "1 Validation Errors".
        Assert.Contains("1 Validation Errors", said.Single())
        Assert.Contains("<price>abc</price>", node)
        Assert.Contains("<price>abc</price>", again)
    End Sub

    <Fact>
    Public Sub MessageGridContextMenuCopiesAndSavesAllTheValidationErrors()
        UiHarness.CleanHome()
        Dim file As String = UiHarness.TempXml(Books)
        Dim xsd As String = Beside(file, "books.xsd", BooksXsd)
        Dim saved As String = IO.Path.Combine(IO.Path.GetDirectoryName(file), "errors.txt")
        Dim said As New List(Of String), copied As String = Nothing
        Run(file,
            Sub(h)
                h.WaitFor(Function() Opened(h))
                AddSchema(h, xsd)
                Reply(h, "Validation Errors", "OK", said)
                h.Main.Schema_Validate.PerformClick()
                Choose(h, saved)
                ' SaveAll opens the file dialog that Choose answers with the errors.txt path; Copy
                ' runs after it, so both act on the same grid.
                h.Main.errorGrid.ContextMenuStrip.Items.Cast(Of ToolStripItem)().First(Function(i) i.Text = "SaveAll").PerformClick()
                h.Main.errorGrid.ContextMenuStrip.Items.Cast(Of ToolStripItem)().First(Function(i) i.Text = "Copy").PerformClick()
                ' The clipboard is read on the window thread, which is single-threaded as the
                ' clipboard requires.
                copied = Clipboard.GetText()
            End Sub)
        ' The saved file has to hold the error text.
        Assert.Contains("'price' element is invalid", IO.File.ReadAllText(saved))
        ' a trial copy holds the first row only
        Assert.Contains("'price' element is invalid", copied)
    End Sub

    <Fact>
    Public Sub ValidateDocumentSaysAValidDocumentIsValid()
        UiHarness.CleanHome()
        ' With the price "12" every price is a decimal, so the document is valid.
        Dim file As String = UiHarness.TempXml(Books.Replace("abc", "12"))
        Dim xsd As String = Beside(file, "books.xsd", BooksXsd)
        Dim said As New List(Of String), gridRows As Integer = -1
        Run(file,
            Sub(h)
                h.WaitFor(Function() Opened(h))
                AddSchema(h, xsd)
                Reply(h, "no validation errors", "OK", said)
                h.Main.Schema_Validate.PerformClick()
                gridRows = h.Main.errorGrid.Rows.Count
            End Sub)
        Assert.Contains("no validation errors occurred", said.Single())
        ' A valid document leaves the grid with no rows.
        Assert.Equal(0, gridRows)
    End Sub

    <Fact>
    Public Sub CloseSchemaEmptiesTheSchemaSetAndEndsValidation()
        UiHarness.CleanHome()
        Dim file As String = UiHarness.TempXml(Books)
        Dim xsd As String = Beside(file, "books.xsd", BooksXsd)
        Dim said As New List(Of String), status As String = Nothing, schemaSet As Object = "?"
        Run(file,
            Sub(h)
                h.WaitFor(Function() Opened(h))
                AddSchema(h, xsd)
                ' Closing the schema empties the status and sets the schema set to Nothing, so the
                ' validation that follows has nothing to validate by.
                h.Main.Close_Schema.PerformClick()
                status = h.Main.Schemaname.Text
                schemaSet = Member(h.Main, "schemaSet")
                Reply(h, "Cannot Validate", "OK", said)
                h.Main.Schema_Validate.PerformClick()
            End Sub)
        Assert.Equal("", status)
        Assert.Null(schemaSet)
        Assert.Contains("No schema or DTD is selected", said.Single())
    End Sub

    <Fact>
    Public Sub CreateSchemaInfersAnXsdFromTheDocumentAndSavesIt()
        UiHarness.CleanHome()
        Dim file As String = UiHarness.TempXml(Books)
        Dim xsd As String = IO.Path.Combine(IO.Path.GetDirectoryName(file), "inferred.xsd")
        Dim said As New List(Of String), status As String = Nothing
        Run(file,
            Sub(h)
                h.WaitFor(Function() Opened(h))
                Choose(h, xsd)
                Reply(h, "created", "OK", said)
                h.Main.Create_Schema.PerformClick()
                status = h.Main.Schemaname.Text
            End Sub)
        Dim schema As XDocument = XDocument.Load(xsd)
        ' The names are taken in document order. The id attribute is no element, so exactly the
        ' four element names are expected.
        Dim names As List(Of String) = schema.Descendants(XName.Get("element", "http://www.w3.org/2001/XMLSchema")).Select(Function(e) e.Attribute("name").Value).ToList()
        Assert.Equal({"library", "book", "title", "price"}, names)
        ' The message names the full path of the saved xsd.
        Assert.Contains(xsd, said.Single())
        Assert.Equal("Schema inferred.xsd", status)
    End Sub

    <Fact>
    Public Sub RemoveIllegalXmlCharactersWritesTheChosenFileWithoutThem()
        UiHarness.CleanHome()
        Dim file As String = UiHarness.TempXml(Books)
        ' illegal.xml holds a raw U+0001 and the references &#x1; and &#2;, three illegal items.
        ' &#65; is a legal reference and stays.
        Dim other As String = Beside(file, "illegal.xml", "<?xml version=""1.0""?>" & vbLf & "<r><a>bad" & ChrW(1) & "char</a><b>ref&#x1;here &#2; ok &#65;</b></r>")
        Dim said As New List(Of String)
        Dim current As String = Strip(file, other, said)
        ' Each removed item leaves its neighbours joined: "bad", U+0001, "char" becomes "badchar",
        ' and "ref&#x1;here &#2; ok" becomes "refhere  ok" with two spaces.
        Assert.Equal("<?xml version=""1.0""?>" & vbLf & "<r><a>badchar</a><b>refhere  ok &#65;</b></r>", IO.File.ReadAllText(other))
        Assert.StartsWith("Done. 3 Items found", said.Single())
        ' the open document is still the one the program saves to
        Assert.Equal(file, current)
        ' In UTF-16 a character is judged and copied whole: the low byte of Ё (U+0401) is no control character.
        file = UiHarness.TempXml(Books)
        ' Beside creates the file empty; the next line rewrites it as UTF-16 (Encoding.Unicode,
        ' little-endian, with a byte order mark).
        Dim wide As String = Beside(file, "wide.xml", "")
        IO.File.WriteAllText(wide, "<r>Ёж" & ChrW(1) & "</r>", Text.Encoding.Unicode)
        said.Clear()
        Strip(file, wide, said)
        Assert.Equal("<r>Ёж</r>", IO.File.ReadAllText(wide, Text.Encoding.Unicode))
        ' Only ChrW(1) is removed, so one item is found and Ё and ж stay.
        Assert.StartsWith("Done. 1 Items found", said.Single())
    End Sub

    <Fact>
    Public Sub ConvertDateTimeWritesTheDatesOfTheChosenFileAsXmlDateTime()
        UiHarness.CleanHome()
        Dim file As String = UiHarness.TempXml(Books)
        ' Two entries carry a date, one of them with a time; the note carries none and must stay
        ' as written.
        Dim other As String = Beside(file, "dates.xml", "<?xml version=""1.0"" encoding=""utf-8""?>" & vbLf &
            "<log><entry>Ended 12/01/2022</entry><entry>Started 3/15/2021 14:30</entry><note>no date</note></log>")
        Dim said As New List(Of String), current As String = Nothing
        Run(file,
            Sub(h)
                h.WaitFor(Function() Opened(h))
                Choose(h, other)
                h.Answer(Function(f)
                             If Not TypeOf f Is DateTimeDialog Then Return False
                             ' rbDateOrTime is chosen and chkRemoveTime is cleared, so a time that
                             ' is present is kept.
                             Ctl(Of RadioButton)(f, "rbDateOrTime").Checked = True
                             Ctl(Of CheckBox)(f, "chkRemoveTime").Checked = False
                             Return UiHarness.ClickButton(f, "OK")
                         End Function)
                Reply(h, "Done.", "OK", said)
                h.Main.Tools_ConvertDateTime.PerformClick()
                h.WaitFor(Function() said.Count > 0)
                current = Form1.xmlfile
            End Sub)
        Dim text As String = IO.File.ReadAllText(other)
        ' "12/01/2022" is read month first and becomes 2022-12-01. Without a time, no T part is
        ' written.
        Assert.Contains("<entry>Ended 2022-12-01</entry>", text)
        ' "3/15/2021 14:30" keeps its time and becomes 2021-03-15T14:30:00, seconds added.
        Assert.Contains("<entry>Started 2021-03-15T14:30:00", text)
        Assert.Contains("<note>no date</note>", text)
        ' Two entries changed, so two items are found.
        Assert.StartsWith("Done. 2 Items found", said.Single())
        Assert.Equal(file, current)
    End Sub

    <Fact>
    Public Sub DeleteRangeDeletesTheNodesFromTheBeginToTheEndMark()
        UiHarness.CleanHome()
        Dim file As String = UiHarness.TempXml(Books)
        Dim said As New List(Of String), left As List(Of String) = Nothing, shown As New List(Of String)
        Run(file,
            Sub(h)
                h.WaitFor(Function() Opened(h))
                ' The begin mark goes on row 6 and the end mark on row 9, so the range covers the
                ' second book's four rows.
                SelectRow(h, SecondBook)
                h.Main.Tools_DeleteRange_Begin.PerformClick()
                SelectRow(h, SecondBookEnd)
                h.Main.Tools_DeleteRange_End.PerformClick()
                ' Delete asks three things in turn: confirm, then the count deleted, then the
                ' trial notice. The three replies are registered before the click in that order.
                Reply(h, "Confirm delete range", "OK", said)
                Reply(h, "nodes deleted", "OK", said)
                Reply(h, "Trial version executes this feature one time", "OK", said)
                h.Main.Tools_DeleteRange_Delete.PerformClick()
                left = Rows()
                shown.AddRange(h.Main.xtv.Controls.Cast(Of Control)().Select(Function(c) c.Text))
            End Sub)
        ' The confirm text is normalised to vbLf and must name the begin node as <book id="b2">.
        Assert.Contains("Begin: " & vbLf & "<book id=""b2"">", said(0).Replace(vbCrLf, vbLf))
        Assert.Equal("4 nodes deleted.", said(1))
        ' The four rows 6 to 9 are left empty, while the first book stays at row 2 and </library>
        ' at row 10.
        Assert.All(left.GetRange(SecondBook, 4), Sub(r) Assert.Equal("", r))
        Assert.Contains("<book id=""b1"">", left(2))
        Assert.Contains("</library>", left(10))
        Assert.DoesNotContain(shown, Function(t) t.Contains("Second"))
        Assert.Contains(shown, Function(t) t.Contains("First"))
        ' An end mark set again once the begin node has scrolled out of view keeps the begin node's text.
        Dim many As New Text.StringBuilder("<r>")
        ' A hundred <a> elements, one per line; with <r> at row 0, <a>i</a> is at row i + 1.
        For i As Integer = 0 To 99
            many.Append(vbLf & "<a>" & i.ToString() & "</a>")
        Next
        file = UiHarness.TempXml(many.ToString() & vbLf & "</r>")
        said.Clear()
        Run(file,
            Sub(h)
                h.WaitFor(Function() Opened(h))
                ' The begin mark is on <a>0</a>, at row 1.
                SelectRow(h, 1)
                h.Main.Tools_DeleteRange_Begin.PerformClick()
                ' Row 96 cannot be selected with SelectRow while it is out of view, so Go to tree
                ' node moves there and scrolls the begin node away.
                GoToNode(h, "96")
                h.Main.Tools_DeleteRange_End.PerformClick()
                ' The end mark is set a second time while the begin node is scrolled out of view.
                h.Main.Tools_DeleteRange_End.PerformClick()
                Reply(h, "Confirm delete range", "OK", said)
                Reply(h, "nodes deleted", "OK", said)
                Reply(h, "Trial version executes this feature one time", "OK", said)
                h.Main.Tools_DeleteRange_Delete.PerformClick()
                left = Rows()
            End Sub)
        ' EndsWith is used because the confirm text has more before "Begin:"; the end is expected
        ' at <a>94</a>.
        Assert.EndsWith("Begin: " & vbLf & "<a>0</a>" & vbLf & vbLf & "End:" & vbLf & "<a>94</a>" & vbLf, said(0).Replace(vbCrLf, vbLf))
        ' and the scroll bar, shrunk by the delete, settles
        Assert.Equal("95 nodes deleted.", said(1))
        ' <a>0</a> to <a>94</a> are the 95 nodes deleted, and <a>95</a> keeps its row 96.
        Assert.Contains("<a>95</a>", left(96))
    End Sub

    <Fact>
    Public Sub TextViewerShowsTheFileReadOnlyAndLeavesTheDocumentAsItWas()
        UiHarness.CleanHome()
        Dim file As String = UiHarness.TempXml(Books)
        Dim text As String = Nothing, isReadOnly As Boolean = False, before As String = Nothing, after As String = Nothing
        Run(file,
            Sub(h)
                h.WaitFor(Function() Opened(h))
                ' The same storage cell is read before and after the viewer; the test expects "11"
                ' both times.
                before = Form1.storage(0, 4)
                h.Answer(Function(f)
                             ' The viewer is the XmlErrors form; its first RichTextBox holds the
                             ' file, and the form is closed once it has been read.
                             If Not TypeOf f Is XmlErrors Then Return False
                             Dim box As RichTextBox = UiHarness.AllControls(f).OfType(Of RichTextBox)().First()
                             text = box.Text
                             isReadOnly = box.ReadOnly
                             f.Close()
                             Return True
                         End Function)
                h.Main.tools_ViewSource.PerformClick()
                after = Form1.storage(0, 4)
            End Sub)
        Assert.Contains("<book id=""b2""><title>Second</title>", text)
        Assert.True(isReadOnly)
        ' The viewer has to leave the document's storage as it found it.
        Assert.Equal("11", before)
        Assert.Equal(before, after)
    End Sub

    <Fact>
    Public Sub XsltAppliesTheStylesheetToTheDocumentAndWritesTheOutput()
        UiHarness.CleanHome()
        Dim file As String = UiHarness.TempXml(Books)
        Dim xsl As String = Beside(file, "titles.xsl", "<xsl:stylesheet version=""1.0"" xmlns:xsl=""http://www.w3.org/1999/XSL/Transform"">" &
            "<xsl:template match=""/""><titles><xsl:for-each select=""//book""><t><xsl:value-of select=""title""/></t></xsl:for-each></titles></xsl:template></xsl:stylesheet>")
        Dim output As String = IO.Path.Combine(IO.Path.GetDirectoryName(file), "out.xml")
        Dim said As New List(Of String), input As String = Nothing
        Run(file,
            Sub(h)
                h.WaitFor(Function() Opened(h))
                Dim dialog As Form = Nothing
                h.Answer(Function(f)
                             If Not TypeOf f Is XsltDialog Then Return False
                             dialog = f
                             ' The dialog opens holding the open file as input; this is read
                             ' before the other boxes are filled in.
                             input = Ctl(Of TextBox)(f, "txtXmlfile").Text
                             Ctl(Of TextBox)(f, "txtXslfile").Text = xsl
                             Ctl(Of TextBox)(f, "txtOutputfile").Text = output
                             Return UiHarness.ClickButton(f, "OK")
                         End Function)
                h.Answer(Function(f)
                             If Not MessageText(f).Contains("Transform completed") OrElse Not UiHarness.ClickButton(f, "OK") Then Return False
                             said.Add(MessageText(f))
                             ' The XSLT dialog is still open after the transform, so it is closed
                             ' through BeginInvoke once the message box's click has finished.
                             dialog.BeginInvoke(New MethodInvoker(AddressOf dialog.Close))
                             Return True
                         End Function)
                h.Main.tools_Xslt.PerformClick()
            End Sub)
        Assert.Equal(file, input)
        Assert.Equal("Transform completed.", said.Single())
        ' The output starts with the titles element, one t for each book in document order.
        Assert.StartsWith("<titles><t>First</t><t>Second</t></titles>", IO.File.ReadAllText(output))
    End Sub

    <Fact>
    Public Sub XmlPathNavigatorListsThePathsAndGoesToTheFirstNodeOfOne()
        UiHarness.CleanHome()
        ' ProcessXmlPaths is read at start, so the line has to be in the settings file before Run;
        ' without it the paths are not built.
        Setting("ProcessXmlPaths", "True")
        Dim file As String = UiHarness.TempXml(Books)
        Dim paths As New List(Of String), node As String = Nothing
        Try
            Run(file,
                Sub(h)
                    h.WaitFor(Function() Opened(h))
                    h.Answer(Function(f)
                                 If Not TypeOf f Is XmlPaths Then Return False
                                 Dim list As ListBox = Ctl(Of ListBox)(f, "lstPaths")
                                 paths.AddRange(list.Items.Cast(Of Object)().Select(Function(p) p.ToString()))
                                 ' The price path is chosen, and Go To is expected to select its
                                 ' first node, the first book's price.
                                 list.SelectedIndex = paths.IndexOf("library/book/price/")
                                 Return UiHarness.ClickButton(f, "Go To")
                             End Function)
                    h.Main.toolsViewPaths.PerformClick()
                    node = h.Main.xtv.SelectedNode.Text
                End Sub)
        Finally
            ' ProcessXmlPaths is Shared and is set back in Finally, so the tests after this one
            ' start without paths.
            Form1.ProcessXmlPaths = False
        End Try
        ' Each path is listed once, in the order first met, and ends with "/", even though the
        ' book, title and price paths each occur twice.
        Assert.Equal({"library/", "library/book/", "library/book/title/", "library/book/price/"}, paths)
        Assert.Contains("<price>10</price>", node)
    End Sub

    <Fact>
    Public Sub OptionsAreSavedAndReadBackAtTheNextStart()
        Dim home As String = UiHarness.CleanHome()
        Dim file As String = UiHarness.TempXml(Books)
        Try
            Run(file,
                Sub(h)
                    h.WaitFor(Function() Opened(h))
                    h.Answer(Function(f)
                                 If Not TypeOf f Is Options Then Return False
                                 ' Paths are switched on, the quote option is cleared and UTF-16
                                 ' is chosen; OK is expected to write them to the settings file.
                                 Ctl(Of CheckBox)(f, "chkDisplayXmlPaths").Checked = True
                                 Ctl(Of CheckBox)(f, "chkQuoteChar").Checked = False
                                 Ctl(Of RadioButton)(f, "rbutf16").Checked = True
                                 Return UiHarness.ClickButton(f, "OK")
                             End Function)
                    h.Main.OptionsMenuItem.PerformClick()
                End Sub)
            ' what the next start reads is the file, not what this run left in memory
            Form1.ProcessXmlPaths = False
            Form1.quoteChr = """"
            Form1.defaultEnc = New Text.UTF8Encoding()
            Dim paths As Boolean, quote As String = Nothing, encoding As String = Nothing
            ' (another file: the first window of this process still holds the first one open)
            Run(Beside(file, "again.xml", Books),
                Sub(h)
                    h.WaitFor(Function() Opened(h))
                    paths = Form1.ProcessXmlPaths
                    quote = Form1.quoteChr
                    encoding = Form1.defaultEnc.BodyName
                End Sub)
            Assert.True(paths)
            ' With the quote option cleared, the next start reads the single quote as quoteChr.
            Assert.Equal("'", quote)
            Assert.Equal("utf-16", encoding)
        Finally
            Form1.ProcessXmlPaths = False
            Form1.quoteChr = """"
            Form1.defaultEnc = New Text.UTF8Encoding()
        End Try
    End Sub

#End Region

#Region "rules and error paths"

    <Fact>
    Public Sub ValidateRefusesAModifiedDocument()
        UiHarness.CleanHome()
        Dim file As String = UiHarness.TempXml(Books)
        Dim xsd As String = Beside(file, "books.xsd", BooksXsd)
        Dim said As New List(Of String), errors As Integer = -1
        Run(file,
            Sub(h)
                h.WaitFor(Function() Opened(h))
                AddSchema(h, xsd)
                ' DataIsDirty is set by reflection, as an edit would set it, so Validate meets a
                ' modified document.
                SetMember(h.Main, "DataIsDirty", True)
                Reply(h, "must be saved before validation", "OK", said)
                h.Main.Schema_Validate.PerformClick()
                ' validateNodeCount is expected to stay 0, so no node was validated.
                errors = CInt(Member(h.Main, "validateNodeCount"))
            End Sub)
        Assert.Single(said)
        Assert.Equal(0, errors)
    End Sub

    <Fact>
    Public Sub SelectSchemaFileTakesADtdInPlaceOfTheSchemaSetAndValidatesByTheDoctype()
        UiHarness.CleanHome()
        ' The internal DTD allows only book inside library, so the undeclared shelf gives a DTD
        ' error naming it.
        Dim file As String = UiHarness.TempXml("<?xml version=""1.0""?>" & vbLf &
            "<!DOCTYPE library [<!ELEMENT library (book*)><!ELEMENT book (#PCDATA)>]>" & vbLf &
            "<library><book>one</book><shelf/></library>")
        Dim xsd As String = Beside(file, "books.xsd", BooksXsd)
        Dim dtd As String = Beside(file, "library.dtd", "<!ELEMENT library (book*)>")
        Dim said As New List(Of String), status As String = Nothing, schemaSet As Object = "?", errors As New List(Of String)
        Run(file,
            Sub(h)
                h.WaitFor(Function() Opened(h))
                AddSchema(h, xsd)
                ' Adding a .dtd after an xsd sets the schema set to Nothing, and the status names
                ' the DTD instead.
                AddSchema(h, dtd)
                status = h.Main.Schemaname.Text
                schemaSet = Member(h.Main, "schemaSet")
                Reply(h, "Validation Errors", "OK", said)
                h.Main.Schema_Validate.PerformClick()
                errors.AddRange(h.Main.errorGrid.Rows.Cast(Of DataGridViewRow)().Select(Function(r) Convert.ToString(r.Cells(0).Value)).Where(Function(t) t <> ""))
            End Sub)
        Assert.Equal("DTD: library.dtd", status)
        Assert.Null(schemaSet)
        ' Validation goes by the document's DOCTYPE, and the error names shelf.
        Assert.Contains(errors, Function(t) t.Contains("shelf"))
    End Sub

    <Fact>
    Public Sub SelectSchemaFileSaysWhenTheSetHasTheSchemaAlready()
        UiHarness.CleanHome()
        Dim file As String = UiHarness.TempXml(Books)
        Dim xsd As String = Beside(file, "books.xsd", BooksXsd)
        Dim said As New List(Of String), count As Integer = -1
        Run(file,
            Sub(h)
                h.WaitFor(Function() Opened(h))
                AddSchema(h, xsd)
                Reply(h, "SchemaSet already contains", "OK", said)
                ' The same xsd chosen a second time is refused with a message, and the set keeps
                ' its one schema.
                AddSchema(h, xsd)
                count = Form1.schemaSet.Count
            End Sub)
        Assert.Equal("SchemaSet already contains " & xsd, said.Single())
        Assert.Equal(1, count)
    End Sub

    <Fact>
    Public Sub SelectSchemaFileRefusesAFileThatIsNoSchema()
        UiHarness.CleanHome()
        Dim file As String = UiHarness.TempXml(Books)
        ' The xs:element tag is never closed, so the file is not well-formed XML.
        Dim broken As String = Beside(file, "broken.xsd", "<xs:schema xmlns:xs=""http://www.w3.org/2001/XMLSchema""><xs:element name=""a""></xs:schema>")
        Dim said As New List(Of String), status As String = Nothing
        Run(file,
            Sub(h)
                h.WaitFor(Function() Opened(h))
                Reply(h, "Schema is not well-formed", "OK", said)
                AddSchema(h, broken)
                status = h.Main.Schemaname.Text
            End Sub)
        Assert.Single(said)
        ' The status stays empty after the refusal.
        Assert.Equal("", status)
    End Sub

    <Fact>
    Public Sub SelectSchemaFileAfterCreateSchemaAddsToTheInferredSet()
        UiHarness.CleanHome()
        Dim file As String = UiHarness.TempXml(Books)
        Dim inferred As String = IO.Path.Combine(IO.Path.GetDirectoryName(file), "inferred.xsd")
        ' other.xsd gets a target namespace, so its global elements do not share names with the
        ' schema inferred from Books.
        Dim other As String = Beside(file, "other.xsd", BooksXsd.Replace("elementFormDefault=""qualified""", "targetNamespace=""urn:other"" elementFormDefault=""qualified"""))
        Dim status As String = Nothing, count As Integer = -1
        Run(file,
            Sub(h)
                h.WaitFor(Function() Opened(h))
                ' Create Schema infers and saves inferred.xsd first; the Choose answer gives it
                ' that path.
                Choose(h, inferred)
                Reply(h, "created", "OK")
                h.Main.Create_Schema.PerformClick()
                AddSchema(h, other)
                status = h.Main.Schemaname.Text
                count = Form1.schemaSet.Count
            End Sub)
        Assert.Equal("Schema other.xsd", status)
        ' The inferred schema and other.xsd make two schemas in the set, and the status names the
        ' one added last.
        Assert.Equal(2, count)
    End Sub

    <Fact>
    Public Sub RemoveIllegalXmlCharactersRefusesTheOpenFile()
        UiHarness.CleanHome()
        Dim file As String = UiHarness.TempXml(Books)
        Dim said As New List(Of String)
        Run(file,
            Sub(h)
                h.WaitFor(Function() Opened(h))
                ' The file chosen is the one open in the window.
                Choose(h, file)
                Reply(h, "The selected file must be closed.", "OK", said)
                h.Main.Tools_RemoveIllegalChars.PerformClick()
            End Sub)
        Assert.Single(said)
        ' The open file has to be left exactly as written.
        Assert.Equal(Books, IO.File.ReadAllText(file))
    End Sub

    <Fact>
    Public Sub RemoveIllegalXmlCharactersPutsTheReplacementTextInTheirPlaceButNoMarkup()
        UiHarness.CleanHome()
        Dim file As String = UiHarness.TempXml(Books)
        ' ChrW(2) and &#x3; are the two illegal items, and each is replaced by the replacement
        ' text.
        Dim other As String = Beside(file, "illegal.xml", "<r>a" & ChrW(2) & "b&#x3;c</r>")
        Dim said As New List(Of String)
        Run(file,
            Sub(h)
                h.WaitFor(Function() Opened(h))
                Choose(h, other)
                h.Answer(Function(f)
                             If Not TypeOf f Is StripIllegalDialog Then Return False
                             Dim box As TextBox = UiHarness.AllControls(f).OfType(Of TextBox)().First()
                             ' "<" is markup, so it is expected to be refused with a message.
                             box.Text = "<"
                             ' The refusal's reply is registered before Later queues the click
                             ' that raises it.
                             Reply(h, "printable ASCII characters other than < and &", "OK", said)
                             ' After OK on the refusal, "?" is entered and OK clicked again, so
                             ' the job runs with "?".
                             Later(f, Sub()
                                          UiHarness.ClickButton(f, "OK")
                                          box.Text = "?"
                                          UiHarness.ClickButton(f, "OK")
                                      End Sub)
                             Return True
                         End Function)
                Reply(h, "Done.", "OK", said)
                h.Main.Tools_RemoveIllegalChars.PerformClick()
                ' Two boxes are waited for: the refusal and "Done.".
                h.WaitFor(Function() said.Count > 1)
            End Sub)
        Assert.Contains("printable ASCII", said(0))
        ' Both illegal items became "?".
        Assert.Equal("<r>a?b?c</r>", IO.File.ReadAllText(other))
    End Sub

    <Fact>
    Public Sub ConvertDateTimeRefusesTheOpenFile()
        UiHarness.CleanHome()
        Dim file As String = UiHarness.TempXml(Books)
        Dim said As New List(Of String)
        Run(file,
            Sub(h)
                h.WaitFor(Function() Opened(h))
                Choose(h, file)
                Reply(h, "The selected file must be closed.", "OK", said)
                h.Main.Tools_ConvertDateTime.PerformClick()
            End Sub)
        Assert.Single(said)
    End Sub

    <Fact>
    Public Sub ConvertDateTimeLeavesEntityReferencesAsTheyStand()
        UiHarness.CleanHome()
        Dim file As String = UiHarness.TempXml(Books)
        ' The internal entity co stands for text that must not appear in the output: &co; is
        ' written back as it stands, and only the date is changed.
        Dim other As String = Beside(file, "dates.xml", "<!DOCTYPE log [<!ENTITY co ""Acme"">]>" & vbLf &
            "<log><entry>by &co; on 12/01/2022</entry></log>")
        Dim said As New List(Of String)
        Run(file,
            Sub(h)
                h.WaitFor(Function() Opened(h))
                Choose(h, other)
                h.Answer(Function(f)
                             If Not TypeOf f Is DateTimeDialog Then Return False
                             Ctl(Of RadioButton)(f, "rbDateOrTime").Checked = True
                             Return UiHarness.ClickButton(f, "OK")
                         End Function)
                Reply(h, "Done.", "OK", said)
                h.Main.Tools_ConvertDateTime.PerformClick()
                h.WaitFor(Function() said.Count > 0)
            End Sub)
        Assert.Contains("<entry>by &co; on 2022-12-01</entry>", IO.File.ReadAllText(other))
    End Sub

    <Fact>
    Public Sub ConvertDateTimeWontLeaveOutBothTheDateAndTheTime()
        UiHarness.CleanHome()
        Dim file As String = UiHarness.TempXml(Books)
        Dim other As String = Beside(file, "dates.xml", "<log><e>on 12/01/2022</e></log>")
        Dim said As New List(Of String)
        Run(file,
            Sub(h)
                h.WaitFor(Function() Opened(h))
                Choose(h, other)
                h.Answer(Function(f)
                             If Not TypeOf f Is DateTimeDialog Then Return False
                             ' Both removal options are checked, so the date and the time would
                             ' both be dropped.
                             Ctl(Of CheckBox)(f, "chkRemoveDate").Checked = True
                             Ctl(Of CheckBox)(f, "chkRemoveTime").Checked = True
                             ' The reply is registered before Later queues the OK click that shows
                             ' this box; Cancel then ends the dialog.
                             Reply(h, "would leave nothing", "OK", said)
                             Later(f, Sub()
                                          UiHarness.ClickButton(f, "OK")
                                          UiHarness.ClickButton(f, "Cancel")
                                      End Sub)
                             Return True
                         End Function)
                h.Main.Tools_ConvertDateTime.PerformClick()
            End Sub)
        Assert.Single(said)
        ' The file has to be unchanged, since the job was cancelled.
        Assert.Equal("<log><e>on 12/01/2022</e></log>", IO.File.ReadAllText(other))
    End Sub

    <Fact>
    Public Sub DeleteRangeDeletesNothingOnceTheMarksAreRemoved()
        UiHarness.CleanHome()
        Dim file As String = UiHarness.TempXml(Books)
        Dim before As List(Of String) = Nothing, after As List(Of String) = Nothing, colour As Drawing.Color, asked As New List(Of String)
        Run(file,
            Sub(h)
                h.WaitFor(Function() Opened(h))
                before = Rows()
                ' The begin mark goes on row 2 and the end mark on row 9; Clear then removes both
                ' marks.
                SelectRow(h, 2)
                h.Main.Tools_DeleteRange_Begin.PerformClick()
                SelectRow(h, SecondBookEnd)
                h.Main.Tools_DeleteRange_End.PerformClick()
                h.Main.Tools_DeleteRange_Clear.PerformClick()
                ' The begin row's colour is read after Clear; yellow is the marking colour the
                ' test checks against.
                colour = h.Main.xtv.Controls.Cast(Of Control)().First(Function(c) CType(c, TalteNexTreeNode).linkedXmlKey = 2).BackColor
                h.Main.Tools_DeleteRange_Delete.PerformClick()
                after = Rows()
                asked.AddRange(h.Seen)
            End Sub)
        Assert.Equal(before, after)
        Assert.NotEqual(Drawing.Color.Yellow, colour)
        ' h.Seen is expected empty: with the marks removed, Delete shows no dialog and the rows
        ' stay as they were.
        Assert.Empty(asked)
    End Sub

    <Fact>
    Public Sub DeleteRangeBegunOnAnEndTagGoesOnWithTheNodesAfterIt()
        UiHarness.CleanHome()
        Dim file As String = UiHarness.TempXml(Books)
        Dim said As New List(Of String), left As List(Of String) = Nothing
        Run(file,
            Sub(h)
                h.WaitFor(Function() Opened(h))
                ' Row 5 is the first book's </book>, so the range begins on an end tag.
                SelectRow(h, 5)
                h.Main.Tools_DeleteRange_Begin.PerformClick()
                SelectRow(h, SecondBookEnd)
                h.Main.Tools_DeleteRange_End.PerformClick()
                Reply(h, "Confirm delete range", "OK", said)
                ' Deleting the end tag is refused with "Cannot delete this node", and the job goes
                ' on with rows 6 to 9.
                Reply(h, "Cannot delete this node", "OK", said)
                Reply(h, "nodes deleted", "OK", said)
                Reply(h, "Trial version executes this feature one time", "OK", said)
                h.Main.Tools_DeleteRange_Delete.PerformClick()
                left = Rows()
            End Sub)
        Assert.Equal("Cannot delete this node", said(1))
        Assert.Equal("4 nodes deleted.", said(2))
        ' The refused end tag stays at row 5, and <library> stays at row 1.
        Assert.Contains("</book>", left(5))
        Assert.All(left.GetRange(SecondBook, 4), Sub(r) Assert.Equal("", r))
        Assert.Contains("<library>", left(1))
    End Sub

    <Fact>
    Public Sub XsltAsksForTheStylesheetAndReportsOneThatFails()
        UiHarness.CleanHome()
        Dim file As String = UiHarness.TempXml(Books)
        ' The XPath "((" cannot be parsed, so the transform with this stylesheet fails.
        Dim bad As String = Beside(file, "bad.xsl", "<xsl:stylesheet version=""1.0"" xmlns:xsl=""http://www.w3.org/1999/XSL/Transform""><xsl:template match=""/""><xsl:value-of select=""((""/></xsl:template></xsl:stylesheet>")
        Dim output As String = IO.Path.Combine(IO.Path.GetDirectoryName(file), "out.xml")
        Dim said As New List(Of String)
        Run(file,
            Sub(h)
                h.WaitFor(Function() Opened(h))
                Dim dialog As Form = Nothing
                h.Answer(Function(f)
                             If Not TypeOf f Is XsltDialog Then Return False
                             dialog = f
                             ' An empty stylesheet box makes OK give the "XSL file is required."
                             ' message before anything runs.
                             Ctl(Of TextBox)(f, "txtXslfile").Text = ""
                             ' The reply is registered before Later queues the OK click that shows
                             ' this message.
                             Reply(h, "XSL file is required.", "OK", said)
                             Later(f, Sub()
                                          UiHarness.ClickButton(f, "OK")
                                          Ctl(Of TextBox)(f, "txtXslfile").Text = bad
                                          Ctl(Of TextBox)(f, "txtOutputfile").Text = output
                                          UiHarness.ClickButton(f, "OK")
                                      End Sub)
                             Return True
                         End Function)
                h.Answer(Function(f)
                             ' The failure is reported in a box whose text starts with "Error: ".
                             If Not MessageText(f).StartsWith("Error: ") OrElse Not UiHarness.ClickButton(f, "OK") Then Return False
                             said.Add(MessageText(f))
                             dialog.BeginInvoke(New MethodInvoker(AddressOf dialog.Close))
                             Return True
                         End Function)
                h.Main.tools_Xslt.PerformClick()
            End Sub)
        Assert.Equal("XSL file is required.", said(0))
        Assert.StartsWith("Error: ", said(1))
        ' The failed transform writes no output file.
        Assert.False(IO.File.Exists(output))
    End Sub

    <Fact>
    Public Sub XmlPathNavigatorNeedsThePathsOptionAtOpen()
        UiHarness.CleanHome()
        Dim file As String = UiHarness.TempXml(Books)
        Dim said As New List(Of String)
        Run(file,
            Sub(h)
                h.WaitFor(Function() Opened(h))
                ' Without the ProcessXmlPaths setting at open, no path list was built, and the
                ' viewer says so.
                Reply(h, "Path list not created", "OK", said)
                h.Main.toolsViewPaths.PerformClick()
            End Sub)
        Assert.Single(said)
    End Sub

    <Fact>
    Public Sub OptionsCancelKeepsTheSettings()
        UiHarness.CleanHome()
        Dim file As String = UiHarness.TempXml(Books)
        Dim before As Boolean
        Dim paths As Boolean
        Run(file,
            Sub(h)
                h.WaitFor(Function() Opened(h))
                before = Form1.ProcessXmlPaths
                h.Answer(Function(f)
                             If Not TypeOf f Is Options Then Return False
                             ' The box is flipped from its current value so that a change is
                             ' really pending, and Cancel then has to discard it.
                             Ctl(Of CheckBox)(f, "chkDisplayXmlPaths").Checked = Not before
                             Return UiHarness.ClickButton(f, "Cancel")
                         End Function)
                h.Main.OptionsMenuItem.PerformClick()
                ' ProcessXmlPaths is read after Cancel and has to equal the value before.
                paths = Form1.ProcessXmlPaths
            End Sub)
        Assert.Equal(before, paths)
    End Sub

#End Region

End Class
