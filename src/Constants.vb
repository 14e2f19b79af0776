''' <summary>
''' Texts and settings of the error report form (ErrorReport.vb). This class in the root namespace
''' is found before Microsoft.VisualBasic.Constants. The report goes to a receiver on this machine.
''' </summary>
Friend NotInheritable Class Constants

    Private Sub New()
    End Sub

    Friend Const Privacy As String = "The report holds the error message and where in the program it happened. " & _
        "It holds no document content and no personal data, and it is sent only when you click Send."
    Friend Const ExcepMail As String = "http://127.0.0.1:8642/errorreport"
    Friend Const HttpMethod As String = "POST"
    Friend Const ContentType As String = "application/x-www-form-urlencoded"
    ' Form field of the report; the URL-encoded report text follows it.
    Friend Const ErrorReportParam As String = "report="

End Class
