' Shows the stored error trace in a dialog, lets the user copy it to the clipboard, and can post
' it to a server. Load fills the text box from Form1.errorTrace and raises Form1.errorReportsSent,
' so the count grows each time the dialog opens, whether or not anything is sent. Send joins the
' trace, Form1.errorPrivateString and the product version into one URL-encoded form field and
' writes it as the request body. It then reads the reply through GetResponseWithRetries. Any
' exception is caught without action, and the form closes either way.
Imports System.Windows.Forms
Imports System.Net
Imports System.IO
Imports System.Web

Partial Public Class ErrorReport
    Inherits System.Windows.Forms.Form
    Private err As String = String.Empty

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub CopyNow(ByVal sender As System.Object, _
                            ByVal e As System.EventArgs) Handles btnCopy.Click
        Windows.Forms.Clipboard.SetText(txtError.Text, _
                Windows.Forms.TextDataFormat.Text)
    End Sub

    Private Sub Errorform_Load(ByVal sender As System.Object, _
                    ByVal e As System.EventArgs) Handles MyBase.Load
        Me.CenterToParent()
        txtError.Text = Form1.errorTrace
        txtError.SelectionStart = 0
        txtError.SelectionLength = 0
        lblPrivacy.Text = Constants.Privacy
        ' Counting happens here rather than in Send, so opening the dialog uses up one of the
        ' allowed reports.
        Form1.errorReportsSent += 1
    End Sub
    Private Sub Send_Click(ByVal sender As System.Object, _
                    ByVal e As System.EventArgs) Handles btnSend.Click
        ' The first three loads bring the count to 1, 2 and 3, which pass; from the fourth load on
        ' the count exceeds 3, and Send closes without posting.
        If (Form1.errorReportsSent > 3) Then
            Me.Close()
            Exit Sub
        End If

        Dim request As System.Net.HttpWebRequest = Nothing
        Dim response As System.IO.StreamReader = Nothing
        Dim webResponse As System.Net.HttpWebResponse = Nothing

        Dim serverPath As String = String.Empty
        serverPath = Constants.ExcepMail
        Try
            request = TryCast(System.Net.WebRequest.Create(serverPath), System.Net.HttpWebRequest)

            request.Method = Constants.HttpMethod
            Dim encoding As New System.Text.UTF8Encoding
            ' The whole payload is one encoded value after the parameter prefix, so its line
            ' breaks travel as escapes and cannot split the field.
            Dim strDataToBeSubmitted As String = Constants.ErrorReportParam & _
                    Web.HttpUtility.UrlEncode(txtError.Text & Environment.NewLine & _
                            Form1.errorPrivateString & Environment.NewLine & Me.ProductVersion)
            Dim baDataToBeSubmitted As Byte() = encoding.GetBytes(strDataToBeSubmitted)

            request.ContentType = Constants.ContentType

            ' This is the UTF-8 byte count rather than the string length, because one character
            ' may take several bytes.
            request.ContentLength = baDataToBeSubmitted.Length
            ' Timeout is in milliseconds, so this allows 20 seconds.
            request.Timeout = 20000

            Dim rStream As Stream = request.GetRequestStream()
            rStream.Write(baDataToBeSubmitted, 0, baDataToBeSubmitted.Length)
            rStream.Close()

            System.Threading.Thread.Sleep(1000)

            webResponse = GetResponseWithRetries(request)
            Dim responseStream As Stream
            responseStream = webResponse.GetResponseStream()
            response = New System.IO.StreamReader(responseStream)
            err = response.ReadToEnd()

        Catch ex As Exception

        Finally
            ' Closing in Finally releases the connection even when reading the reply throws.
            If response IsNot Nothing Then response.Close()
            If webResponse IsNot Nothing Then webResponse.Close()
        End Try
        Me.Close()
    End Sub
    Private Function GetResponseWithRetries(ByVal request As System.Net.HttpWebRequest) As System.Net.HttpWebResponse
        Dim response As System.Net.HttpWebResponse = Nothing
        Dim errMessage As String = String.Empty

        ' This makes up to three GetResponse calls and stops early when the reply's final URI
        ' equals the request address. Any exception is rethrown at once as a plain Exception
        ' carrying only its message, so a call is repeated only when a reply arrives from a
        ' different URI.
        For loops As Integer = 1 To 3
            Try
                response = CType(request.GetResponse(), System.Net.HttpWebResponse)
                If response IsNot Nothing AndAlso _
                        response.ResponseUri.AbsoluteUri = request.Address.AbsoluteUri Then
                    Exit For
                End If
            Catch ex As Exception
                Throw New System.Exception(ex.Message)
            End Try
        Next
        If response Is Nothing Then
            Throw New System.Net.WebException(errMessage)
        End If

        Return response
    End Function

    Private Sub Close_Click(ByVal sender As System.Object, _
                    ByVal e As System.EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub
End Class
