Imports System.Runtime.InteropServices
Imports System.IO

Public Partial Class Intro
    Inherits Form
	''' <summary>
	''' Closes the intro on its own five seconds after load unless the user closes it first.
	''' </summary>
	Private testIntervalTimer As System.Windows.Forms.Timer = New System.Windows.Forms.Timer()
	Private html As String = String.Empty

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub Intro_Load(ByVal sender As Object, ByVal e As EventArgs)


        testIntervalTimer.Enabled = True
        testIntervalTimer.Interval = 5000 ' five seconds
        AddHandler testIntervalTimer.Tick, AddressOf testIntervalTimer_Tick
		Try
            ' The embedded image is written to disk so the HTML can point at it by file path; if
            ' writing fails, the page just shows no background.
            Using strm As New FileStream(Form1.LocalAppDataFolder & "\backimage.jpeg", FileMode.Create, FileAccess.ReadWrite)
                My.Resources.hugewave.Save(strm, Imaging.ImageFormat.Jpeg)
            End Using
		Catch

		End Try
        Me.CenterToScreen()
        ' Load runs before Shown, so the file-size line below uses MAXFILESIZE as it was before
        ' Intro_Shown changes it.
        html = "<html><body style='background: url(" & Form1.LocalAppDataFolder & "\backimage.jpeg); " & _
        "background-size:auto; background-repeat:no-repeat' >" & _
        "<h1 style='color:Navy; text-align:center; font-size:x-large'>Welcome To The TalteNex Trial</h1>"
        html = html + "<div style='margin-top:5%; margin-left:5%; font-size:small'> "
        If Not Form1.IsTrialOver Then
            html = html & "This is a " & Form1.maxTrialDays.ToString & " day trial version of TalteNex. It is for evaluation use only. <br /><br />"
        Else
            html = html & Form1.maxTrialDays.ToString & " day trial period has expired. Your purchase will be greatly appreciated.</div>"

        End If
        If Form1.IsTrialOver AndAlso Form1.IsTrialOver Then
            html = html & "<div style='font-size:x-small; margin-left:5%;'>"
            ' Sizes of a million or more show in MB, otherwise in Kb, with integer division:
            ' 100000000 gives "100 MB" and 500000 gives "500 Kb".
            html = html & "<br /><br />Files larger than " & _
                String.Format((If(Form1.MAXFILESIZE >= 1000000, "{0:N0} MB", "{0:N0} Kb")), (If(Form1.MAXFILESIZE >= 1000000, Form1.MAXFILESIZE \ 1000000, Form1.MAXFILESIZE \ 1000))) & " cannot be opened <br /> (no size limit in licensed version).<br /><br />"
        End If
        html = html & "  </div></body></html>"
        webBrowser1.DocumentText = html
        ' A browser with no engine (Mono) has no Document; DocumentText is all it gets.
        If webBrowser1.Document IsNot Nothing Then
        ' Rewriting through the Document replaces the page and allows the back color to be set.
        webBrowser1.Document.OpenNew(True)
        webBrowser1.Document.Write(html)
        webBrowser1.Document.BackColor = Color.Gainsboro
        End If
    End Sub

    Private Sub testIntervalTimer_Tick(ByVal sender As Object, ByVal e As EventArgs)
        ' The timer is stopped first so no further tick fires while the file is deleted and the
        ' form closes.
        testIntervalTimer.Stop()
        testIntervalTimer.Enabled = False
        Try
            If System.IO.File.Exists(Form1.LocalAppDataFolder & "\backimage.jpeg") Then
                System.IO.File.Delete(Form1.LocalAppDataFolder & "\backimage.jpeg")
            End If
        Catch
        End Try
		' Abort marks a timed close; a user close ends as Ignore through Intro_FormClosing.
		Me.DialogResult = System.Windows.Forms.DialogResult.Abort
        Me.Close()
    End Sub

    Private Sub Intro_Shown(ByVal sender As Object, ByVal e As EventArgs)
        Me.BringToFront()
        ' These edition names cap openable files at 100000000 bytes and mark the copy
        ' unregistered.
        If Form1.WindowsVersion.ToLower().Contains("starter") OrElse Form1.WindowsVersion.ToLower().Contains("basic") OrElse Form1.WindowsVersion.ToLower().Contains("home single") Then
            Form1.IsRegistered = False
            Form1.MAXFILESIZE = 100000000
        Else
            ' A matching running process also sets isSandBoxed with the same cap.
            If CheckOtherSBProcesses() Then
                Form1.MAXFILESIZE = 100000000
                Form1.isSandBoxed = True
                Form1.IsRegistered = False
            Else
                Form1.MAXFILESIZE = 500000000000
                Form1.IsRegistered = True
            End If
        End If
    End Sub

    Private Sub Intro_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs)
        ' Closing a modal form with the title-bar close button gives Cancel; mapping it to Ignore
        ' lets the caller tell a user close from the timer's Abort.
        If Me.DialogResult = System.Windows.Forms.DialogResult.Cancel Then
            Me.DialogResult = System.Windows.Forms.DialogResult.Ignore
        End If
    End Sub

    Private Function CheckOtherSBProcesses() As Boolean
        ' Server and enterprise editions skip the process scan entirely.
        If Form1.WindowsVersion.ToLower().Contains("server") OrElse Form1.WindowsVersion.ToLower().Contains("enterprise") Then
            Return False
        End If

        Dim result As Boolean = False
        Dim procName As String = String.Empty
        Try

            ' Names are lowercased and compared against a fixed prefix list; the first hit ends
            ' the loop, and an exception while enumerating returns whatever was found so far.
            For Each p As System.Diagnostics.Process In System.Diagnostics.Process.GetProcesses()
                procName = p.ProcessName.ToLower()

				If procName.StartsWith("sbiectrl") OrElse procName.StartsWith("sbiesvc") OrElse procName.StartsWith("toolwiz") OrElse procName.StartsWith("cmdagent") OrElse procName.StartsWith("vmware") OrElse procName.StartsWith("vbox") OrElse procName.StartsWith("defender daemon") OrElse procName.StartsWith("vboxservice") OrElse procName.StartsWith("qemu") OrElse procName.StartsWith("virtualbox") OrElse procName.StartsWith("vmwp") Then
					result = True
                    Exit For

                End If
            Next p

        Catch
        End Try
        Return result
    End Function
End Class
