Imports Practice
Imports Practice.SQLiteModule

''' <summary>The rules behind the passings: sessions, laps, best and NG laps, time-outs, lap edit, driver import, noise.</summary>
Public Class LapRulesTests
    ''' <summary>
    ''' Makes the shared working folder, where lap.db is opened, the current directory again.
    ''' </summary>
    Public Sub New()
        TestEnvironment.Init()
    End Sub

    ''' <summary>
    ''' Returns the transponder's newest session, the one with the highest session_id; Rows(0)
    ''' throws when the transponder has no session.
    ''' </summary>
    Private Shared Function SessionOf(ByVal tp As Integer) As DataRow
        Return QueryValues("select * from session_h where tp_no = @p0 order by session_id desc", tp).Rows(0)
    End Function

    <Fact>
    Public Sub TheBestLapsPlaceAndTheSessionTimeCountTheNGLap()
        ' The laps are 20000, 3000, 19000 and 21000 ms. The 3000 ms lap is under lapMin (5000) and
        ' NG, yet it is still numbered lap 2, so the best lap, 19000, is lap 3. The session time,
        ' 163000 − 100000 = 63000, includes the NG lap.
        Dim lapData As New CLapData
        For Each t As Integer In {100000, 120000, 123000, 142000, 163000}
            lapData.SetPassData("2026-12-15 10:00:00", 701, t, 10, 20)
        Next
        Dim session As DataRow = SessionOf(701)
        Assert.Equal(3L, session("best_lap_at"))
        Assert.Equal(63000L, session("session_time"))
    End Sub

    <Fact>
    Public Sub AGapLongerThanLapMaxClosesTheSessionAndStartsANewOne()
        ' A 20000 ms lap is followed by a gap of 290001 − 220000 = 70001 ms, which is above lapMax
        ' (60000), so the first session is closed and the new one starts with no laps.
        Dim lapData As New CLapData
        lapData.SetPassData("2026-12-15 10:00:00", 702, 200000, 10, 20)
        lapData.SetPassData("2026-12-15 10:00:20", 702, 220000, 10, 20)
        Dim first As DataRow = SessionOf(702)
        lapData.SetPassData("2026-12-15 10:01:31", 702, 290001, 10, 20)
        Dim second As DataRow = SessionOf(702)
        Assert.NotEqual(first("session_id"), second("session_id"))
        Assert.Equal(0L, QueryValues("select run_flg from session_h where session_id = @p0", first("session_id")).Rows(0)(0))
        Assert.Equal(0L, second("laps"))
        Assert.Equal(1L, second("run_flg"))
    End Sub

    <Fact>
    Public Sub ALapAcrossMidnightCountsTheTimeSinceThePreviousPass()
        ' 86390000 ms is 23:59:50, and the next passing reads 5000 ms after midnight, so the lap
        ' is 86400000 − 86390000 + 5000 = 15000 ms.
        Dim lapData As New CLapData
        lapData.SetPassData("2026-12-15 23:59:50", 703, 86390000, 10, 20)
        lapData.SetPassData("2026-12-16 00:00:05", 703, 5000, 10, 20)
        Assert.Equal(15000L, Scalar("select lap_time from session_d where tp_no = 703 and lap = 1"))
    End Sub

    <Fact>
    Public Sub TimeOutClosesOnlyTheSessionsIdleLongerThanLapMax()
        ' At 40085000, 704 has been idle for 65000 ms since 40020000, which is above lapMax
        ' (60000), while 705 has been idle for only 35000 ms since 40050000.
        Dim lapData As New CLapData
        lapData.SetPassData("2026-12-15 11:00:00", 704, 40000000, 10, 20)
        lapData.SetPassData("2026-12-15 11:00:20", 704, 40020000, 10, 20)
        lapData.SetPassData("2026-12-15 11:00:50", 705, 40050000, 10, 20)
        ' The count only has to be at least one, because sessions left running by other tests in
        ' the shared database may be closed too.
        Assert.True(lapData.ChkTimeOutAll(40085000) >= 1)
        Assert.Equal(0L, SessionOf(704)("run_flg"))
        Assert.Equal(1L, SessionOf(705)("run_flg"))
    End Sub

    <Fact>
    Public Sub DeletingALapRecountsTheSessionAndUndeletingRestoresIt()
        Dim lapData As New CLapData
        ' The laps are 20000, 18000 and 22000 ms, and lap 2 is the best at 18.0 s, so deleting it
        ' leaves 2 laps with lap 1's 20000 as the best.
        For Each t As Integer In {50000000, 50020000, 50038000, 50060000}
            lapData.SetPassData("2026-12-15 12:00:00", 706, t, 10, 20)
        Next
        Dim id As Integer = CInt(SessionOf(706)("session_id"))
        Dim edit As New LapEdit
        edit.getLapData(id, 2)
        Assert.Equal(18.0, edit.lapTime)
        edit.DeleteLap()
        Assert.Equal({2L, 20000L, 1L}, {SessionOf(706)("laps"), SessionOf(706)("best_lap"), SessionOf(706)("best_lap_at")})
        edit.UnDeleteLap()
        Assert.Equal({3L, 18000L, 2L}, {SessionOf(706)("laps"), SessionOf(706)("best_lap"), SessionOf(706)("best_lap_at")})
    End Sub

    <Fact>
    Public Sub ImportReadsTabSeparatedDriversAndKeepsAStoredMailAddress()
        Call New CLapData().CheckDB()
        ' Alice has a mail address and Bob has three fields; the line of only two fields must add
        ' no driver under 'line'.
        File.WriteAllText("drivers.txt", "Alice" & vbTab & "A" & vbTab & "801" & vbTab & "alice@example.org" & vbCrLf &
                                         "Bob" & vbTab & "B" & vbTab & "802" & vbCrLf &
                                         "short" & vbTab & "line" & vbCrLf)
        Dim info As New TPInfo
        Assert.True(info.Import("drivers.txt"))
        ' A second import renames 801 and leaves its mail field empty, and the stored address must
        ' be kept.
        File.WriteAllText("drivers.txt", "Alice Smith" & vbTab & "A" & vbTab & "801" & vbTab & vbCrLf)
        Assert.True(info.Import("drivers.txt"))
        info.getTPinfo("801")
        Assert.Equal({"Alice Smith", "A", "alice@example.org"}, {info.DriverName, info.ClassName, info.MailAddress})
        info.getTPinfo("802")
        Assert.Equal("Bob", info.DriverName)
        Assert.Equal(2L, Scalar("select count(*) from m_tp where tp_no in ('801', '802', 'line')"))
    End Sub

    <Fact>
    Public Sub NoiseStatisticsAreKeptAndSaved()
        ' From 2 and 3 the figures are last 3, min 2, max 3 and an average of 2.5 kept as the
        ' integer 2; Save writes these to noise.db with a count of 2.
        Dim noise As New CNoiseData
        noise.SetData(2)
        noise.SetData(3)
        Assert.Equal({3, 2, 3, 2}, {noise.DataLast, noise.DataMin, noise.DataMax, noise.DataAve})
        noise.Save()
        Dim row As DataRow = Query("select * from noise_data order by rowid desc", "noise.db").Rows(0)
        Assert.Equal({2L, 2L, 3L, 2L}, {row("ave"), row("min"), row("max"), row("cnt")})
        ' Clear starts the figures over, so a single 7 is the minimum, the maximum and the average
        ' alike.
        noise.Clear()
        noise.SetData(7)
        Assert.Equal({7, 7, 7}, {noise.DataMin, noise.DataMax, noise.DataAve})
    End Sub
End Class
