' Stand-in licence server for local tests: it refuses every key and never activates anything.
''' <summary>
''' Listens on http://127.0.0.1:PORT/ (PORT is the first argument) and answers POST /activate.php
''' and /verify.php in the JSON shape LicenseServerService reads, always with ok false and code
''' "rejected", whatever is sent. Runs until the process is stopped.
''' </summary>
Public Module LicenseServer
    Private Const RefusalJson As String =
        "{""ok"":false,""code"":""rejected"",""message"":""License Key bị từ chối: máy chủ thay thế từ chối mọi key. / The key is refused: this stand-in server refuses every key."",""customer_name"":"""",""license_id"":"""",""expiry_date"":""""}"

    Public Function Main(args As String()) As Integer
        Dim port As Integer
        If args.Length < 1 OrElse Not Integer.TryParse(args(0), port) OrElse port < 1 OrElse port > 65535 Then
            Console.Error.WriteLine("usage: mono LicenseServer.exe PORT")
            Return 2
        End If

        Dim prefix = "http://127.0.0.1:" & port.ToString() & "/"
        Using listener As New HttpListener()
            listener.Prefixes.Add(prefix)
            listener.Start()
            Console.WriteLine("Stand-in licence server (refuses every key) listening on " & prefix)
            While True
                Dim context = listener.GetContext()
                Try
                    Answer(context)
                Catch ex As Exception
                    Console.Error.WriteLine(ex.Message)
                End Try
            End While
        End Using
        Return 0
    End Function

    Private Sub Answer(context As HttpListenerContext)
        Dim request = context.Request
        ' The body is read and dropped: the answer never depends on it.
        Using reader As New StreamReader(request.InputStream, Encoding.UTF8)
            reader.ReadToEnd()
        End Using

        Dim route = request.Url.AbsolutePath.ToLowerInvariant()
        Dim status = 200
        Dim body = RefusalJson
        If route <> "/activate.php" AndAlso route <> "/verify.php" Then
            status = 404
            body = "{""ok"":false,""code"":""not_found"",""message"":""Not found.""}"
        ElseIf Not String.Equals(request.HttpMethod, "POST", StringComparison.OrdinalIgnoreCase) Then
            status = 405
            body = "{""ok"":false,""code"":""method_not_allowed"",""message"":""POST only.""}"
        End If
        Console.WriteLine(request.HttpMethod & " " & route & " -> " & status.ToString())

        Dim bytes = Encoding.UTF8.GetBytes(body)
        Dim response = context.Response
        response.StatusCode = status
        response.ContentType = "application/json; charset=utf-8"
        response.ContentLength64 = bytes.Length
        response.OutputStream.Write(bytes, 0, bytes.Length)
        response.Close()
    End Sub
End Module
