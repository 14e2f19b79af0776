' Stand-in for the two web servers TalteNex talks to, which this machine cannot reach: the error-report
' receiver (ErrorReport's Send, appSettings ErrorReportServer) and the licence server (RegForm,
' appSettings LicenseServer). It listens on 127.0.0.1 only. A report is kept as a file in the folder
' given as the first argument; the licence server always refuses.
'   mono StandInServer.exe <folder> [reportPort] [licencePort]
Imports System.IO
Imports System.Net
Imports System.Text

Module StandInServer

    Sub Main(args As String())
        Dim folder As String = If(args.Length > 0, args(0), Path.Combine(Path.GetTempPath(), "taltenex-standin"))
        Dim reportPort As String = If(args.Length > 1, args(1), "8642")
        Dim licencePort As String = If(args.Length > 2, args(2), "8391")
        Directory.CreateDirectory(folder)
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & reportPort & "/errorreport/")
        listener.Prefixes.Add("http://127.0.0.1:" & licencePort & "/register.aspx/")
        listener.Start()
        Console.WriteLine("listening; reports go to " & folder)
        Dim count As Integer = 0
        While True
            Dim context As HttpListenerContext = listener.GetContext()
            Dim body As String
            Using reader As New StreamReader(context.Request.InputStream, Encoding.UTF8)
                body = reader.ReadToEnd()
            End Using
            Dim answer As String
            If context.Request.Url.AbsolutePath.StartsWith("/errorreport") Then
                count += 1
                File.WriteAllText(Path.Combine(folder, "errorreport-" & count & ".txt"), Web.HttpUtility.UrlDecode(body))
                answer = "OK"
            Else
                answer = "The licence key was refused."
            End If
            Dim data As Byte() = Encoding.UTF8.GetBytes(answer)
            context.Response.ContentType = "text/plain"
            context.Response.ContentLength64 = data.Length
            context.Response.OutputStream.Write(data, 0, data.Length)
            context.Response.Close()
        End While
    End Sub

End Module
