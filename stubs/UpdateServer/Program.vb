' Stand-in for the launcher's update server and for the internet: an HTTP proxy on this machine.
' Usage: UpdateServer.exe PORT FOLDER; point the launcher at it with http_proxy=http://127.0.0.1:PORT.
' GET http://HOST/PATH answers the file FOLDER/HOST/PATH (trailing slash dropped), else 404.
Module Program
    Sub Main(args As String())
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://*:" & args(0) & "/")
        listener.Start()
        Do
            Dim context As HttpListenerContext = listener.GetContext()
            Dim url As Uri = context.Request.Url
            Dim file As String = Path.Combine(args(1), url.Host & url.AbsolutePath.TrimEnd("/"c))
            If IO.File.Exists(file) Then
                Dim data As Byte() = IO.File.ReadAllBytes(file)
                context.Response.ContentLength64 = data.Length
                context.Response.OutputStream.Write(data, 0, data.Length)
            Else
                context.Response.StatusCode = 404
            End If
            context.Response.Close()
        Loop
    End Sub
End Module
