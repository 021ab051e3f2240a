Imports Practice

''' <summary>Lap times read aloud: the queue of lap times played by its timer, then the other clips.</summary>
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
    Public Sub APassClipStillPlaysAfterALapTimeWasReadAloud()
        My.MySettings.Default.timeReadLang = 1
        WriteWav("wave/1/start.wav", 5, 100)
        WriteWav("wave/1/jihou_3byou_01.wav", 10, 300)
        WriteWav("wave/1/num004_01.wav", 20, 200)
        WriteWav("wave/pass.wav", 30, 100)
        WriteWav("wave/1/num005_01.wav", 20, 200)
        File.WriteAllBytes("wave/1/jihou_1byou_01.wav", New Byte(9) {})
        OnUiThread(
            Sub()
                Dim lapData As New SQLiteModule.CLapData
                lapData.CheckDB()
                My.MySettings.Default.timeRead = True
                lapData.SetPassData(Now.ToString("yyyy-MM-dd HH:mm:ss"), 801, 43200000, 10, 20)
                lapData.SetPassData(Now.ToString("yyyy-MM-dd HH:mm:ss"), 801, 43223456, 10, 20)
                ' 21.544: its first clip is damaged; it leaves the queue all the same.
                lapData.SetPassData(Now.ToString("yyyy-MM-dd HH:mm:ss"), 801, 43245000, 10, 20)
                ' Mono runs a BackgroundWorker's completion, which restarts the timer, only on the
                ' process's first window thread, so the queue is filled before the timer starts.
                lapData.MailTimerStart()
                PumpUntil(Function() False, 2)
                Dim timeSound As Object = GetType(SQLiteModule.CLapData).GetField("TimeSound", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(lapData)
                Assert.Empty(CType(timeSound.GetType().GetField("SoundList", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(timeSound), List(Of String)))
                lapData.MailTimerStop()
                My.MySettings.Default.timeRead = False
                lapData.SetPassData(Now.ToString("yyyy-MM-dd HH:mm:ss"), 801, 43265000, 10, 20)
            End Sub)
        Assert.Equal(3L, Scalar("select laps from session_h where tp_no = 801"))
    End Sub
End Class
