' Runs the license registration dialog. On OK the key is decrypted with Misc.DecryptKey, its last
' ten characters are scored by Misc.CheckSum, and only a score equal to one of Form1's two
' license-type constants is accepted and copied into Form1's shared fields. An accepted key then
' gets a marker value under HKEY_LOCAL_MACHINE\SOFTWARE and is posted to the license server named
' in the app settings. The first line of the reply decides whether Form1 saves and reloads its
' settings. Whenever the click does not end with DialogResult.OK, the Finally block deletes the
' marker again.
Imports System.Windows.Forms
Imports System.Security
Imports System.Security.Cryptography
Imports System.Security.Permissions
Imports System.Net
Imports System.Web

Imports System.Threading
Imports System.Management
Imports System.IO
Imports System.Text

Public Class RegForm


    Public Sub New()
        InitializeComponent()
    End Sub

    Dim _regCodeEncoded As String = String.Empty

    ''' <summary>
    ''' These are fields so that the Finally block in btnOK_Click can close whichever of them were
    ''' created.
    ''' </summary>
    Private request As HttpWebRequest
    Private sr As StreamReader
    Private response As HttpWebResponse


    Private Sub RegForm_Load(sender As Object, e As EventArgs)
        Me.CenterToScreen()
        Me.Text = "TalteNex License Registration [required for each new version installed]"
        txtMsg.Text = "Enter your license key for verification."
        txtMsg.Text &= System.Environment.NewLine &
            "You should be an administrator with elevated rights to ensure write access to Windows Registry."
        ' A failure while reading the current Windows identity is ignored, so the form still
        ' opens, only without the warning.
        Try
            Dim wi As System.Security.Principal.WindowsIdentity = System.Security.Principal.WindowsIdentity.GetCurrent()
            Dim wp As System.Security.Principal.WindowsPrincipal = New System.Security.Principal.WindowsPrincipal(wi)
            If Not wp.IsInRole(System.Security.Principal.WindowsBuiltInRole.Administrator) Then
                txtMsg.Text &= System.Environment.NewLine & System.Environment.NewLine &
                     "WARNING: if you do  not have elevated administrator rights, you may be the only user that can run this program in licensed mode."
            End If
        Catch
        End Try
        ' With these set, a click first sets the form's DialogResult to the button's value and
        ' then runs the Click handler, so btnOK_Click's own assignments override it.
        btnOK.DialogResult = DialogResult.OK
        btnCancel.DialogResult = DialogResult.Cancel

    End Sub

    Private Sub RegForm_Shown(sender As Object, e As EventArgs)
        txtRegCode.Focus()
    End Sub
    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As EventArgs)
        Me.Close()
    End Sub


    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As EventArgs)

        Dim util As New Misc

        Dim keyOK As Boolean = False
        ' A blank key closes the dialog as Cancel without a message.
        Dim regCode As String = txtRegCode.Text.Trim()
        Dim regCodeDecoded = String.Empty
        If String.IsNullOrEmpty(regCode) Then
            Me.DialogResult = DialogResult.Cancel
            Me.Close()
            Exit Sub
        End If
        Try

            regCodeDecoded = util.DecryptKey(regCode)

        Catch ex As System.Exception
            ' Whatever DecryptKey throws (bad Base64, no passphrase) leaves the key invalid.
        End Try




        If regCodeDecoded <> String.Empty Then
            Try
                ' Only the last ten characters are scored. A decoded text shorter than ten, such
                ' as the one-character result of a failed decryption, makes Substring throw, and
                ' the Catch leaves the key invalid.
                regCodeDecoded = regCodeDecoded.Substring(regCodeDecoded.Length - 10)
                Dim licType As Integer = 0
                If regCodeDecoded <> String.Empty Then
                    licType = util.CheckSum(regCodeDecoded)
                    ' Form1's key and type are set as soon as the checksum matches, so they stay
                    ' set even if a later step cancels.
                    If licType = Form1.ZSINGLEUSER Or licType = Form1.ZSERVER Then
                        keyOK = True
                        Form1.registrationKey = regCode
                        Form1.licenseType = licType
                    End If
                End If
            Catch
            End Try
        End If


        If Not keyOK Then
            MessageBox.Show("Key is not valid.", "", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Me.DialogResult = DialogResult.Cancel
            ' A refused key goes no further: nothing is saved or sent.
            Exit Sub
        End If

        ' The user may go on despite an unwritable configuration folder; answering No cancels
        ' before anything is written.
        If Not Form1.HasWritableCU() Then
            Dim ans As DialogResult = MessageBox.Show("Unable to write to configuration file located in folder " &
                                                     Form1.commonAppFolder & "\Garnolor" &
                      System.Environment.NewLine & "which may require administrator rights. The program may not be able complete your registration. Continue?", _
                      "TalteNex", MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
            If ans = System.Windows.Forms.DialogResult.No Then
                Me.DialogResult = DialogResult.Cancel
                Exit Sub
            End If

        End If

        ' A server license saves its settings and sets OK before the server is contacted, so a
        ' later network failure keeps the settings and the registry marker.
        If Form1.licenseType = Form1.ZSERVER Then
            Me.DialogResult = DialogResult.OK
            Form1.Save_CU_License_Settings()
            Form1.Load_CU_License_Settings()
            Form1.UpdateCU()

        End If

        If keyOK Then

            Dim key As Microsoft.Win32.RegistryKey = Nothing
            Dim baseKey As Microsoft.Win32.RegistryKey = Nothing
            Dim subKey As Microsoft.Win32.RegistryKey = Nothing

            Try
                ' Writing under LocalMachine needs elevated rights. Any failure, including a
                ' missing SOFTWARE key, lands in the Catch and cancels.
                key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE", True)
                baseKey = key.CreateSubKey("Garnolor")
                subKey = baseKey.CreateSubKey("Taltenex")
                subKey.SetValue("Key", "licensekey")
            Catch
                MessageBox.Show("Unable to create registry key. You must have Registry write permission to register the license. Try running this program as administrator.")
                Me.DialogResult = DialogResult.Cancel
                Exit Sub
            End Try
            Thread.Sleep(200)
            ' The value is read back to confirm the write, so subKey is never Nothing past this
            ' check, which the Finally block relies on.
            If subKey Is Nothing OrElse subKey.GetValue("Key").ToString <> "licensekey" Then
                MessageBox.Show("Unable to create registry value. You must have Registry write permission to register the license. Try running this program as administrator.")
                Me.DialogResult = DialogResult.Cancel
                Exit Sub
            End If


            ' Only the SOFTWARE key is closed here; subKey stays open because the Finally block
            ' may delete the marker through it.
            If Not (key Is Nothing) Then
                key.Close()
            End If


            Me.Cursor = Cursors.WaitCursor

            Try
                Try


                    Dim webAddr As String = String.Empty

                    ' The licence server is a setting (appSettings "LicenseServer" in App.config).
                    webAddr = System.Configuration.ConfigurationManager.AppSettings("LicenseServer")
                    ' A missing LicenseServer setting or a non-HTTP address throws here or on the
                    ' next line, and the general Catch reports it.
                    request = TryCast(WebRequest.Create(webAddr), HttpWebRequest)
                    request.Method = "POST"
                    Dim encoding As New System.Text.UTF8Encoding()

                    ' Only the key is URL-encoded. The markers after it are appended with no
                    ' separators, so a server-license body is REGCODE= and the encoded key, then
                    ' ZSERVER, VERSION and the product version, PRODUCTXMLMax, and XFUSED with the
                    ' XFeaturesItems text.
                    Dim szData As String = "REGCODE=" & HttpUtility.UrlEncode(regCode, encoding)

                    If Form1.licenseType = Form1.ZSERVER Then
                        szData &= "ZSERVER"
                    End If

                    szData &= "VERSION" & Application.ProductVersion

                    szData &= "PRODUCTXMLMax"
                    Form1.getInstances()
                    szData &= "XFUSED" & Form1.XFeaturesItems()

                    Dim data As Byte() = encoding.GetBytes(szData)

                    request.ContentType = "application/x-www-form-urlencoded"
                    request.ContentLength = data.Length
                    ' The 20-second timeout applies to both GetRequestStream and GetResponse.
                    request.Timeout = 20000
                    Dim newStream As Stream = request.GetRequestStream()
                    newStream.Write(data, 0, data.Length)
                    newStream.Close()
                    Thread.Sleep(1000)

                    ' ProcessResponse rethrows its failures as a plain Exception, so they reach
                    ' the general Catch, not the WebException one.
                    response = ProcessResponse(request)

                    Dim responseStream As Stream = response.GetResponseStream()
                    sr = New StreamReader(responseStream)
                    Dim status As String = sr.ReadToEnd()

                    ' A server license stops without reading the status. DialogResult is already
                    ' OK, so the marker is kept, and the Finally block still runs after Exit Sub.
                    If Form1.licenseType = Form1.ZSERVER Then
                        Me.Close()
                        Exit Sub
                    End If
                    ' Only the text before the first carriage return counts as the status.
                    If status.Contains(vbCr) Then
                        status = status.Substring(0, status.IndexOf(vbCr))
                    End If
                    ' A status starting with OK registers only if Form1 can save its settings;
                    ' otherwise the result is Cancel and the Finally block removes the marker.
                    If status.StartsWith("OK") Then
                        If Form1.Save_CU_License_Settings() Then
                            Form1.Load_CU_License_Settings()
                            Form1.UpdateCU()
                            Me.DialogResult = DialogResult.OK
                            Form1.IsRegistered = True
                        Else
                            MessageBox.Show("Unable to write to configuration file in folder: " & Form1.commonAppFolder, "Registration failed")
                            Me.DialogResult = DialogResult.Cancel
                        End If
                    ElseIf status <> "OK" Then
                        Me.DialogResult = DialogResult.Cancel
                        If status.Contains("one time") Then
                            Form1.IsRegistered = True
                        End If
                        MessageBox.Show(status, "Registration failed")
                    End If
                Catch ex As System.Net.WebException
                    ' This catch sees WebExceptions from GetRequestStream and from
                    ' ProcessResponse's own throw. A server license keeps the OK set earlier, with
                    ' no message.
                    If Form1.licenseType <> Form1.ZSERVER Then
                        Me.DialogResult = DialogResult.Cancel
                        MessageBox.Show("Please check that your internet connection is working. Try running this program as administrator.", "Registration failed")
                    End If
                Catch ex As System.Exception
                    MessageBox.Show("Unable to authorize license via our web server. Try running this program as administrator. Please report to the vendor if unable to resolve: support@vendor.example" & System.Environment.NewLine & ex.Message)
                    ' Only a single-user license cancels here; any other type ends as OK and keeps
                    ' the marker.
                    If Form1.licenseType = Form1.ZSINGLEUSER Then
                        Me.DialogResult = DialogResult.Cancel
                    Else
                        Me.DialogResult = DialogResult.OK
                    End If

                End Try

            Finally
                ' Any path through here without OK removes the marker written above, so a failed
                ' registration leaves no registry value.
                If Me.DialogResult <> DialogResult.OK Then
                    subKey.DeleteValue("Key")
                End If
                If sr IsNot Nothing Then
                    sr.Close()
                End If
                If response IsNot Nothing Then
                    response.Close()
                End If
                ' Setting key to Nothing only drops the reference; the key itself was closed after
                ' the write.
                If Not (key Is Nothing) Then
                    key = Nothing
                End If
            End Try

        End If
        Me.Close()


        ' The early exit for a server license skips this line and leaves the wait cursor set.
        Me.Cursor = Cursors.Default

    End Sub


    ''' <summary>
    ''' Calls GetResponse up to three times on the same request and stops once the response URI
    ''' equals the request address. Any exception is rethrown at once as a plain System.Exception
    ''' carrying only the message, so the caller loses the WebException type. If every attempt
    ''' returns a different URI, the last response is still returned. The WebException with an empty
    ''' message is thrown only when no HttpWebResponse was obtained.
    ''' </summary>
    Private Function ProcessResponse(request As HttpWebRequest) As HttpWebResponse
        Dim retval As HttpWebResponse = Nothing
        Dim errorText As String = String.Empty
        For attempt As Integer = 1 To 3
            Try
                retval = TryCast(request.GetResponse(), HttpWebResponse)

                If retval IsNot Nothing AndAlso retval.ResponseUri.AbsoluteUri = request.Address.AbsoluteUri Then
                    Exit For
                End If
            Catch mainEx As System.Exception
                Throw New System.Exception(mainEx.Message)
            End Try

        Next
        If retval Is Nothing Then
            Throw New System.Net.WebException(errorText)
        Else
            Return retval
        End If

    End Function

End Class
