' Stand-in for Google Drive and Google's token service, for runs and tests on this machine. It
' listens on http://127.0.0.1:8765/ (the token_uri of GoogleDriveKey.json beside it, a throwaway
' key made for it), answers any signed assertion with an access token, and takes resumable
' uploads, storing each file under the name that its metadata gives in the folder named on the
' command line: DriveStandIn.exe <folder>
Module Program
    Sub Main(args As String())
        Dim names As New Dictionary(Of String, String)
        Dim listener As New HttpListener
        listener.Prefixes.Add("http://127.0.0.1:8765/")
        listener.Start()
        Console.WriteLine("Drive stand-in listening on http://127.0.0.1:8765/")
        Do
            Dim context = listener.GetContext()
            Dim request = context.Request, response = context.Response
            Dim body = request.InputStream
            If request.Headers("Content-Encoding") = "gzip" Then body = New IO.Compression.GZipStream(body, IO.Compression.CompressionMode.Decompress)
            Dim answer = ""
            If request.Url.AbsolutePath = "/token" Then
                answer = "{""access_token"":""stand-in"",""token_type"":""Bearer"",""expires_in"":3600}"
            ElseIf request.HttpMethod = "POST" Then
                ' A new upload session: its id in the Location address leads the PUTs to the name.
                Dim id = (names.Count + 1).ToString
                names(id) = Regex.Unescape(Regex.Match(New IO.StreamReader(body).ReadToEnd(), """name"":""((?:[^""\\]|\\.)*)""").Groups(1).Value)
                response.AddHeader("Location", "http://127.0.0.1:8765" & request.Url.AbsolutePath & "?uploadType=resumable&upload_id=" & id)
            ElseIf request.HttpMethod = "PUT" Then
                ' Content-Range "bytes first-last/total": a chunk short of the total asks for the next.
                Dim id = request.QueryString("upload_id")
                Dim range = Regex.Match(request.Headers("Content-Range") & "", "(\d+)-(\d+)/(\d+)")
                Using file As New IO.FileStream(IO.Path.Combine(args(0), names(id)), If(range.Groups(1).Value = "0", IO.FileMode.Create, IO.FileMode.Append))
                    body.CopyTo(file)
                End Using
                If range.Success AndAlso CLng(range.Groups(2).Value) + 1 < CLng(range.Groups(3).Value) Then
                    response.StatusCode = 308
                    response.AddHeader("Range", "bytes=0-" & range.Groups(2).Value)
                Else
                    answer = "{""id"":""" & id & """}"
                    Console.WriteLine("Stored " & names(id))
                End If
            End If
            Dim bytes = Text.Encoding.UTF8.GetBytes(answer)
            response.ContentType = "application/json"
            response.OutputStream.Write(bytes, 0, bytes.Length)
            response.Close()
        Loop
    End Sub
End Module
