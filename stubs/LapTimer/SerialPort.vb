' Stand-in for System.IO.Ports.SerialPort (Mono's cannot open a pseudo-terminal and never raises
' DataReceived, and this machine has no serial port). It holds only the members the lap timer
' calls. The port "COMn" is a TCP connection to the decoder stand-in (stubs/Decoder) on
' 127.0.0.1, port PRACTICE_DECODER_PORT (default 54321) + n - 1.
Imports System.ComponentModel
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Namespace System.IO.Ports

    Public Class SerialDataReceivedEventArgs
        Inherits EventArgs
    End Class

    Public Delegate Sub SerialDataReceivedEventHandler(ByVal sender As Object, ByVal e As SerialDataReceivedEventArgs)

    Public Class SerialPort
        Inherits Component

        Public Event DataReceived As SerialDataReceivedEventHandler

        Public Property PortName As String = "COM1"
        Public Property ReadTimeout As Integer = -1
        ''' <summary>
        ''' Only stored here, so the RTS line is never changed as it is by the library.
        ''' </summary>
        Public Property RtsEnable As Boolean
        Public Property NewLine As String = vbLf

        Private mClient As TcpClient
        Private mStream As Stream
        Private ReadOnly mLines As New Queue(Of String)
        Private ReadOnly mBuffer As New StringBuilder

        Public Sub New(ByVal container As IContainer)
            container.Add(Me)
        End Sub

        ''' <summary>
        ''' Always returns these four names whatever the machine has, while the library lists the
        ''' ports that are actually present.
        ''' </summary>
        Public Shared Function GetPortNames() As String()
            Return {"COM1", "COM2", "COM3", "COM4"}
        End Function

        Public ReadOnly Property IsOpen As Boolean
            Get
                Return mClient IsNot Nothing
            End Get
        End Property

        Private Function TcpPort() As Integer
            Dim basePort As Integer = 54321
            Dim setting As String = Environment.GetEnvironmentVariable("PRACTICE_DECODER_PORT")
            If Not String.IsNullOrEmpty(setting) Then basePort = CInt(setting)
            Dim number As Integer
            If Not PortName.StartsWith("COM") OrElse Not Integer.TryParse(PortName.Substring(3), number) Then
                Throw New IOException("No such port: " & PortName)
            End If
            Return basePort + number - 1
        End Function

        Public Sub Open()
            If IsOpen Then Throw New InvalidOperationException("The port is already open.")
            Dim client As New TcpClient()
            Try
                client.Connect("127.0.0.1", TcpPort())
            Catch ex As SocketException
                client.Close()
                Throw New IOException("The port " & PortName & " does not answer.", ex)
            End Try
            mClient = client
            mStream = client.GetStream()
            SyncLock mLines
                mLines.Clear()
                mBuffer.Clear()
            End SyncLock
            Dim reader As New Thread(AddressOf ReadLoop)
            reader.IsBackground = True
            reader.Start(mStream)
        End Sub

        Public Sub Close()
            If mClient Is Nothing Then Return
            mClient.Close()
            mClient = Nothing
            mStream = Nothing
        End Sub

        Public Sub WriteLine(ByVal text As String)
            If mStream Is Nothing Then Throw New InvalidOperationException("The port is closed.")
            Dim data() As Byte = Encoding.GetEncoding(28591).GetBytes(text & NewLine)
            mStream.Write(data, 0, data.Length)
        End Sub

        Public Function ReadLine() As String
            If mStream Is Nothing Then Throw New InvalidOperationException("The port is closed.")
            Dim deadline As DateTime = DateTime.Now.AddMilliseconds(If(ReadTimeout < 0, Integer.MaxValue, ReadTimeout))
            SyncLock mLines
                While mLines.Count = 0
                    Dim wait As Integer = CInt(Math.Min((deadline - DateTime.Now).TotalMilliseconds, Integer.MaxValue))
                    If wait <= 0 OrElse Not Monitor.Wait(mLines, wait) Then
                        If mLines.Count = 0 Then Throw New TimeoutException("The operation has timed out.")
                    End If
                End While
                Return mLines.Dequeue()
            End SyncLock
        End Function

        ' Reads the connection, splits it into lines at NewLine and raises DataReceived once a line.
        Private Sub ReadLoop(ByVal state As Object)
            Dim stream As Stream = CType(state, Stream)
            Dim data(4095) As Byte
            Try
                Do
                    Dim count As Integer = stream.Read(data, 0, data.Length)
                    If count <= 0 Then Exit Do
                    Dim arrived As Integer = 0
                    SyncLock mLines
                        mBuffer.Append(Encoding.GetEncoding(28591).GetString(data, 0, count))
                        Dim index As Integer = mBuffer.ToString().IndexOf(NewLine)
                        While index >= 0
                            mLines.Enqueue(mBuffer.ToString(0, index))
                            mBuffer.Remove(0, index + NewLine.Length)
                            arrived += 1
                            index = mBuffer.ToString().IndexOf(NewLine)
                        End While
                        Monitor.PulseAll(mLines)
                    End SyncLock
                    For i As Integer = 1 To arrived
                        RaiseEvent DataReceived(Me, New SerialDataReceivedEventArgs())
                    Next
                Loop
            Catch ex As IOException
            Catch ex As ObjectDisposedException
            End Try
        End Sub
    End Class
End Namespace
