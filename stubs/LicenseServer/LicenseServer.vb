' Stand-in for WorkTrace's licence server, for runs and tests on this machine: it answers
' api/register_device.php and api/check_license.php at the loopback address given as its argument,
' prints each request, and refuses every serial it is sent.
Module LicenseServer
    Sub Main(args As String())
        Dim listener As New HttpListener()
        listener.Prefixes.Add(args(0).TrimEnd("/"c) & "/")
        listener.Start()
        Console.WriteLine("Licence server stand-in listening on " & args(0))
        Do
            Dim context As HttpListenerContext = listener.GetContext()
            Dim path As String = context.Request.Url.AbsolutePath
            If context.Request.HttpMethod <> "POST" OrElse (path <> "/api/register_device.php" AndAlso path <> "/api/check_license.php") Then
                context.Response.StatusCode = 404
                context.Response.Close()
                Continue Do
            End If
            Dim body As String
            Using reader As New StreamReader(context.Request.InputStream, Encoding.UTF8)
                body = reader.ReadToEnd()
            End Using
            Dim request = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(body)
            Console.WriteLine("{0} serial={1} hwid={2} model={3}", path, request("serial_number"), request("hwid"), request("model"))
            Dim answer As String = JsonConvert.SerializeObject(New With {.success = False, .error = "Serial " & request("serial_number") & " is not licensed (the licence server stand-in refuses every serial)"})
            Dim bytes As Byte() = Encoding.UTF8.GetBytes(answer)
            context.Response.ContentType = "application/json"
            context.Response.OutputStream.Write(bytes, 0, bytes.Length)
            context.Response.Close()
        Loop
    End Sub
End Module
