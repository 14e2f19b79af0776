Imports System.Threading
Imports System.Windows.Forms
Imports TalteNex

' The start: the main window with the trial title, a file named at start opened in the tree.
Public Class StartTests

    ''' <summary>
    ''' Two books for the tree: the first carries id b1 and the title First, the second only the
    ''' title Second, so the assertions at the end can find both books among the rows.
    ''' </summary>
    Private Const Sample As String = "<?xml version=""1.0"" encoding=""utf-8""?>" & vbCrLf &
        "<library><book id=""b1"" lang=""en""><title>First</title><price>10</price></book>" & vbCrLf &
        "<book id=""b2""><title>Second</title></book></library>"

    <Fact>
    Public Sub StartWithAFileShowsItsNodesUnderTheTrialTitle()
        UiHarness.CleanHome()
        Dim file As String = UiHarness.TempXml(Sample)
        Dim rows As New List(Of String)
        Dim title As String = Nothing
        UiHarness.Run(file,
            Sub(h)
                ' The tree may still be empty when the window first shows, so the steps wait until
                ' it holds at least one node control before reading the title and the rows.
                h.WaitFor(Function() h.Main.xtv.Controls.Count > 0)
                title = h.Main.Text
                ' Each node of the tree is one of its child controls, and a control's Text is the
                ' row as shown, so the rows are read from the tree's Controls collection.
                rows.AddRange(h.Main.xtv.Controls.Cast(Of Control)().Select(Function(c) c.Text))
            End Sub)
        Assert.Contains("Day Trial", title)
        Assert.Contains(rows, Function(r) r.Contains("book") AndAlso r.Contains("b1"))
        Assert.Contains(rows, Function(r) r.Contains("Second"))
    End Sub

    <Fact>
    Public Sub PlainStartThroughProgramShowsTheIntroThenTheTrialWindowAndClosingSavesTheTrialStart()
        ' xmlfile is Shared and may still name a file from an earlier test, so it is emptied and
        ' Main then starts with no document.
        HelpTests.Fresh(showIntro:=True)
        Form1.xmlfile = String.Empty
        Dim introShown As Boolean = False
        Dim title As String = Nothing
        RunProgram(New String() {},
            Function(f)
                If TypeOf f Is Intro Then introShown = True
                ' Polling goes on (False) until Form1 is the only visible form and its title names
                ' the trial, so the intro must be gone by then; closing the window then lets Main
                ' return.
                If TypeOf f IsNot Form1 OrElse Application.OpenForms.Cast(Of Form)().Count(Function(x) x.Visible) > 1 OrElse Not f.Text.Contains("Trial") Then Return False
                title = f.Text
                f.Close()
                Return True
            End Function)
        Assert.True(introShown)
        Assert.Contains("30 Day Trial: for evaluation use only.", title)
        ' Closing saved the settings: the trial starts today.
        Assert.Equal(TalteNexConfig.StartDate & Date.Now.ToShortDateString() & " ", StoredTrialStart())
    End Sub

    <Fact>
    Public Sub ClosingTheIntroShowsFormExitWhoseCloseEndsTheProgram()
        HelpTests.Fresh(showIntro:=True)
        Form1.xmlfile = String.Empty
        Dim exitText As String = Nothing
        Dim mainShown As Boolean = False
        RunProgram(New String() {},
            Function(f)
                If TypeOf f Is Intro Then
                    ' Closed by the user before its time, as a window's close box does.
                    f.DialogResult = DialogResult.Cancel
                ElseIf TypeOf f Is FormExit Then
                    ' The label texts are joined with spaces, so the assertion can find the
                    ' sentence whichever label holds it.
                    exitText = String.Join(" ", UiHarness.AllControls(f).OfType(Of Label)().Select(Function(c) c.Text))
                    UiHarness.ClickButton(f, "Close")
                    Return True
                ElseIf TypeOf f Is Form1 AndAlso f.Text.Contains("Trial") Then
                    mainShown = True
                End If
                Return False
            End Function)
        Assert.Contains("We welcome your comments and suggestions.", exitText)
        ' mainShown stays False only if no poll ever saw a Form1 with the trial title, which after
        ' the intro is cancelled is the expected path to the exit form.
        Assert.False(mainShown)
    End Sub

    <Fact>
    Public Sub SlashDOnACleanMachineCannotExtendTheTrial()
        HelpTests.Fresh()
        Dim answer As String = Nothing
        Try
            RunProgram(New String() {"/D"},
                Function(f)
                    ' Any form for which MessageText gives text is taken for the message box; its
                    ' text is kept and it is closed with OK before the main window is looked at.
                    If UiHarness.MessageText(f) IsNot Nothing Then
                        answer = UiHarness.MessageText(f)
                        UiHarness.ClickButton(f, "OK")
                    ElseIf TypeOf f Is Form1 AndAlso Application.OpenForms.Cast(Of Form)().Count(Function(x) x.Visible) = 1 AndAlso f.Text.Contains("Trial") Then
                        f.Close()
                        Return True
                    End If
                    Return False
                End Function)
        Finally
            ' extendTrial is Shared, so it is reset in Finally even when the run fails, and the
            ' tests after this one start without it.
            Form1.extendTrial = False
        End Try
        Assert.Equal(TalteNexConfig.ExtendUnsuccess, answer)
    End Sub

    <Fact>
    Public Sub ASecondStartReadsTheStoredTrialStartAndKeepsIt()
        HelpTests.Fresh()
        ' The stored start is ten days back, so a 30 day trial leaves 30 - 10 = 20 days, the value
        ' the assertion expects.
        HelpTests.WriteTrialStart(Date.Now.AddDays(-10))
        Dim daysLeft As Integer = -1
        Dim title As String = Nothing
        UiHarness.Run(Nothing,
            Sub(h)
                daysLeft = Form1.daysLeft
                title = h.Main.Text
            End Sub)
        Assert.Equal(20, daysLeft)
        Assert.Contains("30 Day Trial: for evaluation use only.", title)
        ' The stored start must still be the date written ten days back, not today: the second
        ' start reads it and does not replace it.
        Assert.Equal(TalteNexConfig.StartDate & Date.Now.AddDays(-10).ToShortDateString() & " ", StoredTrialStart())
    End Sub

    ''' <summary>The trial start tag of the settings file, decrypted.</summary>
    Private Shared Function StoredTrialStart() As String
        Dim settings As New Xml.XmlDocument()
        ' Backslashes in both parts become forward slashes before they are joined, so the path
        ' also opens where the folder separator is "/".
        settings.Load(Form1.LocalAppDataFolder.Replace("\", "/") & TalteNexConfig.ConfigFile.Replace("\", "/"))
        ' The tag's text is stored encrypted; TextDecrypt turns it back into the
        ' StartDate-prefixed text that the tests compare against.
        Return New ErrorContainer().TextDecrypt(settings.DocumentElement(TalteNexConfig.trialStartDate).InnerText)
    End Function

    ''' <summary>
    ''' Runs Program.Main with <paramref name="args"/> on a thread of its own, as the program starts;
    ''' every 100 ms each open window is handed to <paramref name="look"/> on that thread until it
    ''' returns True. Main must return (the program ends) within the time allowed.
    ''' </summary>
    Private Shared Sub RunProgram(args As String(), look As Func(Of Form, Boolean), Optional seconds As Integer = 40)
        ' done is set on the program's thread and read after Join, which orders the two, so the
        ' last assertion sees the final value.
        Dim done As Boolean = False
        Dim t As New Thread(
            Sub()
                ' A Windows Forms timer ticks on the thread whose message loop it runs in, here
                ' the one that runs Main, so look handles each form on its own UI thread.
                Dim poll As New System.Windows.Forms.Timer() With {.Interval = 100}
                AddHandler poll.Tick,
                    Sub()
                        ' Once done is set, later ticks do nothing, so nothing is looked at again
                        ' while the program shuts down.
                        If done Then Return
                        ' ToList copies the open forms first, because look may close one and
                        ' change OpenForms while the loop runs.
                        For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
                            If f.Visible AndAlso look(f) Then
                                done = True
                                Exit For
                            End If
                        Next
                    End Sub
                ' Main blocks until the program ends, so the timer has to be running before it is
                ' called.
                poll.Start()
                Program.Main(args)
                poll.Stop()
            End Sub)
        ' Windows Forms windows, dialogs and the clipboard need a single-threaded apartment, which
        ' the thread must get before it starts.
        t.SetApartmentState(ApartmentState.STA)
        t.Start()
        ' The default of 40 seconds gives a 40 000 ms wait; if the program has not ended by then,
        ' the test fails with TimeoutException instead of hanging.
        If Not t.Join(seconds * 1000) Then Throw New TimeoutException("the program did not end")
        ' done shows that look ended the program; a program that ends some other way fails here.
        Assert.True(done)
    End Sub

End Class
