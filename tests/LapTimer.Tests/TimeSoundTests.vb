Imports System.Reflection
Imports Practice

''' <summary>Lap times read aloud: the seconds clip and the tenths clip joined into one WAV.</summary>
Public Class TimeSoundTests
    Public Sub New()
        TestEnvironment.Init()
    End Sub

    Private Shared Sub WriteWav(ByVal path As String, ByVal sample As Byte, ByVal count As Integer)
        Directory.CreateDirectory(IO.Path.GetDirectoryName(path))
        Using w As New BinaryWriter(File.Create(path))
            w.Write("RIFF".ToCharArray()) : w.Write(36 + count) : w.Write("WAVEfmt ".ToCharArray())
            w.Write(16) : w.Write(CShort(1)) : w.Write(CShort(1)) : w.Write(8000) : w.Write(8000) : w.Write(CShort(1)) : w.Write(CShort(8))
            w.Write("data".ToCharArray()) : w.Write(count) : w.Write(Enumerable.Repeat(sample, count).ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub TheSecondsClipAndTheTenthsClipAreJoinedIntoOneWave()
        My.MySettings.Default.timeReadLang = 1
        WriteWav("wave/1/jihou_3byou_01.wav", 10, 300)
        WriteWav("wave/1/num004_01.wav", 20, 200)
        Dim sound As New Sound.TimeSound
        GetType(Sound.TimeSound).GetMethod("PlaySound", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(sound, {"23.456"})
        Dim player As Media.SoundPlayer = GetType(Sound.TimeSound).GetField("PlayerPass", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(sound)
        Dim wav() As Byte = CType(player.Stream, MemoryStream).ToArray()
        Assert.Equal(44 + 500, wav.Length)
        Assert.Equal(500, BitConverter.ToInt32(wav, 40))
        Assert.Equal(Enumerable.Repeat(CByte(10), 300).Concat(Enumerable.Repeat(CByte(20), 200)).ToArray(), wav.Skip(44).ToArray())
    End Sub
End Class
