Imports Practice
Imports Practice.SQLiteModule

''' <summary>The lap timer's web jobs against the web server stand-in: lap mail, status, messages, registration.</summary>
Public Class WebServerTests
    Implements IDisposable

    ''' <summary>
    ''' Web server process started for each test; Dispose kills it unless a test has already stopped
    ''' it.
    ''' </summary>
    Private ReadOnly mServer As Process
    ''' <summary>
    ''' Folder the server writes into; tests read sent mail from its "mail" subfolder and logged
    ''' posts from its "posts" subfolder.
    ''' </summary>
    Private ReadOnly mFolder As String

    ''' <summary>
    ''' xUnit builds a new instance for every test, so each test gets a freshly initialised
    ''' environment and its own server.
    ''' </summary>
    Public Sub New()
        TestEnvironment.Init()
        mServer = StartWebServer(mFolder)
    End Sub

    ''' <summary>
    ''' HasExited is checked first because the no-server test kills the process itself. Clearing the
    ''' process-wide default proxy keeps it from carrying into the next test.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If Not mServer.HasExited Then mServer.Kill()
        Net.WebRequest.DefaultWebProxy = Nothing
    End Sub

    <Fact>
    Public Sub LapMailSendsTheSessionReportWithBestLapAndForecast()
        Dim lapData As New CLapData
        lapData.CheckDB()
        Dim driver As New TPInfo
        driver.getTPinfo("4001")
        ' The ampersand checks that the name reaches the mail as typed.
        driver.DriverName = "Dave & Son"
        driver.ClassName = "Pro"
        driver.MailAddress = "dave@example.org"
        driver.saveTPInfo()
        ' Pass gaps of 20000, 18000 and 22000 give laps of 20.000, 18.000 and 22.000. That makes
        ' lap 2 best at 00:38.000 from the first pass, the average 20.000, and 10 laps at 20.000 a
        ' forecast of 3:20.0.
        For Each t As Integer In {60000000, 60020000, 60038000, 60060000}
            lapData.SetPassData("2026-12-15 16:40:00", 4001, t, 10, 20)
        Next
        ' The newest session of transponder 4001 is the one just built from these passes.
        Dim id As Integer = CInt(Scalar("select max(session_id) from session_h where tp_no = 4001"))
        ' My.Settings is shared by every test, so each switch turned on here is turned off again
        ' in Finally.
        My.MySettings.Default.lapMail = True
        My.MySettings.Default.expectedTime3 = True
        Try
            Assert.True(lapData.LapMailNow(id))
        Finally
            My.MySettings.Default.lapMail = False
            My.MySettings.Default.expectedTime3 = False
        End Try
        ' Single fails unless exactly one mail was written.
        Dim mail As String = File.ReadAllText(Directory.GetFiles(Path.Combine(mFolder, "mail")).Single())
        Assert.Contains("To: dave@example.org", mail)
        Assert.Contains("Driver: Dave & Son", mail)
        Assert.Contains("Best Lap: 18.000 (2)", mail)
        Assert.Contains("Ave Lap: 20.000", mail)
        Assert.Contains("3min: 10L 3:20.0", mail)
        Assert.Contains("LAP 002  00:38.000  18.000  -- BL --", mail)
        Assert.Contains("LAP 003  01:00.000  22.000", mail)
    End Sub

    <Fact>
    Public Sub AClosedSessionIsMailedFromTheQueueAfterAReportThatCannotBeMade()
        Dim lapData As New CLapData
        lapData.CheckDB()
        Dim driver As New TPInfo
        driver.getTPinfo("4003")
        driver.MailAddress = "erin@example.org"
        driver.saveTPInfo()
        ' A session of another driver first, so that the next session id after Delete All is not the queued one.
        lapData.SetPassData("2026-12-15 16:59:00", 4005, 61940000, 10, 20)
        ' Run before lap mail is on, so the other driver's session produces no mail.
        lapData.ChkTimeOutForce()
        My.MySettings.Default.lapMail = True
        Try
            ' The open session is queued when Delete All closes it, then deleted with the rest.
            lapData.SetPassData("2026-12-15 17:00:00", 4003, 62000000, 10, 20)
            lapData.DeleteAllLapData()
            lapData.SetPassData("2026-12-15 17:10:00", 4003, 62600000, 10, 20)
            lapData.SetPassData("2026-12-15 17:10:20", 4003, 62620000, 10, 20)
            lapData.ChkTimeOutForce()
            ' Two runs of the mail worker's drain, as two ticks of its timer start them.
            Dim drain As Reflection.MethodInfo = GetType(CLapData).GetMethod("TimeConsumingOperation", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
            Dim worker As New ComponentModel.BackgroundWorker
            ' Invoke wraps anything the drain throws in TargetInvocationException. The first run
            ' fails on the queued session whose data Delete All removed. The second returns 1, and
            ' the single mail file must be the closed session's.
            Assert.Throws(Of Reflection.TargetInvocationException)(Function() drain.Invoke(lapData, {worker, 0}))
            Assert.Equal(1, drain.Invoke(lapData, {worker, 0}))
        Finally
            My.MySettings.Default.lapMail = False
        End Try
        Assert.Contains("To: erin@example.org", File.ReadAllText(Directory.GetFiles(Path.Combine(mFolder, "mail")).Single()))
    End Sub

    <Fact>
    Public Sub LapUploadPostsPassesAndSessionsAndLapTimesWithAPoint()
        Dim lapData As New CLapData
        My.MySettings.Default.enableLapD = True
        Try
            lapData.SetPassData("2026-12-15 17:20:00", 4004, 63000000, 10, 20)
            ' 63021500 − 63000000 = 21500, so the session holds one lap, and its session time and
            ' lap time are both 21500.
            lapData.SetPassData("2026-12-15 17:20:21", 4004, 63021500, 10, 20)
            lapData.ChkTimeOutForce()
        Finally
            My.MySettings.Default.enableLapD = False
        End Try
        Dim posts As String = Path.Combine(mFolder, "posts")
        ' The upload files may appear only after a delay, so the test polls with a limit of 10. It
        ' expects two lines in the pass log, one per pass.
        Assert.True(PumpUntil(Function() File.Exists(Path.Combine(posts, "reciveH.log")) AndAlso File.ReadAllLines(Path.Combine(posts, "reciveD.log")).Length = 2, 10))
        Assert.Contains("tpNum=4004" & vbTab & "passTime=63021500" & vbTab & "sessionTime=21500" & vbTab & "lap=1" & vbTab & "lapTime=21500", File.ReadAllText(Path.Combine(posts, "reciveD.log")))
        Assert.Contains("laps=1" & vbTab & "bestLap=21500", File.ReadAllText(Path.Combine(posts, "reciveH.log")))
        Dim culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' German culture writes decimals with a comma. Expecting "21.500" shows that PutLapData
        ' formats 21.5 with a point whatever the thread culture.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Call New MyLapDaemon().PutLapData(1, 21.5, 4004, 1)
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
        Assert.True(PumpUntil(Function() File.Exists(Path.Combine(posts, "recive.log")), 10))
        Assert.Contains("lapTime=21.500" & vbTab, File.ReadAllText(Path.Combine(posts, "recive.log")))
    End Sub

    <Fact>
    Public Sub TheTestMailSendsTheSampleReportToTheTrackAddress()
        My.MySettings.Default.lapMail = True
        My.MySettings.Default.mailAddress = "track@example.org"
        Try
            Assert.True(My.MyProject.Forms.FormMain.TestMail())
        Finally
            My.MySettings.Default.lapMail = False
            ' Cleared afterwards so later tests do not mail the track address.
            My.MySettings.Default.mailAddress = ""
        End Try
        Dim mail As String = File.ReadAllText(Directory.GetFiles(Path.Combine(mFolder, "mail")).Single())
        Assert.Contains("To: track@example.org", mail)
        ' The sample report uses a placeholder transponder number and zero lap times rather than
        ' real data.
        Assert.Contains("TP Num: #XXXXXXX", mail)
        Assert.Contains("LAP 005  00:00.000   0.000", mail)
    End Sub

    <Fact>
    Public Sub ADriverWithoutAMailAddressGetsNoMail()
        Dim lapData As New CLapData
        ' Transponder 4002 is never given a mail address, so LapMailNow must refuse and leave the
        ' mail folder empty.
        lapData.SetPassData("2026-12-15 16:50:00", 4002, 61000000, 10, 20)
        lapData.SetPassData("2026-12-15 16:50:20", 4002, 61020000, 10, 20)
        My.MySettings.Default.lapMail = True
        Try
            Assert.False(lapData.LapMailNow(CInt(Scalar("select max(session_id) from session_h where tp_no = 4002"))))
        Finally
            My.MySettings.Default.lapMail = False
        End Try
        Assert.Empty(Directory.GetFiles(Path.Combine(mFolder, "mail")))
    End Sub

    <Fact>
    Public Sub RegistrationIsRefusedAndTheTrialStays()
        Call New CLapData().CheckDB()
        ' Sorted key=value snapshot of the licence rows, so before and after can be compared as
        ' one string.
        Dim licence As Func(Of String) = Function() String.Join(",", Query("select key, value from m_param where key in ('ExpireDate', 'LicensePlan', 'UserName') order by key").Rows.Cast(Of DataRow).Select(Function(r) r(0) & "=" & r(1)))
        Dim before As String = licence()
        ' The dialog runs on the UI thread; DialogAnswerer records every message box it answers,
        ' and exactly one refusal message must appear.
        OnUiThread(
            Sub()
                Using answerer As New DialogAnswerer
                    Dim about As DialogAbout = My.MyProject.Forms.DialogAbout
                    about.Show()
                    about.TextBoxPassCode.Text = "ABCD-1234"
                    about.ButtonRegist.PerformClick()
                    Assert.Equal({My.Resources.AboutLicenseRes1}, answerer.Messages.ToArray())
                End Using
            End Sub)
        ' The refused registration must leave expiry, plan and user name unchanged.
        Assert.Equal(before, licence())
        ' The pass code still reaches the server even though registration is refused.
        Assert.Contains("pass_code=ABCD-1234", File.ReadAllText(Path.Combine(mFolder, "posts", "practice1.log")))
    End Sub

    <Fact>
    Public Sub StatusPostsCarryTheCountsAndMessagesComeFromTheServer()
        Dim license As New MyLicense
        ' The three counts arrive as cnt_driver, cnt_run and cnt_lap in that order.
        Assert.True(license.PostPGStatus("PG", "TEST", 3, 4, 5))
        Dim log As String = Path.Combine(mFolder, "posts", "pg_status.log")
        Assert.True(PumpUntil(Function() File.Exists(log), 10))
        Assert.Contains("memo=TEST" & vbTab, File.ReadAllText(log))
        Assert.Contains("cnt_driver=3" & vbTab & "cnt_run=4" & vbTab & "cnt_lap=5", File.ReadAllText(log))
        ' The startup message is whatever the server holds in this file when asked.
        File.WriteAllText(Path.Combine(mFolder, "message-startup.txt"), "Track opens at nine")
        Assert.Equal("Track opens at nine", license.GetStartupMessage())
    End Sub

    <Fact>
    Public Sub WithNoServerNothingIsSentAndTheMessageSaysSo()
        ' Waiting for exit ensures the server is gone before any request; Dispose then skips Kill.
        mServer.Kill()
        mServer.WaitForExit()
        Dim license As New MyLicense
        ' With no server, the startup message falls back to the resource text.
        Assert.Equal(My.Resources.AboutLicenseResM1, license.GetStartupMessage())
        ' -1 is what LicecseRegist returns when the server cannot be reached.
        Assert.Equal(-1, license.LicecseRegist("ABCD", ""))
        My.MySettings.Default.lapMail = True
        Try
            ' Lap mail is switched on, so the False here comes from the call itself rather than
            ' the setting.
            Assert.False(New CLapData().LapMailNow(0))
        Finally
            My.MySettings.Default.lapMail = False
        End Try
    End Sub
End Class
