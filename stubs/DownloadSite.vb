' Stand-in for the toolbar's download site: serves the files of a folder under their names
' until stopped, and answers 404 for a file the folder lacks.
' Start: mono DownloadSite.exe FOLDER PORT
Module DownloadSite

    Sub Main(ByVal args As String())
        Dim listener As New HttpListener()
        ' requests sent through http_proxy name the site's host, so any host is served
        listener.Prefixes.Add("http://*:" & args(1) & "/")
        listener.Start()
        Console.WriteLine("Serving " & args(0) & " on port " & args(1))

        Do
            Dim context As HttpListenerContext = listener.GetContext()
            Dim fileName As String = Path.Combine(args(0), Uri.UnescapeDataString(context.Request.Url.AbsolutePath.TrimStart("/"c)))

            If File.Exists(fileName) Then
                Dim bytes As Byte() = File.ReadAllBytes(fileName)
                context.Response.ContentLength64 = bytes.Length
                context.Response.OutputStream.Write(bytes, 0, bytes.Length)
            Else
                context.Response.StatusCode = 404
            End If
            context.Response.Close()
        Loop
    End Sub

End Module
