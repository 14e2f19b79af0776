Imports System.Threading
Imports System.Windows.Forms
Imports TalteNex

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the program's main window (Form1) on a thread of its own with its message loop, runs a
''' test's steps on that thread once the window is shown, and answers the modal dialogs the steps
''' open: each answer is tried, in order, on every window other than the main one.
''' </summary>
Friend NotInheritable Class UiHarness
    Private ReadOnly answers As New List(Of Func(Of Form, Boolean))
    Private ReadOnly answered As New HashSet(Of Form)
    Private ReadOnly firstSeen As New Dictionary(Of Form, Date)
    ' Every dialog seen: the program leaves the ones it shows with ShowDialog undisposed, and their
    ' finalizers throw in Mono's Form.Dispose when the test domain unloads; they are disposed after the run.
    Private ReadOnly shown As New HashSet(Of Form)
    ''' <summary>Dialogs that no answer took within 3 seconds: closed with Cancel.</summary>
    Friend ReadOnly Unanswered As New List(Of String)
    ''' <summary>Texts of the message boxes and dialogs that were answered, in order.</summary>
    Friend ReadOnly Seen As New List(Of String)
    Friend Main As Form1

    ''' <summary>An answer for the next dialog that <paramref name="accept"/> takes.</summary>
    Friend Sub Answer(accept As Func(Of Form, Boolean))
        SyncLock answers
            answers.Add(accept)
        End SyncLock
    End Sub

    ''' <summary>Answers the next message box (or any dialog) by its button with this text.</summary>
    Friend Sub Click(buttonText As String)
        Answer(Function(f) ClickButton(f, buttonText))
    End Sub

    ''' <summary>
    ''' The program's settings folder, emptied (Mono takes the home folder once per process; tests/run.sh
    ''' gives the run a home of its own), with the trial state of a first start.
    ''' </summary>
    Friend Shared Function CleanHome(Optional showIntro As Boolean = False) As String
        Dim folder As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & AppConstants.LocalDataFolder.Replace("\", "/")
        If IO.Directory.Exists(folder) Then IO.Directory.Delete(folder, True)
        IO.Directory.CreateDirectory(folder)
        ' Form1 keeps its settings and document state in Shared fields: a new process starts them at
        ' their first values, so each test does too.
        If firstValues Is Nothing Then
            firstValues = New Dictionary(Of Reflection.FieldInfo, Object)
            For Each field As Reflection.FieldInfo In SharedScalars()
                firstValues(field) = field.GetValue(Nothing)
            Next
        Else
            For Each pair As KeyValuePair(Of Reflection.FieldInfo, Object) In firstValues
                pair.Key.SetValue(Nothing, pair.Value)
            Next
        End If
        If Not showIntro Then
            ' The program's own settings file, as SaveConfiguration writes it, with the intro off.
            IO.File.WriteAllText(folder & TalteNexConfig.ConfigFile.Replace("\", "/"),
                "<?xml version=""1.0"" encoding=""utf-8""?><" & TalteNexConfig.RootDocNode & "><" & TalteNexConfig.introValue &
                ">False</" & TalteNexConfig.introValue & "></" & TalteNexConfig.RootDocNode & ">")
        End If
        Return folder
    End Function

    ''' <summary>
    ''' Runs the main window with <paramref name="file"/> as the start argument (as Program.Main sets
    ''' it) and the steps once it is shown; the window is closed afterwards. Fails the test on an
    ''' exception of the steps or of the program's event handlers.
    ''' </summary>
    Friend Shared Sub Run(file As String, steps As Action(Of UiHarness), Optional timeoutSeconds As Integer = 60)
        Dim h As New UiHarness()
        Dim failure As Exception = Nothing
        Dim t As New Thread(
            Sub()
                Dim onError As ThreadExceptionEventHandler = Sub(s, e) If failure Is Nothing Then failure = e.Exception
                AddHandler Application.ThreadException, onError
                Try
                    Form1.xmlfile = If(file, String.Empty)
                    ' The document state is shared: a window starts with none read.
                    Form1.sourceRead = False
                    Form1._DataIsDirty = False
                    Form1.lineEndings = 1
                    h.Main = New Form1()
                    Dim poll As New System.Windows.Forms.Timer() With {.Interval = 100}
                    AddHandler poll.Tick, Sub() h.AnswerOpenDialogs()
                    poll.Start()
                    AddHandler h.Main.Shown,
                        Sub()
                            h.Main.BeginInvoke(New MethodInvoker(
                                Sub()
                                    Try
                                        steps(h)
                                    Catch ex As Exception
                                        failure = ex
                                    Finally
                                        h.Click("No")
                                        h.Main.Close()
                                    End Try
                                End Sub))
                        End Sub
                    Application.Run(h.Main)
                    poll.Stop()
                    For Each f As Form In h.shown
                        If Not f.IsDisposed AndAlso Not f.Visible Then f.Dispose()
                    Next
                Catch ex As Exception
                    If failure Is Nothing Then failure = ex
                Finally
                    RemoveHandler Application.ThreadException, onError
                End Try
            End Sub)
        t.SetApartmentState(ApartmentState.STA)
        t.Start()
        If Not t.Join(timeoutSeconds * 1000) Then
            Throw New TimeoutException("the main window did not close; seen: " & String.Join(" | ", h.Seen))
        End If
        If failure IsNot Nothing Then
            Throw New Exception("failed; seen: " & String.Join(" | ", h.Seen), failure)
        End If
    End Sub

    ''' <summary>Lets the window's message loop run until <paramref name="done"/> holds.</summary>
    Friend Sub WaitFor(done As Func(Of Boolean), Optional seconds As Integer = 20)
        Dim until As Date = Date.Now.AddSeconds(seconds)
        While Not done()
            If Date.Now > until Then Throw New TimeoutException("waited in vain; seen: " & String.Join(" | ", Seen))
            Application.DoEvents()
            Thread.Sleep(20)
        End While
    End Sub

    Private Sub AnswerOpenDialogs()
        For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
            If f Is Main OrElse Not f.Visible Then Continue For
            shown.Add(f)
            If answered.Contains(f) Then Continue For
            Dim text As String = f.Text & ": " & MessageText(f) & String.Join(" ", AllControls(f).Where(Function(c) TypeOf c Is Label OrElse TypeOf c Is TextBoxBase).Select(Function(c) c.Text))
            SyncLock answers
                For i As Integer = 0 To answers.Count - 1
                    If answers(i)(f) Then
                        answers.RemoveAt(i)
                        answered.Add(f)
                        Seen.Add(text)
                        Exit For
                    End If
                Next
            End SyncLock
            If Not answered.Contains(f) Then
                If Not firstSeen.ContainsKey(f) Then firstSeen(f) = Date.Now
                If Date.Now - firstSeen(f) > TimeSpan.FromSeconds(3) Then
                    answered.Add(f)
                    Unanswered.Add(text)
                    Seen.Add("unanswered: " & text)
                    f.DialogResult = DialogResult.Cancel
                End If
            End If
        Next
    End Sub

    Private Shared firstValues As Dictionary(Of Reflection.FieldInfo, Object)

    Private Shared Function SharedScalars() As IEnumerable(Of Reflection.FieldInfo)
        Return GetType(Form1).GetFields(Reflection.BindingFlags.Static Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic).
            Where(Function(f) Not f.IsLiteral AndAlso Not f.IsInitOnly AndAlso (f.FieldType.IsPrimitive OrElse f.FieldType.IsEnum OrElse f.FieldType Is GetType(String) OrElse f.FieldType Is GetType(Date)))
    End Function

    ''' <summary>The text of a message box (Mono's message box form draws it from a private field); Nothing for another form.</summary>
    Friend Shared Function MessageText(f As Form) As String
        Dim field As Reflection.FieldInfo = f.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        Return If(field Is Nothing, Nothing, CStr(field.GetValue(f)))
    End Function

    Friend Shared Function AllControls(parent As Control) As IEnumerable(Of Control)
        Dim all As New List(Of Control)
        For Each c As Control In parent.Controls
            all.Add(c)
            all.AddRange(AllControls(c))
        Next
        Return all
    End Function

    Friend Shared Function ClickButton(f As Form, buttonText As String) As Boolean
        Dim b As Button = AllControls(f).OfType(Of Button)().FirstOrDefault(Function(x) x.Text.Replace("&", "") = buttonText)
        If b Is Nothing Then Return False
        b.PerformClick()
        Return True
    End Function

    ''' <summary>Answers a file dialog (Mono's own form) with a path, as a user types it.</summary>
    Friend Shared Function ChooseFile(f As Form, path As String) As Boolean
        ' Mono's file dialog: the box beside the "File name:" label.
        Dim label As Control = AllControls(f).OfType(Of Label)().FirstOrDefault(Function(l) l.Text = "File name:")
        If label Is Nothing Then Return False
        Dim box As Control = AllControls(f).OfType(Of ComboBox)().FirstOrDefault(Function(c) c.Top = label.Top)
        If box Is Nothing Then Return False
        box.Text = path
        For Each name As String In {"Open", "Save", "OK"}
            If ClickButton(f, name) Then Return True
        Next
        Return False
    End Function

    ''' <summary>A file in a folder of its own with <paramref name="content"/>.</summary>
    Friend Shared Function TempXml(content As String, Optional name As String = "doc.xml") As String
        Dim folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "taltenex-" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(folder)
        Dim path As String = IO.Path.Combine(folder, name)
        IO.File.WriteAllText(path, content)
        Return path
    End Function

End Class
