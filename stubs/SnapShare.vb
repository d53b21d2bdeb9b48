' Stand-in for the site's server (www.snapshare.example), not the site itself: Form1 reaches it through
' the proxy setting (http_proxy=http://127.0.0.1:PORT). Start it with: mono SnapShare.exe PORT [LIMIT]
' GET /ver.upd serves the file ver.upd of the folder it was started in; POST /up.php stores the JPEG
' sent as the part "file", up to LIMIT bytes, and answers "OK-<link>" or "ERROR-<reason>";
' GET of a stored name serves that image.
Module SnapShare
    Private folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName

    Sub Main(ByVal args() As String)
        Dim site As String = "http://127.0.0.1:" & args(0) & "/"
        Dim limit As Integer = If(args.Length > 1, CInt(args(1)), 1048576)
        Dim listener As New HttpListener
        listener.Prefixes.Add("http://*:" & args(0) & "/")
        listener.Start()
        Console.WriteLine("Listening on " & site)
        Do
            Dim context As HttpListenerContext = listener.GetContext()
            Dim name As String = Path.GetFileName(context.Request.Url.AbsolutePath)
            Dim reply As Byte() = Nothing
            If name = "up.php" Then
                reply = Text.Encoding.ASCII.GetBytes(Upload(context.Request, site, limit))
            ElseIf name = "ver.upd" AndAlso File.Exists(name) Then
                reply = File.ReadAllBytes(name)
            ElseIf name <> "" AndAlso File.Exists(Path.Combine(folder, name)) Then
                context.Response.ContentType = "image/jpeg"
                reply = File.ReadAllBytes(Path.Combine(folder, name))
            Else
                context.Response.StatusCode = 404
            End If
            If reply IsNot Nothing Then context.Response.OutputStream.Write(reply, 0, reply.Length)
            context.Response.Close()
        Loop
    End Sub

    Private Function Upload(ByVal request As HttpListenerRequest, ByVal site As String, ByVal limit As Integer) As String
        ' Latin-1 keeps each byte as one character
        Dim latin As Text.Encoding = Text.Encoding.GetEncoding(28591)
        Dim body As String = New StreamReader(request.InputStream, latin).ReadToEnd()
        Dim boundary As String = "--" & (request.ContentType & "").Split({"boundary="}, StringSplitOptions.None).Last().Trim(""""c)
        For Each part As String In body.Split({boundary}, StringSplitOptions.None)
            Dim headerEnd As Integer = part.IndexOf(vbCrLf & vbCrLf)
            If headerEnd > 0 AndAlso part.Substring(0, headerEnd).Contains("name=""file""") Then
                Dim image As Byte() = latin.GetBytes(part.Substring(headerEnd + 4, part.Length - headerEnd - 6))
                If image.Length > limit Then Return "ERROR-The image is over the " & limit & "-byte limit"
                If image.Length < 3 OrElse image(0) <> &HFF OrElse image(1) <> &HD8 OrElse image(2) <> &HFF Then Return "ERROR-The file is not a JPEG image"
                Dim stored As String = Guid.NewGuid().ToString() & ".jpg"
                File.WriteAllBytes(Path.Combine(folder, stored), image)
                Return "OK-" & site & stored
            End If
        Next
        Return "ERROR-No file was sent"
    End Function
End Module
