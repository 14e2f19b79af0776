''' <summary>
''' Texts and settings of the error report form (ErrorReport.vb). This class in the root namespace
''' is found before Microsoft.VisualBasic.Constants.
''' </summary>
Friend NotInheritable Class Constants

    Private Sub New()
    End Sub

    Friend Const Privacy As String = "The report holds the error message and where in the program it happened. " & _
        "It holds no document content and no personal data, and it is sent only when you click Send."
    ' The error-report address is a setting (appSettings "ErrorReportServer" in App.config).
    Friend Shared ReadOnly ExcepMail As String = System.Configuration.ConfigurationManager.AppSettings("ErrorReportServer")
    Friend Const HttpMethod As String = "POST"
    Friend Const ContentType As String = "application/x-www-form-urlencoded"
    ' Form field of the report; the URL-encoded report text follows it.
    Friend Const ErrorReportParam As String = "report="

End Class
