' Shows a timed trial notice. On load it writes an embedded image to the local app-data folder if
' the file is absent, then builds an HTML page around it with the given message. A timer then
' deletes the image and closes the form with DialogResult.Abort. The folder, sandbox flag, trial
' length and registration flag all come from Form1.
Imports System.IO
Imports System.Environment
Imports System.Windows.Forms

Partial Public Class FormNag
    Inherits System.Windows.Forms.Form

    Private message As String = String.Empty
    Private nagTimer As New Timer
    ''' <summary>
    ''' This is the delay in seconds before the form closes itself; 4 applies unless Load replaces
    ''' it.
    ''' </summary>
    Private timRand As Integer = 4

    Public Sub New(ByVal _message As String)
        InitializeComponent()
        message = _message
    End Sub

    Private Sub NagForm_Load(ByVal sender As System.Object, _
                             ByVal e As System.EventArgs) Handles MyBase.Load

        Dim fileStream As System.IO.FileStream
        If (Not System.IO.File.Exists(Form1.LocalAppDataFolder & "\backimage.jpeg")) Then
            fileStream = New FileStream(Form1.LocalAppDataFolder & "\backimage.jpeg", FileMode.Create, FileAccess.ReadWrite)
            My.Resources.hugewave.Save(fileStream, System.Drawing.Imaging.ImageFormat.Jpeg)
            fileStream.Close()
        End If

        If (Form1.isSandBoxed = True) Then
            ' Integer division keeps the tens digit of the current second. For example, second 47
            ' gives 4 × 3 = 12, and seconds 0–9 give 0, which is raised to 3. The delay therefore
            ' ranges from 3 to 15 seconds.
            timRand = (System.DateTime.Now.Second \ 10) * 3
            If timRand < 3 Then
                timRand = 3
            End If
        End If

        nagTimer.Enabled = True
        ' The Interval is in milliseconds, so the default of 4 becomes 4000.
        nagTimer.Interval = timRand * 1000
        AddHandler nagTimer.Tick, AddressOf nagTimer_tick

        CenterToParent()

        ' The page loads the background image from its file path, so the file must still exist
        ' while the page is shown. It is removed only in the tick handler.
        Dim content As String = "<html><body style='background: url(" & Form1.LocalAppDataFolder & "\backimage.jpeg); background-size:100% 100%; background-repeat:no-repeat; margin:1%;'> <h1 style='color:Navy; text-align:center; font-size:x-large'>TalteNex Trial</h1>"

        content += "<div style='color:#333333; font-size:small; margin:20px;'>This is a " + Form1.maxTrialDays.ToString() + " day trial version of TalteNex. It is for evaluation use only. <br /><br />" + _
            message + _
        "</div>"
        If (Form1.IsRegistered = False) Then
            content += "<div style='margin:20px; font-size:small;text-align:center;color:navy'>Purchase today to unlock the full power.</div>"
        End If
        content += " </body></html>"

        webBrowser1.DocumentText = content
    End Sub
    Private Sub nagTimer_tick(ByVal sender As System.Object, _
                              ByVal e As System.EventArgs)
        ' Stopping first makes the handler run once rather than on every interval.
        nagTimer.Stop()
        nagTimer.Enabled = False

        ' A failed delete, for example while the browser still holds the file, is ignored so that
        ' the form still closes.
        Try
            If (File.Exists(Form1.LocalAppDataFolder & "\backimage.jpeg")) Then
                File.Delete(Form1.LocalAppDataFolder & "\backimage.jpeg")
            End If
        Catch

        End Try

        ' Abort tells the caller that the timer closed the form.
        Me.DialogResult = Windows.Forms.DialogResult.Abort
        Me.Close()
    End Sub
End Class
