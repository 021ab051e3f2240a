' Speaks queued lap times by turning each one into two WAV clips, joining them in memory and
' playing them, and can also play pass and start cues. A 10 ms timer stops itself on each tick and
' starts a background worker. The worker plays every entry queued so far, and its completion
' handler starts the timer again, so at most one worker runs at a time. SetSoundQ fills the shared
' SoundList, and the worker empties it under the same lock.
Imports System.IO
Imports System.IO.BinaryReader
Imports System.IO.BinaryWriter
Namespace Practice
Module Sound
    Class TimeSound
        ''' <summary>
        ''' One player serves every cue. PlayPassSound plays asynchronously, while the lap and start
        ''' sounds block the worker until they finish.
        ''' </summary>
        Private PlayerPass As New System.Media.SoundPlayer
        Private SoundList As New List(Of String)
        Private WithEvents PlayTimer As New Timer
        Private WithEvents BWPlaySound As New System.ComponentModel.BackgroundWorker
        ''' <summary>
        ''' Holds a placeholder until a play method copies the timeReadLang setting into it, which
        ''' selects the wave subfolder.
        ''' </summary>
        Private Lang As String = "0"

        'コンストラクタで初期化
        Public Sub New()
            PlayTimer.Interval = 10 '実行間隔(ミリ秒)
        End Sub
        Public Sub SoundStart()
            PlayTimer.Start()
        End Sub
        Public Sub soundStop()
            PlayTimer.Stop()
        End Sub

        Private Sub Timer_Tick(sender As System.Object, e As System.EventArgs) Handles PlayTimer.Tick
            Try
                ' Stopping the timer first keeps later ticks from calling RunWorkerAsync while the
                ' worker is still busy. Otherwise that call would throw.
                PlayTimer.Stop()
                BWPlaySound.RunWorkerAsync(0)
            Catch ex As Exception
                ' Appends a line in ASCII to Exception.log in the working directory.
                My.Computer.FileSystem.WriteAllText("Exception.log", "Timer_Tick " & vbCrLf, True, System.Text.Encoding.ASCII)
            End Try
        End Sub
        Public Sub SetSoundQ(pSoundString As String)
            SyncLock SoundList
                ' Entries are added only while the count is at most 5, so the queue holds at most
                ' six. With six already queued, a new lap time is dropped.
                If SoundList.Count > 5 Then
                Else
                    SoundList.Add(pSoundString)
                End If
            End SyncLock
        End Sub
        Public Sub PlayPassSound()
            Dim filePas As String = "wave/pass.wav"
            ' File.Existsメソッドでpathファイルが存在するか調べる
            If System.IO.File.Exists(filePas) Then
                ' Clearing Stream makes Load read SoundLocation instead of a stream left by an
                ' earlier lap sound.
                PlayerPass.Stream = Nothing
                PlayerPass.SoundLocation = filePas
                PlayerPass.Load()
                PlayerPass.Play()
            Else
                Exit Sub
            End If
        End Sub
        Public Sub PlayStartSound()
            Lang = My.Settings.timeReadLang.ToString
            Dim filePas As String = "wave/" & Lang & "/start.wav"
            ' File.Existsメソッドでpathファイルが存在するか調べる
            If System.IO.File.Exists(filePas) Then
                PlayerPass.Stream = Nothing
                PlayerPass.SoundLocation = filePas
                PlayerPass.Load()
                PlayerPass.PlaySync()
            End If
        End Sub

        Private Sub PlaySound(pLapTime As String)
            Lang = My.Settings.timeReadLang.ToString
            ' The value "0.000" plays the start cue instead of a lap time.
            If pLapTime = "0.000" Then
                PlayStartSound()
            Else
                ' Keeps the last digit of the whole seconds and the first digit after the point.
                ' For "12.345" the clips are jihou_2byou_01.wav and num003_01.wav.
                Dim digit As String = pLapTime.Split(".")(0).Substring(Len(pLapTime.Split(".")(0)) - 1, 1)
                Dim file1 As String = "wave/" & Lang & "/jihou_" & CInt(digit).ToString("0") & "byou_01.wav"
                Dim digit2 As String = pLapTime.Split(".")(1).Substring(0, 1)
                Dim file2 As String = "wave/" & Lang & "/num" & CInt(digit2).ToString("000") & "_01.wav"
                If System.IO.File.Exists(file1) And System.IO.File.Exists(file2) Then

                    ' The whole first file is copied into ms, which becomes the output. Only the
                    ' second file's samples are appended to it.
                    Dim fsIn As New FileStream(file1, FileMode.Open, FileAccess.Read)
                    Dim fsIn2 As New FileStream(file2, FileMode.Open, FileAccess.Read)
                    'Streamオブジェクト作成
                    Dim ms As New MemoryStream

                    'ファイルをすべて読み込む
                    fsIn.CopyTo(ms)



                    'Readerオブジェクト作成
                    Dim br As New BinaryReader(fsIn)
                    Dim br2 As New BinaryReader(fsIn2)


                    'ここからfirst
                    fsIn.Position = 16

                    ' Offset 16 holds the fmt chunk size. The data chunk's size field then sits at
                    ' 24 + waveSize, and its samples start 4 bytes later.
                    Dim waveSize As Integer = br.ReadInt32

                    fsIn.Position = 24 + waveSize

                    Dim DataSize As Integer = br.ReadInt32

                    ' ここまでfirst


                    'ここからsecond

                    fsIn2.Position = 16

                    Dim waveSize2 As Integer = br2.ReadInt32

                    fsIn2.Position = 24 + waveSize2

                    Dim DataSize2 As Integer = br2.ReadInt32

                    ' Moves fsIn2 to the start of the second clip's samples.
                    fsIn2.Position = 24 + waveSize2 + 4

                    ' ここまでsecond

                    ms.Position = 24 + waveSize + 4 + DataSize

                    ' Bytes are written at ms.Position, which was set to the end of the first
                    ' clip's data, so the second clip's samples follow directly.
                    For i As Integer = 0 To DataSize2 - 1

                        ms.WriteByte(fsIn2.ReadByte())

                    Next

                    Dim bw As BinaryWriter = New BinaryWriter(ms)

                    Dim wholeSize As Integer = CInt(ms.Length)
                    bw.Seek(4, SeekOrigin.Begin)

                    ' The RIFF size excludes the 8-byte RIFF header. With waveSize 16 and clips of
                    ' 1000 and 800 data bytes, the length is 1844, and 1836 is written here.
                    bw.Write(wholeSize - 8)

                    Dim iDataSizeNew As Integer = DataSize + DataSize2

                    bw.Seek(24 + waveSize, SeekOrigin.Begin)

                    ' Sets the data chunk size to the combined sample count, 1800 in the example
                    ' above.
                    bw.Write(iDataSizeNew)

                    ms.Position = 0
                    PlayerPass.Stream = ms
                    PlayerPass.Load()

                    ' PlaySync blocks until playback ends, so the streams can be disposed right
                    ' after it.
                    PlayerPass.PlaySync()
                    fsIn.Dispose()
                    fsIn2.Dispose()
                    ms.Dispose()
                    br.Dispose()
                    br2.Dispose()
                    bw.Dispose()

                End If
            End If
        End Sub

        Private Sub BWPlaySound_DoWork(ByVal sender As Object,
            ByVal e As System.ComponentModel.DoWorkEventArgs) _
            Handles BWPlaySound.DoWork

            'BackgroundWorkerオブジェクトを取得
            Dim bw As System.ComponentModel.BackgroundWorker =
        CType(sender, System.ComponentModel.BackgroundWorker)

            'パラメータを取得
            Dim arg As Integer = CInt(Fix(e.Argument))

            '時間のかかる処理を開始
            e.Result = Me.TimeConsumingOperation(bw, arg)

            'キャンセルされたか調べる
            If bw.CancellationPending Then
                'キャンセルされていればCancelをTrueに
                e.Cancel = True
            End If
        End Sub

        Private Sub BWPlaySound_RunWorkerCompleted(ByVal sender As Object,
                ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) _
            Handles BWPlaySound.RunWorkerCompleted

            If e.Cancelled Then
                '何もしない
            ElseIf e.Error IsNot Nothing Then
                '何もしない
            Else
            End If
            ' The timer restarts after success, cancellation or error alike, so polling never
            ' stops for good.
            PlayTimer.Start()
        End Sub

        Private Function TimeConsumingOperation(
            ByVal bw As System.ComponentModel.BackgroundWorker,
            ByVal sleepPeriod As Integer) As Integer
            Dim iCount As Integer = 0
            While bw.CancellationPending = False
                Dim BrioutR As Boolean = False

                ' The count is read once, so entries added during playback wait for the next timer
                ' cycle.
                Dim listCount As Integer = SoundList.Count
                For i As Integer = 0 To listCount - 1
                    ' The entry is removed even when its clips cannot be played.
                    Try
                        ' Each pass plays index 0 and the Finally block then removes it. An
                        ' exception still removes the entry, then ends the worker, and its
                        ' completion handler restarts the timer.
                        PlaySound(SoundList(0))
                    Finally
                        SyncLock SoundList
                            SoundList.RemoveAt(0)
                        End SyncLock
                    End Try
                Next
                ' Returns how many entries this pass handled.
                iCount = listCount
                Exit While

            End While

            'ループしていた場合はカウントを返す

            Return iCount
        End Function

    End Class
End Module
End Namespace
