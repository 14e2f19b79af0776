' Starts the application: reads an optional first argument, then runs Form1 with visual styles and
' a handler for unhandled UI-thread exceptions, and shows any configuration error in a message
' box.
Imports System.IO

Friend Module Program

    ''' <summary>
    ''' The main entry point for the application.
    ''' </summary>
    <STAThread()> _
    Sub Main(ByVal args As String())


        Try
            If args.Length > 0 Then
                ' "/D" in any case sets the trial flag; any other first argument becomes the XML
                ' path only if that file exists.
                If args(0).ToUpper = "/D" Then
                    Form1.extendTrial = True
                Else

                    Dim temp As String = args(0)
                    If File.Exists(temp) Then
                        Form1.xmlfile = temp
                    End If

                End If
            End If
            Application.EnableVisualStyles()
            Application.SetCompatibleTextRenderingDefault(False)

            AddHandler Application.ThreadException, AddressOf Form1.UnhandledThreadExceptionHandler
            Application.Run(New Form1())
        Catch ex As System.Configuration.ConfigurationException
            MessageBox.Show(ex.Message)
            Application.Exit()
        End Try
    End Sub

End Module
