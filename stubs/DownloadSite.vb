' Stand-in for the toolbar's download site: serves the files of a folder under their names over HTTPS
' until stopped, and answers 404 for a file the folder lacks. It is reached as the program's proxy:
' it answers the CONNECT itself, then speaks TLS with the given certificate (a .pfx with its key).
' Start: mono DownloadSite.exe FOLDER PORT CERTIFICATE.pfx
Module DownloadSite

    Sub Main(ByVal args As String())
        Dim certificate As New X509Certificate2(args(2), "")
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(1)))
        listener.Start()
        Console.WriteLine("Serving " & args(0) & " on port " & args(1))

        Do
            Using client As TcpClient = listener.AcceptTcpClient(), tunnel As New SslStream(client.GetStream())
                Try
                    ' the CONNECT names the site's host, so any host is served; a plain HTTP request is not
                    If Not ReadRequest(client.GetStream()).StartsWith("CONNECT ") Then Throw New IOException("the site speaks HTTPS only")
                    WriteText(client.GetStream(), "HTTP/1.1 200 Connection established" & vbCrLf & vbCrLf)
                    tunnel.AuthenticateAsServer(certificate)

                    Dim fileName As String = Path.Combine(args(0), Uri.UnescapeDataString(ReadRequest(tunnel).Split(" "c)(1).TrimStart("/"c)))
                    If File.Exists(fileName) Then
                        Dim bytes As Byte() = File.ReadAllBytes(fileName)
                        WriteText(tunnel, "HTTP/1.1 200 OK" & vbCrLf & "Content-Length: " & bytes.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
                        tunnel.Write(bytes, 0, bytes.Length)
                    Else
                        WriteText(tunnel, "HTTP/1.1 404 Not Found" & vbCrLf & "Content-Length: 0" & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
                    End If
                Catch ex As Exception
                    Console.WriteLine(ex.Message)
                End Try
            End Using
        Loop
    End Sub

    ' reads a request's head byte by byte, so that nothing after it is taken from the stream, and returns its first line
    Private Function ReadRequest(ByVal stream As Stream) As String
        Dim head As String = String.Empty
        Do Until head.EndsWith(vbCrLf & vbCrLf)
            Dim value As Integer = stream.ReadByte()
            If value < 0 Then Throw New IOException("connection closed in a request")
            head &= ChrW(value)
        Loop
        ReadRequest = head.Substring(0, head.IndexOf(vbCrLf))
    End Function

    Private Sub WriteText(ByVal stream As Stream, ByVal text As String)
        Dim bytes As Byte() = Encoding.ASCII.GetBytes(text)
        stream.Write(bytes, 0, bytes.Length)
    End Sub

End Module
