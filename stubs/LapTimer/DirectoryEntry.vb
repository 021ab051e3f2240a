' Stand-in for the Windows account directory behind System.DirectoryServices.DirectoryEntry
' ("WinNT://domain/user"), which Mono cannot reach. It answers only "objectSid": a binary SID
' S-1-5-21-a-b-c-rid made stable for this machine (from /etc/machine-id, else the host name) and
' the account named in the path, so each local account keeps its own SID across runs.
Imports System.Security.Cryptography

Namespace System.DirectoryServices

    Public Class DirectoryEntry
        Implements IDisposable

        Public ReadOnly Property Properties As New Dictionary(Of String, Object())

        Public Sub New(ByVal path As String)
            Dim parts() As String = path.Replace("WinNT://", "").Split("/"c)
            Dim machine As String = Environment.MachineName
            If IO.File.Exists("/etc/machine-id") Then machine = IO.File.ReadAllText("/etc/machine-id").Trim()
            Dim machineHash() As Byte = Hash(machine & "/" & parts(0))
            Dim rid As UInteger = 1000UI + BitConverter.ToUInt32(Hash(parts(parts.Length - 1)), 0) Mod 100000UI
            Dim sid As New List(Of Byte) From {1, 5, 0, 0, 0, 0, 0, 5}
            sid.AddRange(BitConverter.GetBytes(21UI))
            For i As Integer = 0 To 2
                sid.AddRange(BitConverter.GetBytes(BitConverter.ToUInt32(machineHash, i * 4)))
            Next
            sid.AddRange(BitConverter.GetBytes(rid))
            Properties("objectSid") = New Object() {sid.ToArray()}
        End Sub

        Private Shared Function Hash(ByVal text As String) As Byte()
            Using sha As SHA256 = SHA256.Create()
                Return sha.ComputeHash(Global.System.Text.Encoding.UTF8.GetBytes(text))
            End Using
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace
