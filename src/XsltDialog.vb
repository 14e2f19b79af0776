' Runs an XSLT transform from a dialog. Load prefills the three paths from values kept on Form1.
' btnOK validates them, copies them into fields and starts a BackgroundWorker whose DoWork
' handler, StartTransform, reads those fields on a worker thread. A System.Timers.Timer ticks
' every five seconds and reports its count through the worker, so the UI thread can show elapsed
' time. BackgroundWorkerDone stops the timer, restores the buttons and reports an error or
' success. Unregistered runs use fixed writer settings and append a trailer comment, while
' registered runs follow the stylesheet's output settings.
Imports System.IO
Imports System.Threading
Imports System.ComponentModel
Imports System.Xml
Imports System.Xml.Xsl
Imports System.Xml.XPath
Imports System.Security.Permissions

Public Class XsltDialog

    Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' btnOK copies the text boxes into these fields before the worker starts, and StartTransform
    ''' reads only the fields, never the controls, because it runs off the UI thread.
    ''' </summary>
    Private inputXmlFile As String = String.Empty
    Private xslFile As String = String.Empty
    Private outputFile As String = String.Empty
    ''' <summary>
    ''' Starting folder for the browse dialogs; Load moves it to the XML file's folder when Form1
    ''' already holds an XML path.
    ''' </summary>
    Private initDir As String = Application.StartupPath


    Private Sub XsltDialog_Load(ByVal sender As System.Object, ByVal e As System.EventArgs)

        CenterToParent()

        If String.IsNullOrEmpty(Form1.xmlfile) = False Then
            txtXmlfile.Text = Form1.xmlfile
            initDir = (New FileInfo(Form1.xmlfile)).DirectoryName

        End If

        If String.IsNullOrEmpty(Form1.xslFile) = False Then
            txtXslfile.Text = Form1.xslFile
        End If

        If String.IsNullOrEmpty(Form1.xslTransformedFile) = False Then
            txtOutputfile.Text = Form1.xslTransformedFile
        End If

        ' The message describes the fixed writer settings that StartTransform applies in its
        ' unregistered branch, so the two must be changed together.
        If Form1.IsRegistered = False Then
            Dim s1 As String = "TalteNex trial: the trial version transforms XML with the following settings:" & vbCrLf & "Text encoding: unicode "
            s1 &= vbCrLf & "Line indent: none" & vbCrLf & "New line handling: all line endings are removed." & vbCrLf & "XmlDeclaration: omitted" & vbCrLf & "In the licensed version of TalteNex, the settings are based on the XSL:output element in the stylesheet, if present, otherwise the default XmlWriterSettings."

            txtTrialMsg.Text = s1
        End If

    End Sub



    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As EventArgs)

        ' The paths are checked in order, and the first empty one stops the click with a message;
        ' nothing here checks that the files exist.
        If String.IsNullOrEmpty(txtXmlfile.Text) Then
            MessageBox.Show("XML file is required.", "", MessageBoxButtons.OK, MessageBoxIcon.Hand)
            Return
        End If

        If String.IsNullOrEmpty(txtXslfile.Text) Then
            MessageBox.Show("XSL file is required.", "", MessageBoxButtons.OK, MessageBoxIcon.Hand)
            Return
        End If

        If String.IsNullOrEmpty(txtOutputfile.Text) Then
            MessageBox.Show("Output file is required.", "", MessageBoxButtons.OK, MessageBoxIcon.Hand)
            Return
        End If

        inputXmlFile = txtXmlfile.Text
        xslFile = txtXslfile.Text
        outputFile = txtOutputfile.Text

        ' These are saved back to Form1 so that Load prefills them the next time the dialog opens;
        ' the XML path is not written back.
        Form1.xslFile = xslFile
        Form1.xslTransformedFile = outputFile

        ' A failure while sizing the file or reading Ram falls to the empty Catch, which skips the
        ' size warning and lets the transform go ahead.
        Try

            Dim fileInfo As New System.IO.FileInfo(inputXmlFile)

            ' Integer division to millions of bytes, truncated: a 450,000,000-byte file gives 450,
            ' and anything under 1,000,000 gives 0.
            Dim xmlLen As Long = fileInfo.Length \ 1000000 'in M

            Dim pcounter As New perfCounter

            Dim webz As Integer = pcounter.Ram()

            ' The limit is a third of the Ram value up to 1000 and a fifth above it: with 1200 the
            ' limit is 240, so a file sized 450 prompts; with 900 the limit is 300.
            If (webz <= 1000 AndAlso xmlLen > webz \ 3) OrElse (webz > 1000 AndAlso xmlLen > webz \ 5) Then
                If MessageBox.Show("XML may be too large for XSLT. Proceed anyway?", "", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) = Windows.Forms.DialogResult.No Then
                    Return
                End If
            End If

        Catch

        End Try

        btnClose.Enabled = False
        btnOK.Enabled = False

        ' tcount restarts at zero for each run, a new timer is created every time, and doTimer
        ' adds one per five-second tick.
        tcount = 0
        timer1 = New Timers.Timer
        AddHandler timer1.Elapsed, AddressOf doTimer
        timer1.Enabled = True
        timer1.Interval = 5000

        txtProgress.Visible = True
        txtProgress.Text = ""

        ' DoEvents lets the disabled buttons and the cleared progress box repaint before the
        ' worker starts.
        System.Windows.Forms.Application.DoEvents()

        btnClose.Enabled = False
        ' The worker is stored on Form1 and created here on the UI thread, so ProgressChanged and
        ' RunWorkerCompleted are raised back on that thread and may touch controls.
        Form1.bw = New BackgroundWorker
        Form1.bw.WorkerReportsProgress = True
        Form1.bw.WorkerSupportsCancellation = True

        AddHandler Form1.bw.ProgressChanged, AddressOf Me.BackgroundWorkerProgressChanged
        AddHandler Form1.bw.RunWorkerCompleted, AddressOf Me.BackgroundWorkerDone
        AddHandler Form1.bw.DoWork, AddressOf Me.StartTransform
        ' RunWorkerAsync returns at once; StartTransform then runs on a pool thread, and any
        ' exception it throws arrives as e.Error in BackgroundWorkerDone.
        Form1.bw.RunWorkerAsync()

    End Sub

    Private Sub BackgroundWorkerProgressChanged(ByVal sender As Object, ByVal e As ProgressChangedEventArgs)

        txtProgress.Text = tcount.ToString

    End Sub

    Private tcount As Integer
    Private timer1 As System.Timers.Timer

    ''' <summary>
    ''' Elapsed fires on a pool thread, so rather than touching txtProgress it calls ReportProgress,
    ''' which routes the update to BackgroundWorkerProgressChanged on the UI thread; after three
    ''' ticks the box shows 3, about fifteen seconds.
    ''' </summary>
    Private Sub doTimer(ByVal s As Object, ByVal e As Timers.ElapsedEventArgs)
        tcount += 1
        Form1.bw.ReportProgress(tcount)
    End Sub

    Public Sub BackgroundWorkerDone(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs)

        timer1.Enabled = False
        txtProgress.Visible = False
        btnClose.Enabled = True
        btnOK.Enabled = True
        ' A failed transform shows the exception text, and if that text mentions
        ' OutOfMemoryException a garbage collection is forced.
        If Not e.Error Is Nothing Then

            MessageBox.Show("Error: " & e.Error.Message)

            If e.Error.Message.ToLower.Contains("outofmemoryexception") Then
                GC.Collect()
            End If

        End If

        ' StartTransform never sets a result, so every run that ends without an error has e.Result
        ' Nothing and reports completion.
        If e.Error Is Nothing AndAlso e.Result Is Nothing Then
            MessageBox.Show("Transform completed.")
        End If

        If Not Form1.bw Is Nothing Then
            If Form1.bw.IsBusy = True Then
                Form1.bw.Dispose()
            End If
        End If

        btnClose.Enabled = True

    End Sub


    Private Sub StartTransform(ByVal s As Object, ByVal de As DoWorkEventArgs)

        ' The stylesheet is compiled without debug information before the input is opened, so a
        ' bad stylesheet fails before any file handle is taken.
        Dim xt As New XslCompiledTransform(False)

        xt.Load(xslFile)

        Dim xrs As New Xml.XmlReaderSettings
        ' DTDs in the input are allowed, but with no resolver none of their external resources are
        ' fetched; CloseInput makes xr.Close release the file.
        xrs.ProhibitDtd = False
        xrs.XmlResolver = Nothing
        xrs.CloseInput = True
        Dim xr As XmlReader = XmlReader.Create(inputXmlFile, xrs)
        ' The outer Finally closes the reader even if writer setup or the transform throws, and
        ' the inner one closes the writer first, so the output file is released before the input.
        Try

        Dim xwrs As New XmlWriterSettings
        xwrs.CloseOutput = True
        ' Auto conformance lets the writer accept either a full document or a fragment from the
        ' transform, as well as the comment added after it.
        xwrs.ConformanceLevel = ConformanceLevel.Auto
        ' CheckCharacters follows the stylesheet in both modes; only the settings below depend on
        ' registration.
        xwrs.CheckCharacters = xt.OutputSettings.CheckCharacters


        If Form1.IsRegistered Then
            xwrs.Encoding = xt.OutputSettings.Encoding
            xwrs.Indent = xt.OutputSettings.Indent
            xwrs.IndentChars = xt.OutputSettings.IndentChars
            xwrs.NewLineHandling = xt.OutputSettings.NewLineHandling
            xwrs.OmitXmlDeclaration = xt.OutputSettings.OmitXmlDeclaration
        Else
            ' Fixed trial settings: UTF-16 output, indenting with an empty indent string, every
            ' new line replaced by an empty string so the result has no line breaks, and no XML
            ' declaration.
            xwrs.Encoding = System.Text.Encoding.Unicode

            xwrs.Indent = True
            xwrs.IndentChars = ""

            xwrs.NewLineHandling = System.Xml.NewLineHandling.Replace
            xwrs.NewLineChars = ""

            xwrs.OmitXmlDeclaration = True

        End If

        Dim xwr As Xml.XmlWriter = Xml.XmlWriter.Create(outputFile, xwrs)
        Try

        xt.Transform(xr, xwr)

        ' For unregistered runs, a run of spaces and a comment holding Form1.trialComment and the
        ' product version are written after the transformed output and before the flush.
        If Form1.IsRegistered = False Then
            xwr.WriteWhitespace("                                        ")
            xwr.WriteComment(Form1.trialComment.Trim & " " & Application.ProductVersion)
        End If


        xwr.Flush()
        Finally
            xwr.Close()
        End Try
        Finally
            xr.Close()
        End Try

    End Sub

    Private Sub btnClose_Click(ByVal sender As Object, ByVal e As EventArgs)
        Me.Close()
    End Sub

    Private Sub btnXmlfile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Dim ofd As New OpenFileDialog
        ofd.Title = "Select XML File"
        ofd.FileName = "*.xml"
        ' The saved starting folder is used only when Form1's XML path names an existing file;
        ' otherwise the dialog picks its own folder.
        If File.Exists(Form1.xmlfile) Then
            ofd.InitialDirectory = initDir
        End If
        ofd.Filter = "xml files (*.xml)|*.xml|All files (*.*)|*.*"
        ofd.RestoreDirectory = True
        ofd.CheckFileExists = True
        If ofd.ShowDialog = Windows.Forms.DialogResult.OK Then
            txtXmlfile.Text = ofd.FileName
        End If


    End Sub

    Private Sub btnXslfile_Click(ByVal sender As Object, ByVal e As EventArgs)

        Dim ofd As New OpenFileDialog
        ofd.Title = "Select XSL File"
        ofd.FileName = "*.xsl"
        ' The XSL browser also starts in the XML file's folder, under the same existence check.
        If File.Exists(Form1.xmlfile) Then
            ofd.InitialDirectory = initDir
        End If
        ofd.Filter = "xsl files (*.xsl)|*.xsl|All files (*.*)|*.*"
        ofd.RestoreDirectory = True
        ofd.CheckFileExists = True
        If ofd.ShowDialog = Windows.Forms.DialogResult.OK Then
            txtXslfile.Text = ofd.FileName
        End If


    End Sub

    Private Sub btnOutputfile_Click(ByVal sender As Object, ByVal e As EventArgs)

        ' An open dialog is used for the output path with CheckFileExists turned off, so the name
        ' of a file that does not exist yet can be typed in.
        Dim ofd As New OpenFileDialog
        ofd.Title = "Select Output File"
        If File.Exists(Form1.xmlfile) Then
            ofd.InitialDirectory = initDir
        End If
        ofd.Filter = "All files (*.*)|*.*"
        ofd.RestoreDirectory = True
        ofd.CheckFileExists = False
        If ofd.ShowDialog = Windows.Forms.DialogResult.OK Then
            txtOutputfile.Text = ofd.FileName
        End If


    End Sub
End Class
