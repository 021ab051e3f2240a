Imports Practice

''' <summary>The lap timer's jobs through its windows, as the program joins them.</summary>
Public Class FormMainJobTests
    ''' <summary>
    ''' xUnit makes a new instance for each test, so this runs before every test and makes the
    ''' working folder, where lap.db and noise.db are opened, the current directory again.
    ''' </summary>
    Public Sub New()
        TestEnvironment.Init()
    End Sub

    <Fact>
    Public Sub DecoderHandshakePassingsNoiseAndTimeOut()
        ' Transponder 3001 passes at 36000, 36020, 36023, 36041 and 36062 s and 3002 passes five
        ' times as well, ten passings in all; the N lines carry the noise readings 30 and then 34.
        Dim input As String = String.Join(vbLf, {
            "P 3001 36000.000 40 3", "P 3002 36001.000 35 2", "N 30",
            "P 3001 36020.000 41 4", "P 3002 36022.000 36 3", "P 3001 36023.000 39 5", "N 34",
            "P 3001 36041.000 42 6", "P 3002 36043.000 30 4", "P 3001 36062.000 40 7",
            "P 3002 36064.000 33 5", "P 3002 36085.000 31 6"})
        Dim decoder As Process = StartDecoder(input, "4321", 20)
        Try
            OnUiThread(
                Sub()
                    My.MySettings.Default.rc2Mode = True
                    Dim form As FormMain = My.MyProject.Forms.FormMain
                    ' Short intervals let the time-out check and the noise timer run many times
                    ' within the waits below.
                    form.TimerTimeOut.Interval = 500
                    form.TimerNoise.Interval = 1000
                    ' A slow start: the first passings arrive while Load, after the handshake, still runs.
                    AddHandler form.TabControlMain.SelectedIndexChanged, Sub() If form.TabControlMain.SelectedIndex = 0 Then Threading.Thread.Sleep(1000)
                    form.Show()
                    Assert.Equal("4321", My.MySettings.Default.decoderID)
                    Assert.Contains("DecoderID=4321", form.TextBoxLog.Text)
                    ' Fewer passings than the five the passing grid keeps: each of them is in it.
                    Assert.True(PumpUntil(Function() CLng(Scalar("select count(*) from session_d where tp_no in (3001, 3002)")) >= 2, 30))
                    Assert.Equal(CLng(Scalar("select count(*) from session_d where tp_no in (3001, 3002)")), CLng(form.DataGridViewPass.Rows.Count))
                    Assert.True(PumpUntil(Function() CLng(Scalar("select count(*) from session_d where tp_no in (3001, 3002)")) = 10, 30))
                    ' The driver grid must end with exactly one row for each transponder, however
                    ' many passings each has.
                    Assert.True(PumpUntil(Function() form.DataGridView1.Rows.Cast(Of DataGridViewRow).Count(Function(r) {"3001", "3002"}.Contains(r.Cells("TPNum").Value.ToString)) = 2, 10))
                    Assert.All(form.DataGridViewPass.Rows.Cast(Of DataGridViewRow), Sub(r) Assert.True(r.Height >= 36))
                    ' 3001's passings at 36020 and 36023 s make a 3000 ms lap, which is below the
                    ' lapMin of 5000 set by TestEnvironment, so the lap is flagged.
                    Assert.Equal(1L, Scalar("select error_flg from session_d where tp_no = 3001 and lap_time = 3000"))
                    ' 3001's laps are 20000, 3000, 18000 and 21000 ms; leaving out the flagged one
                    ' gives 3 laps and a best of 18000.
                    Assert.Equal({3L, 18000L}, {Scalar("select laps from session_h where tp_no = 3001"), Scalar("select best_lap from session_h where tp_no = 3001")})
                    ' After the readings 30 and 34, the noise box shows 34 as both the last and
                    ' the maximum.
                    Assert.StartsWith("Last:34 Max:34", form.TextBoxNoise.Text)
                    ' No passing follows the end of the input, so the sessions close when the
                    ' time-out finds them idle longer than lapMax, which TestEnvironment sets to
                    ' 60000 ms.
                    Assert.True(PumpUntil(Function() CLng(Scalar("select count(*) from session_h where tp_no in (3001, 3002) and run_flg = 0")) = 2, 20))
                    ' noise.db is a separate database file; a row with max 34 there shows that the
                    ' noise figures were saved.
                    Assert.True(PumpUntil(Function() Query("select * from noise_data where max = 34", "noise.db").Rows.Count > 0, 10))
                End Sub)
        Finally
            decoder.Kill()
        End Try
    End Sub

    ''' <summary>
    ''' Fills in and confirms FormTP as a user would, so the driver and class are saved by the
    ''' form's own path; it shows a form, so every caller here runs it on the UI thread.
    ''' </summary>
    Private Shared Sub Register(ByVal tp As String, ByVal className As String, ByVal driver As String)
        Dim form As FormTP = My.MyProject.Forms.FormTP
        form.SetTPNum(tp)
        form.Show()
        form.TextBoxClass.Text = className
        form.TextBoxDriver.Text = driver
        form.ButtonOK.PerformClick()
    End Sub

    ''' <summary>Raises a control's event as the user's click does, through its protected On… method.</summary>
    Private Shared Sub Raise(ByVal control As Control, ByVal handler As String, ByVal args As EventArgs)
        ' GetMethod matches the argument type exactly, so args must be the very type that the On…
        ' method takes; otherwise GetMethod returns Nothing and the Invoke call fails.
        control.GetType().GetMethod(handler, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance, Nothing, {args.GetType()}, Nothing).Invoke(control, {args})
    End Sub

    <Fact>
    Public Sub GridsAndChartsFollowTheFiltersTheChosenDriverAndSessionOnTheChosenPort()
        ' With empty input, the decoder only has to accept the connection for the port to open.
        Dim decoder As Process = StartDecoder("", "4321", 1)
        Dim decoderPort As Integer = CInt(Environment.GetEnvironmentVariable("PRACTICE_DECODER_PORT"))
        ' StartDecoder set this variable so that COM1 reaches the decoder; with comPortID 1 the
        ' asserts below expect COM2 to be chosen and open, and this shifted value lets COM2 reach
        ' the same decoder.
        Environment.SetEnvironmentVariable("PRACTICE_DECODER_PORT", (decoderPort - 1).ToString)
        My.MySettings.Default.comPortID = 1
        Try
            OnUiThread(
                Sub()
                    ' CheckDB builds the tables before FormTP and SetPassData write to them.
                    Call New SQLiteModule.CLapData().CheckDB()
                    Register("3201", "A", "Ann")
                    Register("3202", "B", "Bob")
                    Dim lapData As New SQLiteModule.CLapData
                    ' Two passings on an old date give 3201 a single 22 s lap, in a session that
                    ' the today filter hides.
                    lapData.SetPassData("2020-01-01 10:00:00", 3201, 36000000, 10, 20)
                    lapData.SetPassData("2020-01-01 10:00:22", 3201, 36022000, 10, 20)
                    Dim today As String = Now.ToString("yyyy-MM-dd HH:mm:ss")
                    ' Today 3201 passes at 47000000, 47022000 and 47042000 ms, giving laps of
                    ' 22000 and 20000. After a 68000 ms gap, which is above lapMax, it starts a
                    ' second session at 47110000 and 47135000, giving a lap of 25000. 3202 has one
                    ' lap of 30000 ms.
                    For Each pass As Integer() In {({3201, 47000000}), ({3201, 47022000}), ({3201, 47042000}), ({3201, 47110000}), ({3201, 47135000}), ({3202, 47000000}), ({3202, 47030000})}
                        lapData.SetPassData(today, pass(0), pass(1), 10, 20)
                    Next
                    Dim form As FormMain = My.MyProject.Forms.FormMain
                    form.Show()
                    Assert.Equal("COM2", form.SerialPortDecoder.PortName)
                    Assert.True(form.SerialPortDecoder.IsOpen)
                    ' Setting Checked does not raise Click, and OnClick of an auto-check box flips
                    ' Checked, so this pair leaves the box checked: only today's sessions are
                    ' listed until the next raise flips the box off.
                    form.CheckBoxToday.Checked = False
                    Raise(form.CheckBoxToday, "OnClick", EventArgs.Empty)
                    Dim drivers As DataGridView = form.DataGridView1
                    Dim rowOf As Func(Of String, DataGridViewRow) = Function(tp) drivers.Rows.Cast(Of DataGridViewRow).FirstOrDefault(Function(r) r.Cells("TPNum").Value.ToString = tp)
                    Assert.True(PumpUntil(Function() rowOf("3201") IsNot Nothing AndAlso rowOf("3202") IsNot Nothing, 10))

                    form.ComboBoxMainClassSelect.Items.Add("B")
                    form.ComboBoxMainClassSelect.SelectedItem = "B"
                    Assert.Equal({"3202"}, drivers.Rows.Cast(Of DataGridViewRow).Select(Function(r) r.Cells("TPNum").Value.ToString).ToArray())
                    drivers.CurrentCell = rowOf("3202").Cells(0)
                    form.ComboBoxMainClassSelect.SelectedItem = "< ALL >"
                    ' Going back to all classes rebuilds the driver grid, and the driver chosen
                    ' before must still be the one selected.
                    Assert.Equal({"3202"}, drivers.SelectedRows.Cast(Of DataGridViewRow).Select(Function(r) r.Cells("TPNum").Value.ToString).ToArray())

                    drivers.CurrentCell = rowOf("3201").Cells(0)
                    ' A left click on 3201's row fills the session grid, here with the two
                    ' sessions of today.
                    Raise(drivers, "OnCellMouseClick", New DataGridViewCellMouseEventArgs(0, rowOf("3201").Index, 1, 1, New MouseEventArgs(MouseButtons.Left, 1, 1, 1, 0)))
                    Dim sessions As DataGridView = form.DataGridView2
                    Assert.Equal(2, sessions.Rows.Count)
                    Assert.Equal(2, form.ChartLap2.Series(0).Points.Count)
                    ' This OnClick flips the box off, so the click that follows also lists 3201's
                    ' old 2020 session, giving three rows.
                    Raise(form.CheckBoxToday, "OnClick", EventArgs.Empty)
                    Raise(drivers, "OnCellMouseClick", New DataGridViewCellMouseEventArgs(0, rowOf("3201").Index, 1, 1, New MouseEventArgs(MouseButtons.Left, 1, 1, 1, 0)))
                    Assert.Equal(3, sessions.Rows.Count)
                    ' Mono raises CellClick before the selection moves to the clicked row.
                    Raise(sessions, "OnCellClick", New DataGridViewCellEventArgs(1, 1))
                    ' Session row 1 has laps of 22.0 and 20.0 s; only its best lap, 20.0, is
                    ' painted yellow, and the lap chart holds two points for its two laps.
                    Assert.Equal({20.0}, form.DataGridView3.Rows.Cast(Of DataGridViewRow).Where(Function(r) r.Cells("LapTime").Style.BackColor = Drawing.Color.Yellow).Select(Function(r) CDbl(r.Cells("LapTime").Value)).ToArray())
                    Assert.Equal(2, form.ChartLap3.Series(0).Points.Count)
                    ' A passing of the newest session refreshes the grid while it runs.
                    lapData.SetPassData(today, 3201, 47155000, 10, 20)
                    ' View1Dirty marks the views for a refresh; the wait lasts until the running
                    ' session's row shows its new lap count, and row 1 must still be the selected
                    ' session afterwards.
                    form.View1Dirty = True
                    Assert.True(PumpUntil(Function() sessions.Rows(2).Cells("Laps").Value.ToString = "2", 10))
                    Assert.Equal({1}, sessions.SelectedRows.Cast(Of DataGridViewRow).Select(Function(r) r.Index).ToArray())
                    ' A lap picked in the running session stays the only one selected when a passing rebuilds the lap grid.
                    Dim laps As DataGridView = form.DataGridView3
                    ' Picks the running session, row 2, and then lap row 1 in its lap grid.
                    Raise(sessions, "OnCellClick", New DataGridViewCellEventArgs(1, 2))
                    laps.CurrentCell = laps.Rows(1).Cells(1)
                    Raise(laps, "OnCellClick", New DataGridViewCellEventArgs(1, 1))
                    ' A fourth passing at 47175000 adds another 20000 ms lap, and the rebuilt grid
                    ' has four rows for the session's four passings.
                    lapData.SetPassData(today, 3201, 47175000, 10, 20)
                    form.View1Dirty = True
                    Assert.True(PumpUntil(Function() laps.Rows.Count = 4, 10))
                    Assert.Equal({1}, laps.SelectedRows.Cast(Of DataGridViewRow).Select(Function(r) r.Index).ToArray())

                    ' Ann's sessions fall on two dates and Bob's on one, matching the two points
                    ' and the one point expected for their legends.
                    Raise(form.ButtonBLChartUpdate, "OnClick", EventArgs.Empty)
                    Dim series = form.ChartBL.Series.Cast(Of DataVisualization.Charting.Series)
                    Assert.Equal(2, series.Single(Function(s) s.LegendText = "Ann").Points.Count)
                    Assert.Equal(1, series.Single(Function(s) s.LegendText = "Bob").Points.Count)
                End Sub)
        Finally
            ' Settings are shared by every test in the process, so the port choice goes back to
            ' the 0 that TestEnvironment sets.
            My.MySettings.Default.comPortID = 0
            decoder.Kill()
        End Try
    End Sub

    <Fact>
    Public Sub ClosingAsksForThePasswordAndClosesOpenSessionsThenConfigDeletesAllData()
        ' One running session for 3401 and a noise reading of 27 must be in place before the close
        ' is tried.
        Dim decoder As Process = StartDecoder("P 3401 36000.000 40 3" & vbLf & "N 27" & vbLf & "P 3401 36020.000 41 4", "4321", 20)
        ' With shutdownPasswd on, closing the main window asks for the configuration password.
        My.MySettings.Default.shutdownPasswd = True
        Try
            OnUiThread(
                Sub()
                    ' The answerer's timer ticks on this thread, so it can answer the modal
                    ' dialogs that Close opens while Close is still waiting on them.
                    Using answerer As New DialogAnswerer
                        Dim form As FormMain = My.MyProject.Forms.FormMain
                        form.Show()
                        Assert.True(PumpUntil(Function() CLng(Scalar("select count(*) from session_h where tp_no = 3401 and run_flg = 1")) = 1 AndAlso form.TextBoxNoise.Text.StartsWith("Last:27"), 20))
                        ' A wrong password must cancel the close and show exactly one message box,
                        ' whose text the answerer keeps.
                        answerer.Password = "wrong"
                        form.Close()
                        Assert.False(form.IsDisposed)
                        Assert.Equal({My.Resources.MainString1}, answerer.Messages.ToArray())
                        ' With the stored configPasswd the close goes through: the running session
                        ' is closed and the noise figures are saved to noise.db.
                        answerer.Password = My.MySettings.Default.configPasswd
                        form.Close()
                        Assert.True(form.IsDisposed)
                        Assert.Equal(0L, Scalar("select count(*) from session_h where run_flg = 1"))
                        Assert.Equal(1, Query("select * from noise_data where max = 27", "noise.db").Rows.Count)

                        Register("3402", "C", "Cy")
                        ' Backups are counted before the delete, because earlier tests may have
                        ' left lap*-*.db files in the shared folder.
                        Dim backups As Integer = Directory.GetFiles(".", "lap*-*.db").Length
                        Dim config As FormConfig = My.MyProject.Forms.FormConfig
                        config.Show()
                        ' The answerer answers any confirmation box with Yes. The delete must
                        ' write one more backup, empty both session tables and keep the registered
                        ' drivers in m_tp.
                        config.ButtonDeleteAll.PerformClick()
                        Assert.Equal(backups + 1, Directory.GetFiles(".", "lap*-*.db").Length)
                        Assert.Equal(0L, Scalar("select count(*) from session_h"))
                        Assert.Equal(0L, Scalar("select count(*) from session_d"))
                        Assert.Equal(1L, Scalar("select count(*) from m_tp where tp_no = '3402'"))
                    End Using
                End Sub)
        Finally
            ' Restored so that later tests can close the main window without a password.
            My.MySettings.Default.shutdownPasswd = False
            decoder.Kill()
        End Try
    End Sub

    <Fact>
    Public Sub RegisterNameSavesTheDriver()
        ' CheckDB runs before the UI thread starts, so the tables exist when FormTP saves.
        Call New SQLiteModule.CLapData().CheckDB()
        OnUiThread(Sub() Register("3100", "Open", "Carol"))
        Dim info As New SQLiteModule.TPInfo
        info.getTPinfo("3100")
        Assert.Equal({"Carol", "Open"}, {info.DriverName, info.ClassName})
    End Sub

    <Fact>
    Public Sub ConfigSavesAChangedSetting()
        OnUiThread(
            Sub()
                Dim form As FormConfig = My.MyProject.Forms.FormConfig
                form.Show()
                form.TextBoxTrackName.Text = "North Loop"
                form.ButtonOK.PerformClick()
            End Sub)
        ' Reload drops the values held in memory and reads the stored ones, so the assert shows
        ' that OK saved the track name rather than only setting it.
        My.MySettings.Default.Reload()
        Assert.Equal("North Loop", My.MySettings.Default.trackName)
    End Sub
End Class
