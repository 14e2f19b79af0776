Imports System.Threading
Imports System.Windows.Forms
Imports TalteNex

' The Help menu (Contents, Tips, About, License, Online Feedback, Purchase), the error report on an
' unhandled error and its Send, and the expired trial's dialog and limits.
Public Class HelpTests

    <Fact>
    Public Sub ContentsAndTipsHandTheHelpFileToTheViewer()
        Fresh()
        ' Mono's Help runs the viewer named by MONO_HELP_VIEWER: here one that writes down what it gets.
        Dim folder As String = Path.GetDirectoryName(UiHarness.TempXml("<a/>"))
        Dim log As String = Path.Combine(folder, "viewer.log")
        Dim viewer As String = Path.Combine(folder, "viewer")
        File.WriteAllText(viewer, "#!/bin/sh" & vbLf & "echo ""$1"" >> '" & log & "'" & vbLf)
        Process.Start("chmod", "+x '" & viewer & "'").WaitForExit()
        Environment.SetEnvironmentVariable("MONO_HELP_VIEWER", viewer)
        Try
            UiHarness.Run(Nothing,
                Sub(h)
                    h.Main.HelpContents.PerformClick()
                    h.WaitFor(Function() File.Exists(log) AndAlso File.ReadAllLines(log).Length = 1)
                    h.Main.HelpTips.PerformClick()
                    h.WaitFor(Function() File.ReadAllLines(log).Length = 2)
                End Sub)
        Finally
            Environment.SetEnvironmentVariable("MONO_HELP_VIEWER", Nothing)
        End Try
        Dim lines As String() = File.ReadAllLines(log)
        Assert.EndsWith("/taltenex.chm", lines(0))
        Assert.EndsWith("/taltenex.chm::/Tips.htm", lines(1))
    End Sub

    <Fact>
    Public Sub AboutShowsTheVersionAndTheConfigurationFolder()
        Fresh()
        Dim caption As String = Nothing
        Dim text As String = Nothing
        UiHarness.Run(Nothing,
            Sub(h)
                h.Answer(Function(f)
                             caption = f.Text
                             text = UiHarness.MessageText(f)
                             Return UiHarness.ClickButton(f, "OK")
                         End Function)
                h.Main.HelpAbout.PerformClick()
            End Sub)
        Assert.Equal("About TalteNex", caption)
        Assert.StartsWith("TalteNex version 4.5.1.0", text)
        Assert.Contains("Configuration Folder: " & Form1.LocalAppDataFolder, text)
    End Sub

    <Fact>
    Public Sub LicenseRefusesAKeyAndAnEmptyKeyClosesTheDialog()
        Fresh()
        Dim refusal As String = Nothing
        Dim regForms As New List(Of Form)
        Dim title As String = Nothing
        UiHarness.Run(Nothing,
            Sub(h)
                ' A well-formed key (Base64, ten digits at its end): no key validates here.
                h.Answer(Function(f) EnterKey(f, Convert.ToBase64String(Text.Encoding.UTF8.GetBytes("TalteNex key 1234567890")), regForms))
                h.Answer(Function(f)
                             refusal = UiHarness.MessageText(f)
                             Return UiHarness.ClickButton(f, "OK")
                         End Function)
                h.Main.Register.PerformClick()
                h.Answer(Function(f) EnterKey(f, "", regForms))
                h.Main.Register.PerformClick()
                title = h.Main.Text
            End Sub)
        Assert.Equal("Key is not valid.", refusal)
        Assert.Equal(2, regForms.Count)
        Assert.All(regForms, Sub(f) Assert.Equal(DialogResult.Cancel, f.DialogResult))
        Assert.False(Form1.IsRegistered)
        Assert.False(File.Exists(Form1.licenseFile))
        Assert.Contains("Day Trial: for evaluation use only.", title)
    End Sub

    <Fact>
    Public Sub FeedbackAndPurchaseHandTheirAddressesToTheBrowser()
        Fresh()
        ' Mono here runs a file found at the path Process.Start is given (and hands a web address to no
        ' browser): the addresses are caught by files at their own paths below the working folder.
        Dim folder As String = Path.GetDirectoryName(UiHarness.TempXml("<a/>"))
        Dim log As String = Path.Combine(folder, "browser.log")
        For Each page As String In {"trial-feedback.aspx", "Order.aspx"}
            Directory.CreateDirectory(Path.Combine(folder, "http:", "www.vendor.example"))
            Dim target As String = Path.Combine(folder, "http:", "www.vendor.example", page)
            File.WriteAllText(target, "#!/bin/sh" & vbLf & "echo ""$0"" >> '" & log & "'" & vbLf)
            Process.Start("chmod", "+x '" & target & "'").WaitForExit()
        Next
        Dim before As String = Environment.CurrentDirectory
        Environment.CurrentDirectory = folder
        Try
            UiHarness.Run(Nothing,
                Sub(h)
                    h.Main.HelpFeedback.PerformClick()
                    h.WaitFor(Function() File.Exists(log) AndAlso File.ReadAllLines(log).Length = 1)
                    h.Main.helpPurchase.PerformClick()
                    h.WaitFor(Function() File.ReadAllLines(log).Length = 2)
                End Sub)
        Finally
            Environment.CurrentDirectory = before
        End Try
        Dim lines As String() = File.ReadAllLines(log)
        Assert.Equal(folder & "/http://www.vendor.example/trial-feedback.aspx", lines(0))
        Assert.Equal(folder & "/http://www.vendor.example/Order.aspx", lines(1))
    End Sub

    <Fact>
    Public Sub WithNoBrowserFeedbackEndsInTheErrorReportWhoseSendPostsIt()
        Fresh()
        Dim received As String = Path.Combine(Path.GetTempPath(), "taltenex-reports-" & Guid.NewGuid().ToString("N"))
        Dim server As Process = StartStandInServer(received)
        Try
            Dim report As String = Nothing
            Dim reportForm As Form = Nothing
            Form1.errorReportsSent = 0
            Form1.errorTrace = String.Empty
            UiHarness.Run(Nothing,
                Sub(h)
                    h.Answer(Function(f)
                                 If TypeOf f IsNot ErrorReport Then Return False
                                 reportForm = f
                                 report = String.Join(" ", UiHarness.AllControls(f).OfType(Of TextBox)().Select(Function(c) c.Text))
                                 Return UiHarness.ClickButton(f, "Send Error Report To Garnolor")
                             End Function)
                    Try
                        h.Main.HelpFeedback.PerformClick()
                    Catch ex As System.ComponentModel.Win32Exception
                        ' As Program.Main joins it: an unhandled error of the window goes to this handler.
                        Form1.UnhandledThreadExceptionHandler(h.Main, New ThreadExceptionEventArgs(ex))
                    End Try
                    ' The handler ends the program: the main window is closed.
                    h.WaitFor(Function() Not h.Main.Visible)
                End Sub)
            Assert.NotNull(reportForm)
            Assert.Contains("HelpFeedback_Click", report)
            Dim stored As String = Path.Combine(received, "errorreport-1.txt")
            Dim until As Date = Date.Now.AddSeconds(10)
            While Not File.Exists(stored) AndAlso Date.Now < until
                Thread.Sleep(100)
            End While
            Dim body As String = File.ReadAllText(stored)
            Assert.StartsWith("report=", body)
            Assert.Contains("HelpFeedback_Click", body)
        Finally
            server.Kill()
            server.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub AnExpiredTrialShowsFormTrialAndRefusesFiles()
        Fresh()
        WriteTrialStart(Date.Now.AddDays(-100))
        Dim file As String = UiHarness.TempXml("<a><b>small</b></a>")
        Dim trialText As String = Nothing
        Dim limit As String = Nothing
        Dim title As String = Nothing
        Dim maxFile, maxBig As Long
        Dim rows As Integer = -1
        ' FormTrial comes up in Form1_Load and the refusal of the file named at the start in
        ' Form1_Shown, both before the harness takes answers: FormTrial is closed by its Close
        ' button, which shows once the dialog is on screen, the refusal by its OK.
        Dim watcher As Thread = CloseWhenShown(
            {Function(f As Form) TypeOf f Is FormTrial, Function(f As Form) UiHarness.MessageText(f) IsNot Nothing},
            {"Close", "OK"},
            {Sub(f As Form) trialText = String.Join(" ", UiHarness.AllControls(f).OfType(Of TextBox)().Select(Function(c) c.Text)),
             Sub(f As Form) limit = UiHarness.MessageText(f)})
        Try
            UiHarness.Run(file,
                Sub(h)
                    title = h.Main.Text
                    maxFile = Form1.MAXFILESIZE
                    maxBig = Form1.MAXBIGFILESIZE
                    rows = h.Main.xtv.Controls.Count
                End Sub)
        Finally
            watcher.Join()
            Form1.IsTrialOver = False
        End Try
        Assert.Contains("trial period has expired", trialText)
        Assert.Contains("30 Day Trial period has expired. Features are limited.", title)
        Assert.Equal(500000L, maxFile)
        Assert.Equal(500000L, maxBig)
        Assert.Equal("Trial file size limit is 500 Kb", limit)
        Assert.Equal(0, rows)
    End Sub

    ''' <summary>
    ''' Watches, from a thread of its own, for dialogs that come up while the program starts (before
    ''' UiHarness takes answers), one after the other: once a dialog that accept(i) takes shows its
    ''' button buttonText(i), look(i) reads the dialog and the button is clicked, on the dialog's thread.
    ''' </summary>
    Friend Shared Function CloseWhenShown(accept As Func(Of Form, Boolean)(), buttonText As String(), look As Action(Of Form)(), Optional seconds As Integer = 30) As Thread
        Dim watcher As New Thread(
            Sub()
                Dim until As Date = Date.Now.AddSeconds(seconds)
                Dim i As Integer = 0
                While i < accept.Length AndAlso Date.Now < until
                    Dim f As Form = Nothing
                    Try
                        f = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(x) x.IsHandleCreated AndAlso Not x.IsDisposed AndAlso TypeOf x IsNot Form1)
                    Catch ex As InvalidOperationException
                    End Try
                    If f IsNot Nothing Then
                        Dim n As Integer = i
                        Dim done As Boolean = False
                        Try
                            done = CBool(f.Invoke(New Func(Of Boolean)(
                                Function()
                                    If Not f.Visible OrElse Not accept(n)(f) Then Return False
                                    Dim b As Button = UiHarness.AllControls(f).OfType(Of Button)().FirstOrDefault(Function(x) x.Text.Replace("&", "") = buttonText(n) AndAlso x.Visible)
                                    If b Is Nothing Then Return False
                                    look(n)(f)
                                    f.BeginInvoke(New MethodInvoker(AddressOf b.PerformClick))
                                    Return True
                                End Function)))
                        Catch ex As ObjectDisposedException
                        End Try
                        If done Then i += 1
                    End If
                    Thread.Sleep(100)
                End While
            End Sub)
        watcher.IsBackground = True
        watcher.Start()
        Return watcher
    End Function

    ''' <summary>
    ''' A clean home folder and the program's shared state as a new process has it: a window made
    ''' after a document was read (sourceRead) would lay out a tree it does not have yet, and with no
    ''' settings file the intro shows.
    ''' </summary>
    Friend Shared Sub Fresh(Optional showIntro As Boolean = False)
        UiHarness.CleanHome(showIntro)
        Form1.sourceRead = False
    End Sub

    ''' <summary>The settings file as SaveConfiguration leaves it: this version, the trial start tag of <paramref name="start"/>, the intro off.</summary>
    Friend Shared Sub WriteTrialStart(start As Date)
        Dim folder As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & AppConstants.LocalDataFolder.Replace("\", "/")
        Dim tag As String = New ErrorContainer().TextEncrypt(TalteNexConfig.StartDate & start.ToShortDateString() & " ")
        Dim settings As New Xml.XmlDocument()
        settings.Load(folder & TalteNexConfig.ConfigFile.Replace("\", "/"))
        For Each item As String() In {New String() {TalteNexConfig.UpgradeDate, Application.ProductVersion.Replace(".", "")}, New String() {TalteNexConfig.trialStartDate, tag}}
            settings.DocumentElement.AppendChild(settings.CreateElement(item(0))).InnerText = item(1)
        Next
        settings.Save(folder & TalteNexConfig.ConfigFile.Replace("\", "/"))
    End Sub

    Private Shared Function EnterKey(f As Form, key As String, regForms As List(Of Form)) As Boolean
        If TypeOf f IsNot RegForm Then Return False
        regForms.Add(f)
        UiHarness.AllControls(f).OfType(Of MaskedTextBox)().Single().Text = key
        ' Submit may open a message box: it is clicked once this answer has returned.
        f.BeginInvoke(New MethodInvoker(Sub() UiHarness.ClickButton(f, "Submit")))
        Return True
    End Function

    Private Shared Function StartStandInServer(folder As String) As Process
        Dim exe As String = Path.GetFullPath(Path.Combine(Path.GetDirectoryName(GetType(HelpTests).Assembly.Location), "../../../../../stubs/StandInServer/bin/Debug/net48/StandInServer.exe"))
        Dim report As New Uri(Configuration.ConfigurationManager.AppSettings("ErrorReportServer"))
        Dim licence As New Uri(Configuration.ConfigurationManager.AppSettings("LicenseServer"))
        Dim server As Process = Process.Start(New ProcessStartInfo("mono", """" & exe & """ """ & folder & """ " & report.Port & " " & licence.Port) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        server.StandardOutput.ReadLine() ' "listening; ...": it takes requests from here on
        Return server
    End Function

End Class
