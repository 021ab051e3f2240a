' Stand-in for the lap timer's web servers (licence registration, status posts, start-up and ad
' messages, lap mail, lap upload), which cannot be reached from here. It is an HTTP proxy target:
' start the lap timer with http_proxy=http://127.0.0.1:<port> and every request reaches it,
' whatever host it names. It answers by path:
'   HEAD any path                      200 (the server is reachable)
'   /practice/pg_status.php, /lapD/recive.php, /lapD/reciveD.php, /lapD/reciveH.php
'                                      the post's fields, one line a post, in <dir>/posts/<name>.log
'   /practice/lap_mail.php             the mail (to, from, subject, text) in <dir>/mail/; "OK"
'                                      when "to" is not empty, else "NG"
'   /practice/message-startup.php, /practice/message-ad.php
'                                      the text of <dir>/message-startup.txt, <dir>/message-ad.txt
'   /service/practice1.php             licence registration: always refused with 1 (wrong pass code)
' Usage: mono WebServer.exe [--port 8080] [--dir folder]
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Module WebServer
    Private Folder As String = "."
    Private MailCount As Integer

    Function Main(ByVal args() As String) As Integer
        Dim port As Integer = 8080
        For i As Integer = 0 To args.Length - 2 Step 2
            Select Case args(i)
                Case "--port" : port = CInt(args(i + 1))
                Case "--dir" : Folder = args(i + 1)
            End Select
        Next
        Directory.CreateDirectory(Path.Combine(Folder, "posts"))
        Directory.CreateDirectory(Path.Combine(Folder, "mail"))
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("web server stand-in on 127.0.0.1:" & port & ", folder " & Path.GetFullPath(Folder))
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim worker As New Thread(Sub() Serve(client))
            worker.IsBackground = True
            worker.Start()
        Loop
    End Function

    Private Function ReadLine(ByVal stream As Stream) As String
        Dim bytes As New List(Of Byte)
        Do
            Dim b As Integer = stream.ReadByte()
            If b < 0 Or b = 10 Then Exit Do
            If b <> 13 Then bytes.Add(CByte(b))
        Loop
        Return Encoding.UTF8.GetString(bytes.ToArray())
    End Function

    Private Sub Serve(ByVal client As TcpClient)
        Using client
            Dim stream As NetworkStream = client.GetStream()
            Dim request() As String = ReadLine(stream).Split(" "c)
            If request.Length < 2 Then Return
            Dim length As Integer = 0
            Do
                Dim header As String = ReadLine(stream)
                If header = "" Then Exit Do
                ' Only a Content-Length header sizes the body in this stub, so a body sent with
                ' chunked transfer encoding is left unread and parsed as empty, unlike an HTTP/1.1
                ' server, which must accept chunked bodies.
                If header.ToLowerInvariant().StartsWith("content-length:") Then length = CInt(header.Substring(15).Trim())
            Loop
            Dim body(length - 1) As Byte
            Dim read As Integer = 0
            While read < length
                Dim n As Integer = stream.Read(body, read, length - read)
                If n <= 0 Then Exit While
                read += n
            End While
            Dim pathPart As String = request(1)
            If pathPart.Contains("://") Then pathPart = New Uri(pathPart).AbsolutePath
            Dim status As String = "200 OK"
            Dim reply As String = ""
            ' A HEAD request gets 200 and a Content-Length of 0 here whatever the path, even one
            ' that GET answers with 404, unlike an HTTP server, which answers HEAD with the same
            ' status and headers as GET.
            If request(0) <> "HEAD" Then
                reply = Answer(pathPart, Form(Encoding.UTF8.GetString(body, 0, read)), status)
            End If
            Console.WriteLine(request(0) & " " & pathPart & " -> " & status)
            Dim content() As Byte = Encoding.UTF8.GetBytes(reply)
            Dim head() As Byte = Encoding.ASCII.GetBytes("HTTP/1.1 " & status & vbCrLf & "Content-Type: text/plain; charset=utf-8" & vbCrLf &
                                                       "Content-Length: " & content.Length & vbCrLf & "Connection: close" & vbCrLf & "Proxy-Connection: close" & vbCrLf & vbCrLf)
            stream.Write(head, 0, head.Length)
            If request(0) <> "HEAD" Then stream.Write(content, 0, content.Length)
        End Using
    End Sub

    ''' <summary>The fields of an application/x-www-form-urlencoded body, in their order.</summary>
    Private Function Form(ByVal body As String) As List(Of KeyValuePair(Of String, String))
        Dim fields As New List(Of KeyValuePair(Of String, String))
        For Each pair As String In body.Split("&"c)
            If pair = "" Then Continue For
            Dim at As Integer = pair.IndexOf("="c)
            Dim name As String = If(at < 0, pair, pair.Substring(0, at))
            Dim value As String = If(at < 0, "", pair.Substring(at + 1))
            fields.Add(New KeyValuePair(Of String, String)(Uri.UnescapeDataString(name.Replace("+", " ")), Uri.UnescapeDataString(value.Replace("+", " "))))
        Next
        Return fields
    End Function

    Private Function Field(ByVal fields As List(Of KeyValuePair(Of String, String)), ByVal name As String) As String
        Return fields.Where(Function(f) f.Key = name).Select(Function(f) f.Value).FirstOrDefault()
    End Function

    Private ReadOnly Gate As New Object

    Private Function Answer(ByVal pathPart As String, ByVal fields As List(Of KeyValuePair(Of String, String)), ByRef status As String) As String
        SyncLock Gate
            Select Case pathPart
                Case "/practice/pg_status.php", "/lapD/recive.php", "/lapD/reciveD.php", "/lapD/reciveH.php", "/service/practice1.php"
                    File.AppendAllText(Path.Combine(Folder, "posts", Path.GetFileNameWithoutExtension(pathPart) & ".log"),
                                       String.Join(vbTab, fields.Select(Function(f) f.Key & "=" & f.Value.Replace(vbCr, " ").Replace(vbLf, " "))) & vbLf)
                    Return If(pathPart = "/service/practice1.php", "1", "OK")
                Case "/practice/lap_mail.php"
                    Dim sendTo As String = If(Field(fields, "to"), "")
                    MailCount += 1
                    File.WriteAllText(Path.Combine(Folder, "mail", DateTime.Now.ToString("yyyyMMdd-HHmmss") & "-" & MailCount & ".txt"),
                                      "To: " & sendTo & vbLf & "From: " & Field(fields, "from") & vbLf & "Subject: " & Field(fields, "mail_subject") & vbLf & vbLf & Field(fields, "mail_text"))
                    Return If(sendTo = "", "NG", "OK")
                Case "/practice/message-startup.php", "/practice/message-ad.php"
                    Dim file As String = Path.Combine(Folder, Path.GetFileNameWithoutExtension(pathPart) & ".txt")
                    Return If(IO.File.Exists(file), IO.File.ReadAllText(file).Trim(), "")
                Case Else
                    status = "404 Not Found"
                    Return ""
            End Select
        End SyncLock
    End Function
End Module
