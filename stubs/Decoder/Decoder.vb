' Stand-in for the lap timer's transponder decoder on the serial line (a device this machine does
' not have). It listens on 127.0.0.1 (the serial-port stand-in connects to it), answers the
' commands the lap timer sends and replays the passings and noise levels of an input file:
'   P <transponder> <time of day in seconds> <hits> <count>    a passing
'   N <noise level>                                            a noise level
' Lines starting with ';' are comments. The decoder's clock starts at the first passing's time and
' runs at --speed times real time; each passing is sent when the clock reaches it.
' Usage: mono Decoder.exe <input file> [--port 54321] [--id 1234] [--speed 1]
Imports System.Globalization
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Module Decoder
    Private ReadOnly Latin1 As Encoding = Encoding.GetEncoding(28591)
    Private ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture
    Private DecoderId As String = "1234"
    Private Speed As Double = 1
    Private Records As New List(Of String())

    Function Main(ByVal args() As String) As Integer
        If args.Length < 1 Then
            Console.Error.WriteLine("usage: Decoder.exe <input file> [--port N] [--id ID] [--speed X]")
            Return 2
        End If
        Dim port As Integer = 54321
        For i As Integer = 1 To args.Length - 2 Step 2
            Select Case args(i)
                Case "--port" : port = CInt(args(i + 1))
                Case "--id" : DecoderId = args(i + 1)
                Case "--speed" : Speed = Double.Parse(args(i + 1), Inv)
            End Select
        Next
        For Each line As String In File.ReadAllLines(args(0))
            Dim fields() As String = line.Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
            If fields.Length = 0 OrElse fields(0).StartsWith(";") Then Continue For
            If (fields(0) = "P" And fields.Length = 5) Or (fields(0) = "N" And fields.Length = 2) Then
                Records.Add(fields)
            Else
                Console.Error.WriteLine("skipped: " & line)
            End If
        Next
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("decoder " & DecoderId & " listening on 127.0.0.1:" & port)
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Console.WriteLine("connected")
            Dim session As New Session(client)
            session.Run()
            Console.WriteLine("disconnected")
        Loop
    End Function

    ''' <summary>One connection: commands in, replies and replayed records out.</summary>
    Private Class Session
        Private ReadOnly mClient As TcpClient
        Private ReadOnly mStream As NetworkStream
        Private ReadOnly mStarted As New ManualResetEvent(False)
        Private mStart As DateTime = DateTime.Now
        Private mBase As Double
        Private mSequence As Integer
        Private mClosed As Boolean

        Public Sub New(ByVal client As TcpClient)
            mClient = client
            mStream = client.GetStream()
            Dim first = Records.FirstOrDefault(Function(r) r(0) = "P")
            mBase = If(first Is Nothing, DateTime.Now.TimeOfDay.TotalSeconds, Double.Parse(first(2), Inv))
        End Sub

        ''' <summary>The decoder's time of day in seconds: still until the replay starts.</summary>
        Private Function Clock() As Double
            If Not mStarted.WaitOne(0) Then Return mBase
            Return mBase + (DateTime.Now - mStart).TotalSeconds * Speed
        End Function

        Private Sub Send(ByVal ParamArray fields() As String)
            Dim data() As Byte = Latin1.GetBytes(Chr(1) & String.Join(ControlChars.Tab, fields) & vbCrLf)
            SyncLock mStream
                If mClosed Then Return
                mStream.Write(data, 0, data.Length)
            End SyncLock
            Console.WriteLine("-> " & String.Join(" ", fields))
        End Sub

        Private Sub StartReplay()
            If mStarted.WaitOne(0) Then Return
            mStart = DateTime.Now
            mStarted.Set()
            Dim worker As New Thread(AddressOf Replay)
            worker.IsBackground = True
            worker.Start()
        End Sub

        Private Sub Replay()
            Try
                For Each record As String() In Records
                    If mClosed Then Return
                    mSequence += 1
                    If record(0) = "P" Then
                        Dim passTime As Double = Double.Parse(record(2), Inv)
                        While Clock() < passTime And Not mClosed
                            Thread.Sleep(CInt(Math.Max(1, Math.Min(200, (passTime - Clock()) * 1000 / Speed))))
                        End While
                        ' fields: type, decoder id, sequence, transponder, time, count, hits
                        Send("@", DecoderId, mSequence.ToString, record(1), passTime.ToString("0.000", Inv), record(4), record(3))
                    Else
                        Send("#", DecoderId, mSequence.ToString, record(1))
                    End If
                Next
            Catch ex As IOException
            End Try
        End Sub

        Public Sub Run()
            ' With no command in the first second (the lap timer's RC2 mode is off) the replay
            ' starts at once; otherwise after the reply to the version query (command 33), which
            ' ends the handshake.
            Dim timer As New Timer(Sub(state) If mSequence = 0 And Not mCommandSeen Then StartReplay(), Nothing, 1000, Timeout.Infinite)
            Dim line As New StringBuilder
            Dim data(1023) As Byte
            Try
                Do
                    Dim count As Integer = mStream.Read(data, 0, data.Length)
                    If count <= 0 Then Exit Do
                    line.Append(Latin1.GetString(data, 0, count))
                    Dim index As Integer = line.ToString().IndexOf(vbLf)
                    While index >= 0
                        Command(line.ToString(0, index).Trim(Chr(1), ControlChars.Cr))
                        line.Remove(0, index + 1)
                        index = line.ToString().IndexOf(vbLf)
                    End While
                Loop
            Catch ex As IOException
            End Try
            timer.Dispose()
            SyncLock mStream
                mClosed = True
            End SyncLock
            mClient.Close()
        End Sub

        Private mCommandSeen As Boolean

        Private Sub Command(ByVal text As String)
            mCommandSeen = True
            Console.WriteLine("<- " & text)
            If Not text.StartsWith("?") Then Return
            If text = "?00" Then
                Send("$", DecoderId, "0", "0")
                Return
            End If
            Dim fields() As String = text.Split(";"c, ControlChars.Tab)
            If fields.Length < 4 Then Return
            Select Case fields(3)
                Case "10"
                    Send("$", DecoderId, "0", "10", Clock().ToString("0.000", Inv))
                Case "33"
                    Send("$", DecoderId, "0", "33", "version 1.0")
                    StartReplay()
                Case Else
                    Send("$", DecoderId, "0", fields(3))
            End Select
        End Sub
    End Class
End Module
