' Stands in for the licence server, which can't be had. Listens on 127.0.0.1 and answers every
' registration request (POST /reg/checklicense.asp) with the refusal "error|100"; it never registers.
' Usage: mono LicenseServer.exe [port]   (default 8443). Point the program at it with
' [Settings] LicenseServerURL=http://127.0.0.1:PORT/reg/checklicense.asp in Z-Wave.ini.
Module LicenseServer

    Sub Main(ByVal args As String())
        Dim port As Integer = 8443
        If args.Length > 0 Then port = Integer.Parse(args(0))
        Dim listener As New Net.HttpListener
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        Console.WriteLine("Licence server stand-in listening on http://127.0.0.1:" & port & "/reg/checklicense.asp")
        Do
            Dim ctx As Net.HttpListenerContext = listener.GetContext()
            Dim body As String
            Using r As New IO.StreamReader(ctx.Request.InputStream, Text.Encoding.UTF8)
                body = r.ReadToEnd()
            End Using
            Console.WriteLine(Now.ToString("s") & " " & ctx.Request.HttpMethod & " " & ctx.Request.RawUrl & " " & body & " -> error|100")
            Dim answer As Byte() = Text.Encoding.ASCII.GetBytes("error|100")
            ctx.Response.StatusCode = 200
            ctx.Response.ContentType = "text/plain"
            ctx.Response.ContentLength64 = answer.Length
            ctx.Response.OutputStream.Write(answer, 0, answer.Length)
            ctx.Response.Close()
        Loop
    End Sub

End Module
