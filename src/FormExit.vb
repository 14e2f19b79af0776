' Shows a closing notice for the trial. On load it centers over its parent and renders a small
' HTML page into the embedded browser, built as a string that includes the trial length from
' Form1.maxTrialDays. The other handlers pass a web or mail address to the shell, and the close
' handler pauses before it closes.
Imports System.Threading
Imports System.Xml.XPath
Imports System.Windows
Public Class FormExit
    Sub New()
        InitializeComponent()
    End Sub

    Private Sub FormExit_Load(ByVal sender As Object, ByVal e As System.EventArgs)
        CenterToParent()
        ' The day count is read from a shared value on Form1, so the page shows that value as it
        ' stands when the form loads.
        Dim msg As String = "Trial duration is " & Form1.maxTrialDays.ToString & " days"
        Dim s As String = "<html><body style='background-color:#DCDCDC; margin:5%;'> "
        s += "<h1 style='color:Navy; text-align:center'>Thanks For Trying TalteNex</h1>"
        s += "<div style='font-size:x-small; color:#333333; margine-top:5%'>" & msg & "</div>"
        s += "</body> </html>"
        WebBrowser1.DocumentText = s
    End Sub


    Private Sub BtnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Sleep runs on the UI thread, so the form stays frozen for two seconds before it closes.
        Threading.Thread.Sleep(2000)
        Me.Close()
    End Sub

    Private Sub btnBuy_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Process.Start with a web address opens it in the default browser, and the mailto form
        ' below starts the default mail client.
        System.Diagnostics.Process.Start("http://www.vendor.example/order.aspx")
    End Sub
    Private Sub linkEmail_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs)
        System.Diagnostics.Process.Start("mailto: support@vendor.example")
    End Sub
    Private Sub btnContact_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        System.Diagnostics.Process.Start("http://www.vendor.example/Trial-feedback.aspx")

    End Sub
End Class
