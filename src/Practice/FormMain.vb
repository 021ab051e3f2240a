' Runs the main window of a lap-timing station. Lines from a decoder on a serial port reach
' SetDecoderTxt on the UI thread. It hands pass records to LapData, noise samples to NoiseD and
' timeout replies back to LapData, and sets View1Dirty when lap data changes. TimerView1_Tick then
' re-queries lap.db through con and refreshes three linked grids: drivers, the chosen driver's
' sessions and the chosen session's laps. FormMain_Load checks the license fields and opens both
' databases before OpenPort starts the decoder and the timers. FormMain_FormClosing stops the
' port, saves noise data and closes the databases last.
Imports System.Data.SQLite
Imports System.Text.RegularExpressions
Imports SQLiteModule
Namespace Practice
Public Class FormMain
    ''' <summary>
    ''' File version of the running assembly, read in FormMain_Load and appended to the window title
    ''' before the track name.
    ''' </summary>
    Dim PgVer As String
    Dim RaceStartTime As DateTime

    ''' <summary>
    ''' True while OpenPort or ClosePort is talking to the decoder. While it is set,
    ''' SerialPortDecoder_DataReceived reads nothing, so the handshake replies stay in the port
    ''' buffer for SerialRead in SendOpenCMD. It also stops passes from being processed while
    ''' ClosePort forces the open sessions to time out.
    ''' </summary>
    Dim StartupFlg As Boolean
    ''' <summary>
    ''' Taken from field 1 of the decoder's first '$' reply in SendOpenCMD and built into every
    ''' later command, including the poll sent by TimerTimeOut_Tick. It is assigned only on the
    ''' rc2Mode path of OpenPort.
    ''' </summary>
    Dim DecoderID As String
    ''' <summary>
    ''' Set by anything that should redraw the grids: a new pass, a timeout, a config or name
    ''' change, or a filter change. TimerView1_Tick runs no queries while it is False and clears it
    ''' only after a refresh that finished without an exception. It is Public so other forms can set
    ''' it.
    ''' </summary>
    Public View1Dirty As Boolean = False
    ''' <summary>
    ''' Collects noise samples between saves; NoiseDataSave stores the current block and then clears
    ''' it.
    ''' </summary>
    Dim NoiseD As New CNoiseData
    Dim LapData As New CLapData
    ''' <summary>
    ''' Posts a status record for start, end, periodic runs and almost every caught exception. Error
    ''' posts pass zeros and empty strings where the counts and license fields are not needed.
    ''' </summary>
    Dim License As New MyLicense

    ''' <summary>
    ''' Computed once when the form is created, as today's date followed by 00:00:00. When
    ''' displayData is not 0, every "today" filter compares against this fixed string. It therefore
    ''' keeps meaning the start-up day after midnight, while date('now','localtime') is evaluated
    ''' again by SQLite on each query.
    ''' </summary>
    Dim TodayStr As String = Date.Today.ToString("yyyy-MM-dd 00:00:00")

    'ローカル DB接続
    Public con As New SQLiteConnection
    ''' <summary>
    ''' Second connection, to noise.db. Only the noise chart and its date list query it; every lap
    ''' query in this form goes through con.
    ''' </summary>
    Dim conNoise As New SQLiteConnection

    'データセット
    Dim dataTable1 As New DataTable
    ''' <summary>
    ''' The three grids bind to dataTable1 (one row per transponder), this table (sessions of the
    ''' selected transponder) and dataTable3 (laps of one session). Each refresh clears and refills
    ''' the same instance, then rebinds it.
    ''' </summary>
    Dim dataTable2 As New DataTable
    Dim dataTable3 As New DataTable
    ''' <summary>
    ''' Scratch table shared by the three combo-box list queries. BL1 holds the per-driver summary
    ''' and BL2 the sessions of one driver inside the best-lap chart loop.
    ''' </summary>
    Dim dataTableBL0 As New DataTable
    Dim dataTableBL1 As New DataTable
    Dim dataTableBL2 As New DataTable
    Dim dataTableBL3 As New DataTable
    ''' <summary>
    ''' Rows for the noise chart; dataTableNoise0 holds the date list for its combo box.
    ''' </summary>
    Dim dataTableNoise As New DataTable
    Dim dataTableNoise0 As New DataTable

    ''' <summary>
    ''' True after the user clicks a session row. UpdateView2 then restores the previous selected
    ''' index and scroll position after a refill; otherwise it jumps to the newest session.
    ''' dataGridClicked3 does the same for the lap grid in UpdateView3.
    ''' </summary>
    Dim dataGridClicked2 As Boolean = False
    ''' <summary>
    ''' Set after a refresh while the selected driver is running ("R"). The next tick after the R
    ''' mark disappears then refreshes the session grid once more, so its final values are shown.
    ''' </summary>
    Dim dataGridUpdateLast As Boolean = False
    Dim dataGridClicked3 As Boolean = False

    ''' <summary>
    ''' Immutable pair of an integer id and a name, set only through the constructor and exposed
    ''' through read-only properties.
    ''' </summary>
    Public Class CTempURL
        Private myCircuitName As String
        Private myCircuitId As Integer
        Public Sub New(ByVal pId As Integer, ByVal pName As String)
            myCircuitName = pName
            myCircuitId = pId
        End Sub

        Public ReadOnly Property CircuitName() As String
            Get
                Return myCircuitName
            End Get
        End Property

        Public ReadOnly Property CircuitId() As Integer
            Get
                Return myCircuitId
            End Get
        End Property

    End Class

    'フォームクロースイベント    
    Private Sub FormMain_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing

        ' With shutdownPasswd on, the window closes only after the config password is entered
        ' correctly. A wrong password is also posted as an error; a wrong password or a cancelled
        ' dialog sets e.Cancel and keeps the window open.
        If My.Settings.shutdownPasswd Then
            If DialogConfigPasswd.ShowDialog() = Windows.Forms.DialogResult.OK Then
                If DialogConfigPasswd.TextBoxPassword.Text <> My.Settings.configPasswd Then
                    MsgBox(My.Resources.MainString1, MsgBoxStyle.Information)
                    License.PostPGStatus("Error", "Shutdown Password", 0, 0, 0, "", "", "")
                    e.Cancel = True
                    Exit Sub
                End If
            Else
                e.Cancel = True
                Exit Sub
            End If
        End If
        ' A No answer cancels the close. Nothing has been saved or stopped yet at this point, so
        ' cancelling leaves everything running.
        If MessageBox.Show(My.Resources.MainString2, "Confirm", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = _
                  Windows.Forms.DialogResult.No Then
            e.Cancel = True
            Exit Sub
        End If

        ' Shutdown runs in a fixed order. ClosePort stops the timers and forces timeouts,
        ' NoiseDataSave stores the last partial noise block, and the END post reads LapData
        ' counts. The two connections are closed only after all of these steps.
        FormSplash.Show()
        FormSplash.LabelStat.Text = "save setting..."

        My.Settings.showNewDataOnly = CheckBoxToday.Checked
        My.Settings.Save()

        FormSplash.LabelStat.Text = "close port..."

        ClosePort()

        FormSplash.LabelStat.Text = "save data..."

        NoiseDataSave()

        License.PostPGStatus("PG", "END", LapData.GetCntDriver, LapData.GetCntRun, LapData.GetCntLap, LapData.GetParam("UserName"), LapData.GetParam("LicensePlan"), LapData.GetParam("ExpireDate"))

        License.SetLastUse()

        FormSplash.LabelStat.Text = "close db..."

        ConClose()
        ConCloseNoise()

        FormSplash.Close()

    End Sub

    'フォームオープンイベント
    Private Sub FormMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Collects the result of the license checks. Only if it stays True does the port open and
        ' the refresh timer start; otherwise the process exits with code -1 after the error
        ' messages are shown.
        Dim OKFlg As Boolean = True

        ' PrevInstance counts processes with this process's name. Environment.Exit ends the
        ' process at once, so the OKFlg assignment after it never runs.
        If PrevInstance() = True Then
            MessageBox.Show(My.Resources.MainString3)
            System.Environment.Exit(0)
            OKFlg = False
        End If
        WindowState = FormWindowState.Maximized

        Refresh()

        FormSplash.Show()
        FormSplash.LabelStat.Text = "Check DB version..."

        ' Runs before con is opened, so any version handling in LapData happens before this form
        ' holds the file open.
        LapData.CheckDBVersion()

        FormSplash.LabelStat.Text = "LAP DB Open..."
        ' Both connections use fixed relative file names, so the databases live in the working
        ' directory. ConOpen and ConOpenNoise call CheckDB first when a file is absent.
        con.ConnectionString = "Version=3;Data Source=lap.db;New=False;Compress=True;"
        ConOpen()

        FormSplash.LabelStat.Text = "Noise DB Open..."
        conNoise.ConnectionString = "Version=3;Data Source=noise.db;New=False;Compress=True;"
        ConOpenNoise()

        ' The setting is in seconds and the timer interval is in milliseconds; for example, 3
        ' gives 3000.
        TimerView1.Interval = My.Settings.updateIntaval * 1000

        FormSplash.LabelStat.Text = "load logo..."

        If System.IO.File.Exists("logo.png") Then
            PictureBoxLogo.Load("logo.png")
        End If

        ' These texts are the same sentinel strings the query builders test ("< ALL >", "< Today
        ' >"). A chart drawn before any list is opened therefore uses today and all classes, with
        ' a 10-second Y range.
        ComboBoxBestLapChartRange.Text = "10"
        ComboBoxBestLapDateSelect.Text = "< Today >"
        ComboBoxBestLapClassSelect.Text = "< ALL >"
        ComboBoxMainClassSelect.Text = "< ALL >"
        ComboBoxNoiseDateSelect.SelectedItem = "< Today >"

        FormSplash.LabelStat.Text = "load data..."

        Dim MailResult As Boolean = False

        FormSplash.LabelStat.Text = "Check License..."

        ' The START post doubles as a network check: its result colours TextBoxNetStatus green or
        ' red, and TimerPostStatus repeats the post and the colouring.
        MailResult = License.PostPGStatus("PG", "START", LapData.GetCntDriver, LapData.GetCntRun, LapData.GetCntLap, LapData.GetParam("UserName"), LapData.GetParam("LicensePlan"), LapData.GetParam("ExpireDate"))
        If MailResult Then
            TextBoxNetStatus.BackColor = Color.Green
        Else
            TextBoxNetStatus.BackColor = Color.Red
        End If
        TimerPostStatus.Start()

        FormSplash.Close()

        ' The checks run in order, and ElseIf stops at the first failure, so only that one is
        ' posted and shown. ChkExpireDate also fills the license label and may create the trial
        ' expiry; ChkSID stores the machine id on its first run.
        If License.ChkPCDate = False Then
            License.PostPGStatus("Error", "PC Date", 0, 0, 0, "", "", "")
            MessageBox.Show(My.Resources.MainString4, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            OKFlg = False
        ElseIf ChkExpireDate() = False Then
            License.PostPGStatus("Error", "Expire", 0, 0, 0, "", "", "")
            MessageBox.Show(My.Resources.MainString5, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            DialogAbout.LicenseMode()
            OKFlg = False
        ElseIf ChkSID() = False Then
            License.PostPGStatus("Error", "SID", 0, 0, 0, "", "", "")
            MessageBox.Show(My.Resources.MainString6, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            OKFlg = False
        End If

        TextBoxMarquee.ForeColor = Color.White
        TextBoxMarquee.Text = License.GetStartupMessage

        ' Runs once: after Upgrade the flag is cleared and saved, so later starts skip this block.
        If My.Settings.firstBoot = True Then
            My.Settings.Upgrade()
            My.Settings.firstBoot = False
            My.Settings.Save()
        End If

        ' The title becomes the designer text, then the file version, then the track name, each
        ' separated by two spaces.
        Dim MyFileVersion As System.Diagnostics.FileVersionInfo
        Dim CurrentFile As String = System.Reflection.Assembly.GetExecutingAssembly().Location
        MyFileVersion = System.Diagnostics.FileVersionInfo.GetVersionInfo(CurrentFile)
        PgVer = MyFileVersion.FileVersion

        Me.Text = Me.Text + "  " & PgVer
        Me.Text = Me.Text + "  " & My.Settings.trackName

        CheckBoxToday.Checked = My.Settings.showNewDataOnly

        ' Marks the grids dirty so the first TimerView1 tick fills them even before any pass
        ' arrives.
        View1Dirty = True


        TextBoxNetStatus.Visible = My.Settings.lapMail


        ' The port opens and the refresh timer starts only after every license check has passed.
        ' The ad timer starts only when adEnable is on.
        If OKFlg Then
            OpenPort()
            TimerView1.Start()

            If My.Settings.adEnable Then
                TimerADMessage.Start()
            End If
        Else
            System.Environment.Exit(-1)
        End If

    End Sub

    'UDID チェック
    Private Function ChkSID() As Boolean

        ' On the first run the stored SID is empty, so the current machine's SID is saved and the
        ' check passes. After that, the stored value must equal License.GetSID, or the check
        ' fails.
        Dim ret As Boolean = True
        Dim strSID As String

        strSID = LapData.GetParam("SID")
        If strSID = "" Then
            LapData.SetParam("SID", License.GetSID())
        Else
            If strSID <> License.GetSID Then
                ret = False
            End If
        End If

        Return ret

    End Function

    'エキスパイア チェック
    Private Function ChkExpireDate() As Boolean

        ' Returns False only when a stored expiry lies before today. With no stored expiry, it
        ' creates a trial that ends 180 days after today, or after the yyyyMMdd value from
        ' GetRegValueID if that is set, and passes. The rest of the method builds the license
        ' label and shows an early warning.
        Dim ret As Boolean = True
        Dim ExpireDate As String
        Dim LicensePlan As String

        ExpireDate = LapData.GetParam("ExpireDate")

        If ExpireDate = "" Then
            Dim tmp As String

            tmp = License.GetRegValueID
            If tmp = "" Then
                LapData.SetParam("ExpireDate", Today.AddDays(180).ToString("yyyyMMdd"))
            Else
                LapData.SetParam("ExpireDate", Date.ParseExact(tmp, "yyyyMMdd", Nothing).AddDays(180).ToString("yyyyMMdd"))

            End If
        Else
            ' Both sides are yyyyMMdd strings turned into integers. The digits run from year to
            ' day, so a larger number is always a later day and integer comparison orders dates
            ' correctly. An expiry equal to today still passes.
            If CInt(ExpireDate) < CInt(Today.ToString("yyyyMMdd")) Then
                ret = False
            End If
        End If

        ' Read again because the empty-expiry branch above may have just written a new value.
        ExpireDate = LapData.GetParam("ExpireDate")
        LicensePlan = LapData.GetParam("LicensePlan")

        If LicensePlan = "" Then
            DialogAbout.LabelLicense.Text = "License: Free 180-Day Trial " & vbCrLf & _
                                            "ends on " & Date.ParseExact(ExpireDate, "yyyyMMdd", Nothing).ToString("yyyy/MM/dd")
        Else
            DialogAbout.LabelLicense.Text = "License: " & LapData.GetParam("UserName") & vbCrLf & _
                                            " " & LicensePlan & vbCrLf & _
                                            " ends on " & Date.ParseExact(ExpireDate, "yyyyMMdd", Nothing).ToString("yyyy/MM/dd")

        End If


        ' Warns only while the license is still valid and expires less than 10 days from now. An
        ' expiry 7 days away is earlier than today plus 10, so the message shows; at exactly 10
        ' days Compare returns 0 and nothing is shown.
        If ret And Date.Compare(Date.ParseExact(ExpireDate, "yyyyMMdd", Nothing), Today.AddDays(10)) < 0 Then
            MessageBox.Show(My.Resources.MainString7 & " " & Date.ParseExact(ExpireDate, "yyyyMMdd", Nothing).ToString("yyyy/MM/dd"), "info", MessageBoxButtons.OK, MessageBoxIcon.Information)

        End If

        Return ret
    End Function

    '二重起動チェック
    Public Shared Function PrevInstance() As Boolean
        ' GetProcessesByName includes the current process, so more than one match means another
        ' copy with the same process name is running.
        Dim thisProcess As String = _
            System.Diagnostics.Process.GetCurrentProcess.ProcessName
        If System.Diagnostics.Process.GetProcessesByName( _
            thisProcess).Length > 1 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Calls LapMailNow with 0 where ToolStripMenuItem1_Click passes a session id, and returns its
    ''' result.
    ''' </summary>
    Public Function TestMail()
        Return LapData.LapMailNow(0)
    End Function

    'データ削除処理
    Public Sub DeleteAllData()
        ' Each store is backed up before it is emptied. The status post comes last, so the counts
        ' it sends reflect the emptied data.
        LapData.BackupLapData()
        LapData.DeleteAllLapData()
        NoiseD.BackupNoiseData()
        NoiseD.DeleteAllNoiseData()
        License.PostPGStatus("PG", "Delete All Data", LapData.GetCntDriver, LapData.GetCntRun, LapData.GetCntLap, LapData.GetParam("UserName"), LapData.GetParam("LicensePlan"), LapData.GetParam("ExpireDate"))
    End Sub

    'ライセンス登録処理
    Public Function LicenseRegist(ByVal pPassCode As String) As Integer
        ' Return codes: 0 means registered, 1 a rejected pass code, 2 an unlicensed PC, -1 no
        ' network; each failure is posted with its own text. On success, LicecseRegist fills
        ' InstallInfo with colon-separated fields. Fields 1 to 3 become UserName, LicensePlan and
        ' ExpireDate, and field 0 is not used. ChkExpireDate then rebuilds the license label from
        ' the new values.
        Dim MyReturn As Integer
        Dim InstallInfo As String = ""
        MyReturn = License.LicecseRegist(pPassCode, InstallInfo)

        Dim InstallSplit() As String
        Dim strExpire As String
        Dim strName As String
        Dim strPlan As String

        ' The split happens on every result, but the fields are indexed only when the result is 0.
        InstallSplit = InstallInfo.Split(":")

        If MyReturn = 0 Then
            strName = InstallSplit(1)
            strPlan = InstallSplit(2)
            strExpire = InstallSplit(3)
            LapData.SetParam("UserName", strName)
            LapData.SetParam("LicensePlan", strPlan)
            LapData.SetParam("ExpireDate", strExpire)
            ChkExpireDate()

            License.PostPGStatus("License Regist", "OK " & pPassCode, 0, 0, 0, LapData.GetParam("UserName"), LapData.GetParam("LicensePlan"), LapData.GetParam("ExpireDate"))

        Else
            If MyReturn = 1 Then
                License.PostPGStatus("Error", "License Regist Pass Code False " & pPassCode, 0, 0, 0, LapData.GetParam("UserName"), LapData.GetParam("LicensePlan"), LapData.GetParam("ExpireDate"))
            End If

            If MyReturn = 2 Then
                License.PostPGStatus("Error", "License Regist This PC not Licensed " & pPassCode, 0, 0, 0, LapData.GetParam("UserName"), LapData.GetParam("LicensePlan"), LapData.GetParam("ExpireDate"))
            End If

            If MyReturn = -1 Then
                License.PostPGStatus("Error", "License Regist Network not Connected " & pPassCode, 0, 0, 0, LapData.GetParam("UserName"), LapData.GetParam("LicensePlan"), LapData.GetParam("ExpireDate"))
            End If
        End If

        Return MyReturn

    End Function

    'タイマーティックイベント（現在時刻更新）
    Private Sub TimerTimeNow_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerTimeNow.Tick
        Try
            TextBoxMainClock.Text = Now.ToString("HH:mm:ss")
        Catch ex As Exception
            License.PostPGStatus("Error", "TimerTimeNow_Tick " & ex.Message, 0, 0, 0, LapData.GetParam("UserName"), LapData.GetParam("LicensePlan"), LapData.GetParam("ExpireDate"))
            My.Computer.FileSystem.WriteAllText("Exception.log", "TimerTimeNow_Tick " & vbCrLf, True, System.Text.Encoding.ASCII)
        End Try
    End Sub


    'シリアルポートデータ受信イベント 
    Private Sub SerialPortDecoder_DataReceived(ByVal sender As System.Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs) Handles SerialPortDecoder.DataReceived
        Dim indata As String = ""
        Try

            ' This handler runs on the port's worker thread. ReadLine waits for the CRLF NewLine
            ' set in OpenPort, so each call delivers one whole decoder line to WriteData. While
            ' StartupFlg is set it reads nothing, leaving the bytes for SerialRead.
            If Not StartupFlg Then
                indata = SerialPortDecoder.ReadLine()
                WriteData(indata)
            End If
        Catch ex As Exception
            License.PostPGStatus("Error", "SerialPortDecoder_DataReceived  " & ex.Message & indata, 0, 0, 0, LapData.GetParam("UserName"), LapData.GetParam("LicensePlan"), LapData.GetParam("ExpireDate"))
            My.Computer.FileSystem.WriteAllText("Exception.log", "SerialPortDecoder_DataReceived " & indata & vbCrLf, True, System.Text.Encoding.ASCII)
        End Try
    End Sub

    'シリアルデータコールバック
    Public Delegate Sub SetTextCallback(ByVal [text] As [String])
    Private Sub WriteData(ByVal pData As String)
        Try

            Dim d As New SetTextCallback(AddressOf SetDecoderTxt)
            ' DataReceived runs on a serial-port worker thread. BeginInvoke runs SetDecoderTxt on
            ' the UI thread and EndInvoke waits for it, so the next line is not read until this one
            ' has been stored and shown. Mono's InvokeRequired (which its Invoke also asks) answers
            ' False while Load still runs, and for a control whose handle is not made yet.
            Me.EndInvoke(Me.BeginInvoke(d, New Object() {pData}))
        Catch ex As Exception
            License.PostPGStatus("Error", "WriteData  " & ex.Message & pData, 0, 0, 0, LapData.GetParam("UserName"), LapData.GetParam("LicensePlan"), LapData.GetParam("ExpireDate"))
            My.Computer.FileSystem.WriteAllText("Exception.log", "WriteData " & pData & vbCrLf, True, System.Text.Encoding.ASCII)
        End Try
    End Sub


    ''' <summary>
    ''' Runs on the UI thread through WriteData, so it may update controls and LapData directly. The
    ''' character at index 1 selects the record type: '@' a pass, '#' a noise sample, '$' a status
    ''' reply. Any other type is ignored. A parse error is posted and logged, and that line is
    ''' dropped.
    ''' </summary>
    Private Sub SetDecoderTxt(ByVal pData As String)
        Try

            ' Turning spaces into tabs lets the single Split(vbTab) below read lines whether the
            ' decoder separated fields with spaces or tabs.
            pData = pData.Replace(" ", vbTab)

            If pData.Substring(1, 1) = "@" Then
                ' Field 4 is a time in seconds with a fraction, stored as milliseconds; for
                ' example, "12.345" becomes 12345. Fields 6 and 5 are passed in that order.
                LapData.SetPassData(Now.ToString("yyyy-MM-dd HH:mm:ss"), pData.Split(vbTab)(3), CInt(CDbl(pData.Split(vbTab)(4)) * 1000), pData.Split(vbTab)(6), pData.Split(vbTab)(5))
                View1Dirty = True
            ElseIf pData.Substring(1, 1) = "#" Then
                NoiseD.SetData(CInt(pData.Split(vbTab)(3)))

                TextBoxNoise.Text = "Last:" & NoiseD.DataLast.ToString & _
                                    " Max:" & NoiseD.DataMax.ToString & _
                                    " Min:" & NoiseD.DataMin.ToString & _
                                    " Ave:" & NoiseD.DataAve.ToString & _
                                    " CN:" & NoiseD.DataCont.ToString
            ElseIf pData.Substring(1, 1) = "$" Then
                ' Only a '$' reply whose field 3 is 10, the poll sent by TimerTimeOut_Tick, is
                ' used. Its field 4, converted to milliseconds the same way, goes to
                ' ChkTimeOutAll. A positive return marks the grids dirty.
                If CInt(pData.Split(vbTab)(3)) = 10 Then
                    If LapData.ChkTimeOutAll(CInt(CDbl(pData.Split(vbTab)(4)) * 1000)) > 0 Then
                        View1Dirty = True
                    End If
                End If

            End If
        Catch ex As Exception
            License.PostPGStatus("Error", "SetDeoderTxt " & ex.Message & " " & pData, 0, 0, 0, LapData.GetParam("UserName"), LapData.GetParam("LicensePlan"), LapData.GetParam("ExpireDate"))
            My.Computer.FileSystem.WriteAllText("Exception.log", "SetDeoderTxt " & pData & vbCrLf, True, System.Text.Encoding.ASCII)
        End Try
    End Sub

    ''' <summary>
    ''' StartupFlg is raised first so DataReceived stays out of the handshake. Tab 2 is shown while
    ''' the port opens, and tab 0 only after success. Every failure path calls ClosePort, which
    ''' lowers StartupFlg again and leaves the timers stopped.
    ''' </summary>
    Private Sub OpenPort()
        StartupFlg = True

        LapData.ClearRunFlg()
        TabControlMain.SelectedIndex = 2

        SerialPortDecoder.PortName = FormConfig.GetComportName
        ' CRLF is used both by ReadLine, which splits incoming decoder lines, and by WriteLine in
        ' SerialWrite, which ends each command.
        SerialPortDecoder.NewLine = Chr(13) & Chr(10)

        ' An access-denied or I/O error while opening is shown as "Com Err" on the clock. The form
        ' stays up without a decoder; noise data is saved first so nothing collected so far is
        ' lost.
        Try
            SerialPortDecoder.Open()
        Catch ex2 As UnauthorizedAccessException
            TextBoxLogWrite("OpenPort Error UnauthorizedAccessException")
            NoiseDataSave()
            ClosePort()
            TextBoxMainClock.Text = "Com Err"
            MessageBox.Show(My.Resources.MainString8, "info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        Catch ex3 As System.IO.IOException
            TextBoxLogWrite("OpenPort Error IOException")
            NoiseDataSave()
            ClosePort()
            TextBoxMainClock.Text = "Com Err"
            MessageBox.Show(My.Resources.MainString9, "info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub

        End Try

        TextBoxLogWrite("OpenPort: " & SerialPortDecoder.PortName)

        ' Only rc2Mode runs the SendOpenCMD handshake; in the other mode the port is used as soon
        ' as it opens. A failed handshake shows "Dec Err" on the clock.
        If Not My.Settings.rc2Mode Then
            'RC3 Br1 Br3
        Else
            'RC2
            If Not SendOpenCMD() Then
                NoiseDataSave()
                SerialPortDecoder.Close()
                ClosePort()
                TextBoxMainClock.Text = "Dec Err"
                Exit Sub
            End If
        End If
        ' Cleared before the timers start, so from here each decoder line is read by DataReceived
        ' and reaches SetDecoderTxt.
        StartupFlg = False

        TimerNoise.Start()

        TimerTimeNow.Start()
        TimerTimeOut.Start()
        LapData.MailTimerStart()

        TabControlMain.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Can run whether or not the port is open, so the OpenPort failure paths and shutdown can all
    ''' call it. The timers stop first, so no poll or noise save runs during the close.
    ''' ChkTimeOutForce runs while StartupFlg is set, so incoming lines are left unread while
    ''' sessions are closed.
    ''' </summary>
    Private Sub ClosePort()
        TimerTimeNow.Enabled = False
        TextBoxMainClock.Text = "00:00:00"

        TimerNoise.Enabled = False
        TimerTimeOut.Enabled = False
        LapData.MailTimerStop()

        StartupFlg = True
        LapData.ChkTimeOutForce()
        If SerialPortDecoder.IsOpen Then
            SerialPortDecoder.Close()
            TextBoxLogWrite("ClosePort")
        End If

        StartupFlg = False
    End Sub

    ''' <summary>
    ''' Blocking handshake run on the UI thread. Each step sends a command and reads lines until the
    ''' expected '$' reply arrives. A '*' reply aborts with a message, and so does a read failure,
    ''' which SerialRead turns into a '*' line. An '@' pass during the repeated command 37 closes
    ''' the port. Returns True only when every step got its reply.
    ''' </summary>
    Private Function SendOpenCMD() As Boolean
        Dim i As Integer
        Dim OpenTime As Integer
        Dim Indata As String

        Do
            'get ID
            SerialWrite("?00")
            ' Reads up to six lines per request; if none of them is a '$' reply, the outer Do
            ' sends "?00" again. The loop has no other exit besides '*' and '$'.
            For i = 0 To 5
                Indata = SerialRead()
                If Indata.Substring(1, 1) = "*" Then
                    'error.No.Connect
                    License.PostPGStatus("Error", "decoder no connect 00", 0, 0, 0, "", "", "")
                    MessageBox.Show(My.Resources.MainString10, "info", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Return False
                End If

                If Indata.Substring(1, 1) = "$" Then
                    Exit Do
                End If
            Next
        Loop

        ' The '$' reply's second field is the decoder id. It is saved to settings and used in
        ' every later command.
        DecoderID = Indata.Split(vbTab)(1)
        My.Settings.decoderID = DecoderID
        My.Settings.Save()
        TextBoxLogWrite("DecoderID=" & DecoderID)

        'reset
        SerialWrite("?;" & DecoderID & ";0;37;0;")
        ' Waits for the '$' reply whose field 3 echoes "37"; other '$' lines are skipped.
        Do
            Indata = SerialRead()
            If Indata.Substring(1, 1) = "*" Then
                'error.No.Connect
                License.PostPGStatus("Error", "decoder no connect 371", 0, 0, 0, "", "", "")
                MessageBox.Show(My.Resources.MainString10, "info", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return False
            End If
            If Indata.Substring(1, 1) = "@" Then
                ClosePort()
                MessageBox.Show("error")
                Return False
            End If
            If Indata.Substring(1, 1) = "$" AndAlso Indata.Split(vbTab)(3) = "37" Then
                Exit Do
            End If
        Loop

        ' Sleeps on the UI thread, so the window does not respond for these 2.5 seconds. The same
        ' command is then sent again and answered the same way.
        System.Threading.Thread.Sleep(2500)

        SerialWrite("?;" & DecoderID & ";0;37;0;")
        Do
            Indata = SerialRead()
            If Indata.Substring(1, 1) = "*" Then
                'error.No.Connect
                License.PostPGStatus("Error", "decoder no connect 372", 0, 0, 0, "", "", "")
                MessageBox.Show(My.Resources.MainString10, "info", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return False
            End If
            If Indata.Substring(1, 1) = "@" Then
                ClosePort()
                MessageBox.Show("error")
                Return False
            End If
            If Indata.Substring(1, 1) = "$" AndAlso Indata.Split(vbTab)(3) = "37" Then
                Exit Do
            End If
        Loop

        '9:Open Cmd
        OpenTime = Now.Second + Now.Minute * 60 + Now.Hour * 3600
        ' Seconds since local midnight; for example, 13:05:30 gives 30 + 5×60 + 13×3600 = 47130.
        SerialWrite("?;" & DecoderID & ";0;9;" & OpenTime.ToString & ";")
        Do
            Indata = SerialRead()
            If Indata.Substring(1, 1) = "*" Then
                'error.No.Connect
                License.PostPGStatus("Error", "decoder no connect 9", 0, 0, 0, "", "", "")
                MessageBox.Show(My.Resources.MainString10, "info", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return False
            End If
            If Indata.Substring(1, 1) = "$" AndAlso Indata.Split(vbTab)(3) = "9" Then
                Exit Do
            End If
        Loop


        'get Ver
        System.Threading.Thread.Sleep(5000)

        ' This request uses tab separators, unlike the semicolon-separated commands above, and
        ' accepts any '$' reply as the answer.
        SerialWrite("?" & vbTab & DecoderID & vbTab & "0" & vbTab & "33" & vbTab & "xBF30")
        Do
            Indata = SerialRead()
            If Indata.Substring(1, 1) = "*" Then
                'error.No.Connect
                License.PostPGStatus("Error", "decoder no connect get ver", 0, 0, 0, "", "", "")
                MessageBox.Show(My.Resources.MainString10, "info", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return False
            End If
            If Indata.Substring(1, 1) = "$" Then
                Exit Do
            End If
        Loop

        Return True

    End Function

    ''' <summary>
    ''' Sends command 37 with value 2 and reads a single reply, which is then discarded.
    ''' </summary>
    Private Sub SendCloseCMD()

        Dim Indata As String

        SerialWrite("?;" & DecoderID & ";0;37;2;")
        Indata = SerialRead()
    End Sub

    ''' <summary>
    ''' Every command starts with Chr(1), and WriteLine appends the CRLF NewLine, so the decoder
    ''' receives one framed line per call.
    ''' </summary>
    Private Sub SerialWrite(ByVal pStr As String)

        SerialPortDecoder.WriteLine(Chr(1) & pStr)

    End Sub

    ''' <summary>
    ''' Any read exception becomes " *Comm Error", whose character at index 1 is '*'. Callers that
    ''' test Substring(1, 1) then take the same path as a decoder error reply. Every line read,
    ''' including that one, is written to the log box.
    ''' </summary>
    Private Function SerialRead() As String
        Dim Indata As String = ""
        Try
            Indata = SerialPortDecoder.ReadLine()

        Catch ex As Exception
            Indata = " *Comm Error"
        End Try
        TextBoxLogWrite("<- " & Indata)

        Return Indata
    End Function

    ''' <summary>
    ''' The timestamp reads hour:minute, a space, then second.millisecond; for example, "09:05
    ''' 07.042".
    ''' </summary>
    Private Sub TextBoxLogWrite(ByVal pStr As String)
        TextBoxLog.AppendText(Now.Hour.ToString("00") & ":" & Now.Minute.ToString("00") & " " & Now.Second.ToString("00") & "." & Now.Millisecond.ToString("000") & " " & pStr & vbCrLf)
    End Sub

    'ノイズタイマーティック
    Private Sub TimerNoise_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerNoise.Tick
        ' Each tick closes one noise block: the current figures are logged, stored and cleared. An
        ' exception is only written to Exception.log.
        Try
            NoiseDataSave()
        Catch ex As Exception
            My.Computer.FileSystem.WriteAllText("Exception.log", "CLapData_NoiseTimer_Timer_Tick " & vbCrLf, True, System.Text.Encoding.ASCII)
        End Try
    End Sub

    'ノイズデータセーブ
    Private Sub NoiseDataSave()
        ' The log line is written before Save and Clear, so it shows the figures of the block
        ' being stored. Clear then starts the next block from empty.
        TextBoxLogWrite("Noise Data Save " & "Last:" & NoiseD.DataLast.ToString & _
                            " Max:" & NoiseD.DataMax.ToString & _
                            " Min:" & NoiseD.DataMin.ToString & _
                            " Ave:" & NoiseD.DataAve.ToString & _
                            " CN:" & NoiseD.DataCont.ToString)

        NoiseD.Save()
        NoiseD.Clear()
    End Sub

    'グリッドクリックイベント
    Private Sub DataGridView1_CellClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles DataGridView1.CellClick

    End Sub

    ''' <summary>
    ''' Header clicks have RowIndex -1 and are ignored. dataGridClicked2 is set so later refreshes
    ''' keep this session row. dataGridClicked3 is cleared so the lap grid of the new session starts
    ''' at its last lap.
    ''' </summary>
    Private Sub DataGridView2_CellClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles DataGridView2.CellClick
        Try

            If e.RowIndex >= 0 Then
                ' Mono raises CellClick before the selection moves: the clicked row is selected
                ' here, as UpdateView3 and UpdateChartLap3 read SelectedRows(0).
                DataGridView2.ClearSelection()
                DataGridView2.Rows(e.RowIndex).Selected = True
                dataGridClicked2 = True
                dataGridClicked3 = False
                UpdateView3(CStr(DataGridView2.Rows(e.RowIndex).Cells("session_id").Value))
                UpdateChartLap3()
            End If
        Catch ex As Exception
            License.PostPGStatus("Error", "DataGridView2_CellClick " & ex.Message, 0, 0, 0, "", "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Keeps the user's lap row through later UpdateView3 refills instead of jumping to the last
    ''' lap.
    ''' </summary>
    Private Sub DataGridView3_CellClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles DataGridView3.CellClick
        Try
            dataGridClicked3 = True
        Catch ex As Exception
            License.PostPGStatus("Error", "DataGridView3_CellClick " & ex.Message, 0, 0, 0, "", "", "")
        End Try
    End Sub

    ''' <summary>
    ''' The dirty flag gates all queries, but the forced garbage collection below runs on every
    ''' tick.
    ''' </summary>
    Private Sub TimerView1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerView1.Tick
        Try
            ' A full collection, a wait for finalizers, then a second collection, which also picks
            ' up objects freed by those finalizers.
            GC.Collect()
            GC.WaitForPendingFinalizers()
            GC.Collect()

            If View1Dirty = False Then
                Exit Sub
            End If

            UpdateView1()
            ' While the selected driver is running ("R"), their sessions are refreshed on every
            ' tick. dataGridUpdateLast allows one more refresh after R clears. With no driver
            ' selected, all detail tables and charts are emptied.
            If DataGridView1.SelectedRows.Count > 0 Then
                If DataGridView1.SelectedRows(0).Cells("R").Value.ToString = "R" Then
                    UpdateView2(CStr(DataGridView1.SelectedRows(0).Cells("TPNum").Value))
                    UpdateChartLap2()
                    dataGridUpdateLast = True
                ElseIf dataGridUpdateLast = True Then
                    UpdateView2(CStr(DataGridView1.SelectedRows(0).Cells("TPNum").Value))
                    UpdateChartLap2()
                    dataGridUpdateLast = False
                End If
            Else
                dataTable1.Clear()
                dataTable2.Clear()
                dataTable3.Clear()
                ChartLap2.Series.Item(0).Points.Clear()
                ChartLap2.Series.Item(1).Points.Clear()
                ChartLap3.Series.Item(0).Points.Clear()
            End If
            ' The session grid's R column holds run_flg as stored, so an open session shows "1"
            ' rather than "R".
            If DataGridView2.SelectedRows.Count > 0 Then
                If DataGridView2.SelectedRows(0).Cells("R").Value.ToString = "1" Then
                    UpdateView3(CStr(DataGridView2.SelectedRows(0).Cells("session_id").Value))
                    UpdateChartLap3()
                End If
            End If

            ' Cleared only here, so an exception inside the refresh leaves the flag set and the
            ' next tick tries again.
            View1Dirty = False
        Catch ex As Exception
            My.Computer.FileSystem.WriteAllText("Exception.log", "TimerView1_Tick " & vbCrLf, True, System.Text.Encoding.ASCII)
        End Try
    End Sub

    ''' <summary>
    ''' When lap.db is absent, LapData.CheckDB runs before the open. SetPassword is called before
    ''' Open because it applies to the connection being opened.
    ''' </summary>
    Private Sub ConOpen()
        If System.IO.File.Exists("lap.db") Then
            con.SetPassword("DB_PASSWORD")
            con.Open()
        Else
            LapData.CheckDB()
            con.SetPassword("DB_PASSWORD")
            con.Open()
        End If
    End Sub

    Private Sub ConClose()
        con.Close()
    End Sub

    ''' <summary>
    ''' Same sequence as ConOpen for noise.db, with NoiseD.CheckDB handling the missing file.
    ''' </summary>
    Private Sub ConOpenNoise()
        If System.IO.File.Exists("noise.db") Then
            conNoise.SetPassword("DB_PASSWORD")
            conNoise.Open()
        Else
            NoiseD.CheckDB()
            conNoise.SetPassword("DB_PASSWORD")
            conNoise.Open()
        End If
    End Sub

    Private Sub ConCloseNoise()
        conNoise.Close()
    End Sub

    ''' <summary>
    ''' Finds the vertical scroll bar among the grid's child controls. Returns True while it holds
    ''' mouse capture, which means the user is dragging it. UpdateView1 then skips the refill, so
    ''' rebinding does not move the rows under the user's pointer.
    ''' </summary>
    Private Function CheckCapturedView1() As Boolean
        Dim vScrollBar As VScrollBar = Nothing
        For Each ctl As Control In DataGridView1.Controls
            If TypeOf ctl Is VScrollBar Then
                vScrollBar = DirectCast(ctl, VScrollBar)
                Exit For 'バーを取得して抜ける
            End If
        Next

        If vScrollBar IsNot Nothing And vScrollBar.Capture = True Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Same test as CheckCapturedView1, for DataGridView2; used by UpdateView2.
    ''' </summary>
    Private Function CheckCapturedView2() As Boolean
        Dim vScrollBar As VScrollBar = Nothing
        For Each ctl As Control In DataGridView2.Controls
            If TypeOf ctl Is VScrollBar Then
                vScrollBar = DirectCast(ctl, VScrollBar)
                Exit For 'バーを取得して抜ける
            End If
        Next

        If vScrollBar IsNot Nothing And vScrollBar.Capture = True Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Same test as CheckCapturedView1, for DataGridView3; used by UpdateView3.
    ''' </summary>
    Private Function CheckCapturedView3() As Boolean
        Dim vScrollBar As VScrollBar = Nothing
        For Each ctl As Control In DataGridView3.Controls
            If TypeOf ctl Is VScrollBar Then
                vScrollBar = DirectCast(ctl, VScrollBar)
                Exit For 'バーを取得して抜ける
            End If
        Next

        If vScrollBar IsNot Nothing And vScrollBar.Capture = True Then
            Return True
        End If
        Return False
    End Function

    'データグリッドの更新処理
    Private Sub UpdateView1()
        ' Builds one row per transponder from session_h, with name and class from m_tp through a
        ' left join. It holds the run count, total laps and R when exactly one session has run_flg
        ' set. BestLap is the smallest best_lap among sessions with laps, in seconds; for example,
        ' 42517 ms shows as 42.517. Sessions with zero laps count toward Run but not toward
        ' BestLap.
        Dim Da As SQLiteDataAdapter
        Dim ViewClass As String
        Dim sqlBase As String
        Dim sqlClass As String
        Dim sqlGroup As String
        Dim sqlOrder As String
        Dim SQL As String
        Dim selectPos As Integer
        Dim i As Integer

        Try
            If CheckCapturedView1() Then
                Exit Sub
            End If

            ' The combo box may hold a DBNull item; that case is treated as "< ALL >".
            If TypeOf ComboBoxMainClassSelect.SelectedItem Is DBNull Then
                ViewClass = "< ALL >"
            Else
                ViewClass = CStr(ComboBoxMainClassSelect.SelectedItem)
            End If

            sqlBase = "select session_h.tp_no TPNum, " & _
                        "m_tp.class Class, " & _
                        "m_tp.driver_name Driver, " & _
                        "count(session_h.session_id) Run, " & _
                        "sum(session_h.laps) Laps, " & _
                        "cast(min(case when session_h.laps=0 then null else session_h.best_lap end) as real)/1000 BestLap, " & _
                        "case when sum(run_flg)=1 then 'R' else '' end R, " & _
                        "m_tp.data_hide hide " & _
                        "from session_h left join m_tp on session_h.tp_no=m_tp.tp_no"

            sqlClass = ""
            sqlGroup = " group by session_h.tp_no"
            sqlOrder = " order by BestLap"

            ' The three filters are all transponders, only running ones, or one class bound
            ' through @class. With the today box ticked, displayData 0 uses SQLite's local date,
            ' and any start time on that day compares greater because it shares the date prefix
            ' and is longer. Other values compare against TodayStr.
            If ViewClass = "< ALL >" Then
                If CheckBoxToday.Checked Then
                    If My.Settings.displayData = 0 Then
                        sqlClass = " where session_h.session_start_time > date('now','localtime')"
                    Else
                        sqlClass = " where session_h.session_start_time > '" & TodayStr & "'"
                    End If
                Else
                    sqlClass = " "
                End If
            ElseIf ViewClass = "< RUN >" Then
                If CheckBoxToday.Checked Then
                    If My.Settings.displayData = 0 Then
                        sqlClass = " where session_h.run_flg = 1 and session_h.session_start_time > date('now','localtime') "
                    Else
                        sqlClass = " where session_h.run_flg = 1 and session_h.session_start_time > '" & TodayStr & "'"
                    End If
                Else
                    sqlClass = " where session_h.run_flg = 1"
                End If
            Else
                If CheckBoxToday.Checked Then
                    If My.Settings.displayData = 0 Then
                        sqlClass = " where class = @class and session_h.session_start_time > date('now','localtime')"
                    Else
                        sqlClass = " where class = @class and session_h.session_start_time > '" & TodayStr & "'"
                    End If
                Else
                    sqlClass = " where class = @class  "
                End If
            End If
            SQL = sqlBase & sqlClass & sqlGroup & sqlOrder

            'secret
            If My.Settings.secretMode = True Then
                ' Wrapping the grouped query filters hidden transponders after aggregation. A null
                ' hide, from a transponder with no m_tp row, counts as visible.
                SQL = "select * from (" & SQL & ") where hide = 0 or hide is null"
            End If

            Da = New SQLiteDataAdapter(SQL, con)
            ' @class is bound only for a specific class, because the sentinel filters do not
            ' contain the parameter.
            If ViewClass <> "< ALL >" AndAlso ViewClass <> "< RUN >" Then
                Da.SelectCommand.Parameters.AddWithValue("@class", ViewClass)
            End If

            ' The refill replaces every row, so the selection is restored by TPNum value rather
            ' than by index. The first visible row is saved to restore the scroll position.
            If (DataGridView1.SelectedRows.Count > 0) Then
                selectPos = CInt(DataGridView1.SelectedRows(0).Cells("TPNum").Value)
            Else
                selectPos = 0
            End If

            i = DataGridView1.FirstDisplayedScrollingRowIndex

            dataTable1.Clear()

            Da.Fill(dataTable1)
            Da.Dispose()
            DataGridView1.DataSource = dataTable1

            ' Column indexes follow the SELECT order: TPNum, Class, Driver, Run, Laps, BestLap, R,
            ' hide. The last one is hidden because it only serves the secret filter.
            DataGridView1.Columns(0).Width = 60
            DataGridView1.Columns(1).Width = 60
            DataGridView1.Columns(2).Width = 90

            DataGridView1.Columns(3).Width = 40
            DataGridView1.Columns(3).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            DataGridView1.Columns(4).Width = 40
            DataGridView1.Columns(4).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            DataGridView1.Columns(5).Width = 55
            DataGridView1.Columns(5).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            DataGridView1.Columns(5).DefaultCellStyle.Format = "##0.000"
            DataGridView1.Columns(6).Width = 15
            DataGridView1.Columns(6).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight

            DataGridView1.Columns(7).Visible = False

            ' If the previously selected transponder is no longer listed, for example after a
            ' class change, the session and lap views are emptied instead of showing a driver who
            ' is not in the grid.
            Dim SelectedFlg As Boolean = False
            For row As Integer = 0 To DataGridView1.Rows.Count - 1
                If DataGridView1.Rows(row).Cells("TPNum").Value = selectPos Then
                    DataGridView1.ClearSelection()
                    DataGridView1.Rows(row).Selected = True
                    SelectedFlg = True
                End If
            Next
            If SelectedFlg = False Then
                dataTable2.Clear()
                dataTable3.Clear()
                ChartLap2.Series.Item(0).Points.Clear()
                ChartLap2.Series.Item(1).Points.Clear()
                ChartLap3.Series.Item(0).Points.Clear()
            End If

            ' The scroll position is restored only when it is still inside the new row count; for
            ' example, a saved row 25 is dropped when only 20 rows remain.
            If i >= 0 And i < DataGridView1.Rows.Count Then
                DataGridView1.FirstDisplayedScrollingRowIndex = i
            End If


            LabelDriverCount.Text = dataTable1.Rows.Count

        Catch ex As Exception
            License.PostPGStatus("Error", "UpdateView1 " & ex.Message, 0, 0, 0, "", "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Selects and scrolls to the first row, in the grid's current order, whose TPNum starts with
    ''' strSearch. The text is used as a regular expression after "^"; for example, "12" matches 12,
    ''' 120 and 1234, whichever comes first.
    ''' </summary>
    Public Sub SearchView1(ByVal strSearch As String)
        For i As Integer = 0 To DataGridView1.Rows.Count - 1
            If Regex.IsMatch(DataGridView1.Rows(i).Cells("TPNum").Value.ToString(), "^" & strSearch) Then
                DataGridView1.ClearSelection()
                DataGridView1.Rows(i).Selected = True
                DataGridView1.FirstDisplayedScrollingRowIndex = i
                Exit For
            End If
        Next i
    End Sub


    Private Sub UpdateView2(ByVal pTPNum As String)
        Dim Da As SQLiteDataAdapter
        Dim SQL As String
        Dim selectPos As Integer
        Dim i As Integer

        Try
            If CheckCapturedView2() Then
                Exit Sub
            End If

            ' RunTime turns session_time in milliseconds into HH:MM:SS plus its last three digits;
            ' for example, 125430 gives 00:02:05.430. AveLap is seconds per lap rounded to 3
            ' places. A session_time of zero or less gets 86400 s added first. For zero laps
            ' SQLite returns NULL for the division, which UpdateChartLap3 handles.
            If CheckBoxToday.Checked Then
                If My.Settings.displayData = 0 Then
                    SQL = "select session_id, " & _
                            "session_start_time StartTime, " & _
                            "laps Laps, " & _
                            "substr(datetime(session_time/1000,'unixepoch'), -8,8)|| '.' || substr(substr(session_time, -3,3)||'00', 1,3) RunTime, " & _
                            "cast(best_lap as real)/1000 BestLap, " & _
                            "best_lap_at at, " & _
                            "case when  session_time > 0 then round(cast(session_time as real)/1000/laps, 3) else round((cast(session_time as real)/1000+86400)/laps, 3) end AveLap, " & _
                            "run_flg R " & _
                          "from session_h " & _
                          "where tp_no=@tpno and session_start_time > date('now', 'localtime') order by session_id"

                Else
                    SQL = "select session_id, " & _
                            "session_start_time StartTime, " & _
                            "laps Laps, " & _
                            "substr(datetime(session_time/1000,'unixepoch'), -8,8)|| '.' || substr(substr(session_time, -3,3)||'00', 1,3) RunTime, " & _
                            "cast(best_lap as real)/1000 BestLap, " & _
                            "best_lap_at at, " & _
                            "case when session_time > 0 then round(cast(session_time as real)/1000/laps, 3) else round((cast(session_time as real)/1000+86400)/laps, 3) end AveLap, " & _
                            "run_flg R " & _
                          "from session_h where " & _
                          "tp_no=@tpno and session_start_time > '" & TodayStr & "' order by session_id"
                End If
            Else
                SQL = "select session_id, " & _
                            "session_start_time StartTime, " & _
                            "laps Laps, " & _
                            "substr(datetime(session_time/1000,'unixepoch'), -8,8)|| '.' || substr(substr(session_time, -3,3)||'00', 1,3) RunTime, " & _
                            "cast(best_lap as real)/1000 BestLap, " & _
                            "best_lap_at at, " & _
                            "case when  session_time > 0 then round(cast(session_time as real)/1000/laps, 3) else round((cast(session_time as real)/1000+86400)/laps, 3) end AveLap, " & _
                            "run_flg R " & _
                          "from session_h where tp_no=@tpno order by session_id"

            End If
            Da = New SQLiteDataAdapter(SQL, con)
            Da.SelectCommand.Parameters.AddWithValue("@tpno", pTPNum)

            ' The saved index and scroll row are used again below only when the user has clicked a
            ' session row.
            If (DataGridView2.SelectedRows.Count > 0) Then
                selectPos = DataGridView2.SelectedRows(0).Index
            End If
            i = DataGridView2.FirstDisplayedScrollingRowIndex

            dataTable2.Clear()

            Da.Fill(dataTable2)
            Da.Dispose()
            DataGridView2.DataSource = dataTable2

            DataGridView2.Columns(0).Visible = False

            DataGridView2.Columns(1).Width = 112

            DataGridView2.Columns(2).Width = 35
            DataGridView2.Columns(2).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight

            DataGridView2.Columns(3).Width = 80
            DataGridView2.Columns(3).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight

            DataGridView2.Columns(4).Width = 55
            DataGridView2.Columns(4).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            DataGridView2.Columns(4).DefaultCellStyle.Format = "##0.000"

            DataGridView2.Columns(5).Width = 20
            DataGridView2.Columns(5).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight

            DataGridView2.Columns(6).Width = 55
            DataGridView2.Columns(6).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            DataGridView2.Columns(6).DefaultCellStyle.Format = "##0.000"

            DataGridView2.Columns(7).Visible = False


            ' A clicked row is restored by index. If the index no longer exists, the catch selects
            ' the last row instead. Without a click the last row, the newest session by
            ' session_id, is selected so a live session stays in view.
            If dataGridClicked2 Then
                Try
                    DataGridView2.ClearSelection()
                    DataGridView2.Rows(selectPos).Selected = True
                    If i >= 0 And i < DataGridView2.Rows.Count Then
                        DataGridView2.FirstDisplayedScrollingRowIndex = i
                    End If
                Catch ex As Exception
                    DataGridView2.ClearSelection()
                    DataGridView2.Rows(DataGridView2.Rows.Count - 1).Selected = True
                    DataGridView2.FirstDisplayedScrollingRowIndex = DataGridView2.Rows.Count - 1
                End Try
            Else
                DataGridView2.ClearSelection()
                DataGridView2.Rows(DataGridView2.Rows.Count - 1).Selected = True
                DataGridView2.FirstDisplayedScrollingRowIndex = DataGridView2.Rows.Count - 1

            End If

            ' Sorting is turned off so rows stay in session_id order. Both the restore by index
            ' and the choice of the last row as the newest depend on that order.
            For Each C As DataGridViewColumn In DataGridView2.Columns
                C.SortMode = DataGridViewColumnSortMode.NotSortable
            Next

        Catch ex As Exception
            License.PostPGStatus("Error", "UpdateView2 " & ex.Message, 0, 0, 0, "", "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Lists the laps of one session in lap order. Diff is the lap time minus the session's best
    ''' lap, in seconds, and stays empty for a zero lap time. Stat shows OK or NG from error_flg.
    ''' PassTime and Diff are fetched but hidden. Selection restore works as in UpdateView2, using
    ''' dataGridClicked3.
    ''' </summary>
    Private Sub UpdateView3(ByVal pSessionID As String)
        Dim Da As SQLiteDataAdapter
        Dim SQL As String
        Dim selectPos As Integer
        Dim i As Integer
        Dim prevCount As Integer


        Try
            If CheckCapturedView3() Then
                Exit Sub
            End If

            SQL = "select " & _
                    "substr(datetime(d.pass_time/1000,'unixepoch'), -8,8) PassTime, " & _
                    "d.lap Lap, " & _
                    "substr(datetime(d.session_time/1000,'unixepoch'), -8,8)|| '.' || substr(substr(d.session_time, -3,3)||'00', 1,3) Time, " & _
                    "cast(d.lap_time as real)/1000 LapTime, " & _
                    "case when d.lap_time = 0 then null else cast(d.lap_time - h.best_lap as real)/1000 end Diff, " & _
                    "d.hit Str, d.count Hit, " & _
                    "case when d.error_flg=0 then 'OK' else 'NG' end Stat " & _
                    "from session_d d, session_h h where d.session_id=h.session_id and d.session_id=@sid order by lap"

            Da = New SQLiteDataAdapter(SQL, con)
            Da.SelectCommand.Parameters.AddWithValue("@sid", CLng(pSessionID))

            If (DataGridView3.SelectedRows.Count > 0) Then
                selectPos = DataGridView3.SelectedRows(0).Index
            End If
            i = DataGridView3.FirstDisplayedScrollingRowIndex

            prevCount = dataTable3.Rows.Count

            dataTable3.Clear()

            Da.Fill(dataTable3)
            Da.Dispose()
            DataGridView3.DataSource = dataTable3

            DataGridView3.Columns(0).Visible = False
            DataGridView3.Columns(1).Width = 35
            DataGridView3.Columns(1).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            DataGridView3.Columns(2).Width = 80
            DataGridView3.Columns(2).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            DataGridView3.Columns(3).Width = 55
            DataGridView3.Columns(3).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            DataGridView3.Columns(3).DefaultCellStyle.Format = "##0.000"
            DataGridView3.Columns(4).Visible = False
            DataGridView3.Columns(4).Width = 40
            DataGridView3.Columns(4).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            DataGridView3.Columns(4).DefaultCellStyle.Format = "##0.000"
            DataGridView3.Columns(5).Width = 40
            DataGridView3.Columns(5).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            DataGridView3.Columns(6).Width = 40
            DataGridView3.Columns(6).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            DataGridView3.Columns(7).Width = 40
            DataGridView3.Columns(7).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight

            If dataGridClicked3 Then
                Try
                    DataGridView3.ClearSelection()
                    DataGridView3.Rows(selectPos).Selected = True
                    If i >= 0 And i < DataGridView3.Rows.Count Then
                        DataGridView3.FirstDisplayedScrollingRowIndex = i
                    End If
                Catch ex As Exception
                    DataGridView3.ClearSelection()
                    DataGridView3.Rows(DataGridView3.Rows.Count - 1).Selected = True
                    DataGridView3.FirstDisplayedScrollingRowIndex = DataGridView3.Rows.Count - 1

                End Try
            Else
                DataGridView3.ClearSelection()
                DataGridView3.Rows(DataGridView3.Rows.Count - 1).Selected = True
                DataGridView3.FirstDisplayedScrollingRowIndex = DataGridView3.Rows.Count - 1
            End If

            For Each C As DataGridViewColumn In DataGridView3.Columns
                C.SortMode = DataGridViewColumnSortMode.NotSortable
            Next

            ' Highlights the lap whose row index equals the best_lap_at value of the selected
            ' session row. This matches the right lap when laps are numbered 0, 1, 2 and so on
            ' without gaps, so that row index equals lap number.
            DataGridView3.Rows(DataGridView2.SelectedRows(0).Cells("at").Value).Cells("LapTime").Style.BackColor = Color.Yellow

        Catch ex As Exception
            License.PostPGStatus("Error", "UpdateView3 " & ex.Message, 0, 0, 0, "", "", "")
        End Try

    End Sub

    ''' <summary>
    ''' Draws one point per session in series 0 (best lap) and series 1 (average lap), both taken
    ''' from dataTable2. Sessions whose BestLap is not above zero are left out of both series.
    ''' </summary>
    Private Sub UpdateChartLap2()
        Dim i As Integer
        Try
            ChartLap2.Series.Item(0).Points.Clear()
            ChartLap2.Series.Item(1).Points.Clear()

            For i = 0 To dataTable2.Rows.Count - 1
                If dataTable2.Rows(i).Item("BestLap") > 0 Then
                    ChartLap2.Series.Item(0).Points.Add(dataTable2.Rows(i).Item("BestLap"))
                    ChartLap2.Series.Item(1).Points.Add(dataTable2.Rows(i).Item("AveLap"))
                End If
            Next

        Catch ex As Exception
            License.PostPGStatus("Error", "UpdateChartLap2 " & ex.Message, 0, 0, 0, "", "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Scales the Y axis from the selected session row, plots the lap times from dataTable3 and
    ''' computes their spread around the session average. UpdateView3MissCheck then uses that spread
    ''' to colour slow laps.
    ''' </summary>
    Private Sub UpdateChartLap3()
        Dim i As Integer
        Dim AvLap As Double
        Dim bestLap As Double
        Dim LapRange As Double
        Dim sigma As Double
        Dim phai As Double

        Try
            ChartLap3.Series.Item(0).Points.Clear()
            If dataTable3.Rows.Count > 0 Then
                bestLap = CDbl(DataGridView2.SelectedRows(0).Cells("BestLap").Value)
                ' AveLap is NULL for a session with zero laps; 0 is used instead.
                If DataGridView2.SelectedRows(0).Cells("AveLap").Value Is DBNull.Value Then
                    AvLap = 0
                Else
                    AvLap = CDbl(DataGridView2.SelectedRows(0).Cells("AveLap").Value)
                End If

                ' The interval follows the gap between average and best, doubled. For example,
                ' best 42.517 and average 43.3 give 1.566, so the interval is 0.5. Minimum is
                ' floor(42.517 / 0.5) × 0.5 = 42.5 and maximum is 42.5 + 5 × 0.5 = 45.0. A range
                ' above 15 sets the interval to 0 and the limits to NaN, leaving the chart to
                ' scale itself.
                LapRange = (AvLap - bestLap) * 2
                If LapRange <= 1 Then
                    ChartLap3.ChartAreas(0).AxisY.Interval = 0.2
                ElseIf LapRange <= 2.5 Then
                    ChartLap3.ChartAreas(0).AxisY.Interval = 0.5
                ElseIf LapRange <= 5 Then
                    ChartLap3.ChartAreas(0).AxisY.Interval = 1
                ElseIf LapRange <= 10 Then
                    ChartLap3.ChartAreas(0).AxisY.Interval = 2
                ElseIf LapRange <= 15 Then
                    ChartLap3.ChartAreas(0).AxisY.Interval = 3
                Else
                    ChartLap3.ChartAreas(0).AxisY.Interval = 0
                End If

                If ChartLap3.ChartAreas(0).AxisY.Interval = 0 Then
                    ChartLap3.ChartAreas(0).AxisY.Minimum = Double.NaN
                    ChartLap3.ChartAreas(0).AxisY.Maximum = Double.NaN
                Else
                    ChartLap3.ChartAreas(0).AxisY.Minimum = Math.Floor(bestLap / ChartLap3.ChartAreas(0).AxisY.Interval) * ChartLap3.ChartAreas(0).AxisY.Interval
                    ChartLap3.ChartAreas(0).AxisY.Maximum = ChartLap3.ChartAreas(0).AxisY.Minimum + ChartLap3.ChartAreas(0).AxisY.Interval * 5
                End If

            End If


            Dim total As Double
            ' Row 0 is skipped, so lap 0 is neither plotted nor counted. Deviations are taken from
            ' the session's AveLap, not from the mean of the plotted laps. For laps 43, 44 and 42
            ' with AvLap 43, the total is 0 + 1 + 1 = 2, sigma is 2/3 and phai is about 0.816.
            For i = 1 To dataTable3.Rows.Count - 1

                ChartLap3.Series.Item(0).Points.Add(dataTable3.Rows(i).Item("LapTime"))
                total += ((dataTable3.Rows(i).Item("LapTime") - AvLap) * (dataTable3.Rows(i).Item("LapTime") - AvLap))
            Next
            sigma = total / (dataTable3.Rows.Count - 1)

            phai = Math.Sqrt(sigma)
            UpdateView3MissCheck(phai, AvLap)
        Catch ex As Exception
            License.PostPGStatus("Error", "UpdateChartLap3 " & ex.Message, 0, 0, 0, "", "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Colours the LapTime cell (column 3) of rows 1 onward. A lap above average plus phai turns
    ''' pink; a lap more than 10 % above average turns red, and red wins because it is checked
    ''' second. With average 43 and phai 0.8, a 44.0 lap is pink and a 48.0 lap is red.
    ''' </summary>
    Public Sub UpdateView3MissCheck(ByVal pPhai As Double, ByVal pAvLap As Double)
        Dim i As Integer
        For i = 1 To dataTable3.Rows.Count - 1
            If dataTable3.Rows(i).Item("LapTime") > pAvLap + pPhai Then
                DataGridView3.Item(3, i).Style.BackColor = Color.Pink
            End If
            If dataTable3.Rows(i).Item("LapTime") > pAvLap + pAvLap * 0.1 Then
                DataGridView3.Item(3, i).Style.BackColor = Color.Red
            End If
        Next i
    End Sub

    ''' <summary>
    ''' The optional name-registration password works like the shutdown one: a wrong or cancelled
    ''' password stops here. FormTP opens for the selected transponder in non-admin mode, and the
    ''' grids are marked dirty afterwards so an edited name or class appears.
    ''' </summary>
    Private Sub ShowTPMaster()
        Try
            If My.Settings.registNamePasswd Then
                If DialogConfigPasswd.ShowDialog() = Windows.Forms.DialogResult.OK Then
                    If DialogConfigPasswd.TextBoxPassword.Text <> My.Settings.configPasswd Then
                        MsgBox(My.Resources.MainString1, MsgBoxStyle.Information)
                        License.PostPGStatus("Error", "ShowTPMaster Password", 0, 0, 0, "", "", "")
                        Exit Sub
                    End If
                Else
                    Exit Sub
                End If
            End If

            If DataGridView1.SelectedRows.Count > 0 Then
                FormTP.SetTPNum(DataGridView1.SelectedRows(0).Cells("TPNum").Value.ToString)
                FormTP.mAdminMode = False
                FormTP.ShowDialog()
                View1Dirty = True
            End If

        Catch ex As Exception
            License.PostPGStatus("Error", "ShowTPMaster " & ex.Message, 0, 0, 0, "", "", "")
        End Try


    End Sub

    Private Sub RegisterNameToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RegisterNameToolStripMenuItem.Click
        ShowTPMaster()
    End Sub

    ''' <summary>
    ''' Each interval sends the poll command. An exception is written to the log box and
    ''' Exception.log but not posted.
    ''' </summary>
    Private Sub TimerTimeOut_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerTimeOut.Tick
        Try
            ' The decoder's replies to command 10 are handled in SetDecoderTxt.
            SerialWrite("?;" & DecoderID & ";0;10;")
        Catch ex As Exception
            TextBoxLogWrite("-> TimerTimeOut_Tick Exception")
            My.Computer.FileSystem.WriteAllText("Exception.log", "TimerTimeOut_Tick " & vbCrLf, True, System.Text.Encoding.ASCII)
        End Try

    End Sub

    ''' <summary>
    ''' Editing is refused while the selected session is running (R "1") or for lap 0. After FormLap
    ''' closes, every view is rebuilt in dependency order. The driver grid is refilled, the driver
    ''' reselected by prefix search, then sessions, then laps, because each later step reads the
    ''' selection that the earlier step set.
    ''' </summary>
    Private Sub ShowLapEdit()
        Dim strTp As String
        Try
            If DataGridView1.SelectedRows.Count > 0 Then
                strTp = DataGridView1.SelectedRows(0).Cells("TPNum").Value.ToString
            Else
                strTp = ""
            End If
            If DataGridView3.SelectedRows.Count > 0 Then
                If DataGridView2.SelectedRows(0).Cells("R").Value = "1" Then
                    MsgBox(My.Resources.MainString11, MsgBoxStyle.Information, "LAP Edit")
                    Exit Sub
                End If

                If DataGridView3.SelectedRows(0).Cells("Lap").Value = "0" Then
                    MsgBox(My.Resources.MainString12, MsgBoxStyle.Information, "LAP Edit")
                    Exit Sub
                End If

                FormLap.SetLap(DataGridView2.SelectedRows(0).Cells("session_id").Value.ToString, DataGridView3.SelectedRows(0).Cells("Lap").Value.ToString)
                FormLap.ShowDialog()

                UpdateView1()
                SearchView1(strTp)
                UpdateView2(strTp)
                UpdateChartLap2()
                UpdateView3(DataGridView2.SelectedRows(0).Cells("session_id").Value.ToString)
                UpdateChartLap3()
            End If

        Catch ex As Exception
            License.PostPGStatus("Error", "ShowLapEdit " & ex.Message, 0, 0, 0, "", "", "")
        End Try

    End Sub

    Private Sub ContextMenuStripDataGridView3_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ContextMenuStripDataGridView3.Click
        ShowLapEdit()
    End Sub

    ''' <summary>
    ''' The config password is always required here, unlike the optional shutdown and name
    ''' passwords. A correct one opens FormConfig, then marks the grids dirty and posts CONFIG
    ''' CLOSE. The status box visibility is re-read from lapMail however the dialog ended.
    ''' </summary>
    Private Sub ButtonConfig_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonConfig.Click
        Try
            If DialogConfigPasswd.ShowDialog() = Windows.Forms.DialogResult.OK Then
                If DialogConfigPasswd.TextBoxPassword.Text = My.Settings.configPasswd Then
                    FormConfig.ShowDialog()

                    View1Dirty = True
                    License.PostPGStatus("PG", "CONFIG CLOSE", LapData.GetCntDriver, LapData.GetCntRun, LapData.GetCntLap, LapData.GetParam("UserName"), LapData.GetParam("LicensePlan"), LapData.GetParam("ExpireDate"))
                Else
                    MsgBox(My.Resources.MainString1, MsgBoxStyle.Information)
                    License.PostPGStatus("Error", "Config Password", 0, 0, 0, "", "", "")
                End If
            End If

            TextBoxNetStatus.Visible = My.Settings.lapMail

        Catch ex As Exception
            License.PostPGStatus("Error", "ButtonConfig_Click " & ex.Message, 0, 0, 0, "", "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Calls the tick directly so the changed today filter applies at once rather than on the next
    ''' interval.
    ''' </summary>
    Private Sub CheckBoxToday_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBoxToday.Click
        Try
            View1Dirty = True
            TimerView1_Tick(Me, e)
        Catch ex As Exception
            License.PostPGStatus("Error", "CheckBoxToday_Click " & ex.Message, 0, 0, 0, "", "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Mails the selected session through LapMailNow only when lapMail is on. The success or
    ''' failure message follows LapMailNow's result.
    ''' </summary>
    Private Sub ToolStripMenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripMenuItem1.Click
        Try
            If DataGridView2.SelectedRows.Count > 0 Then
                If My.Settings.lapMail = True Then
                    If LapData.LapMailNow(CInt(DataGridView2.SelectedRows(0).Cells("session_id").Value)) Then
                        MsgBox(My.Resources.MainString13, MsgBoxStyle.Information, "Lap Mail")
                    Else
                        MsgBox(My.Resources.MainString14 & Chr(13) & My.Resources.MainString15, MsgBoxStyle.Information, "Lap Mail")
                    End If
                Else
                    MsgBox(My.Resources.MainString16, MsgBoxStyle.Information, "Lap Mail")
                End If
            End If

        Catch ex As Exception
            License.PostPGStatus("Error", "ToolStripMenuItem1_Click " & ex.Message, 0, 0, 0, "", "", "")
        End Try

    End Sub

    ''' <summary>
    ''' SQLite integer columns arrive as Int64, so the Str and Hit tests check for Int64 and skip
    ''' empty cells. Str below 100, Hit below 10 and Stat NG are painted red.
    ''' </summary>
    Private Sub DataGridView3_CellFormatting(ByVal sender As Object, ByVal e As DataGridViewCellFormattingEventArgs) Handles DataGridView3.CellFormatting
        Dim myGrid As DataGridView
        myGrid = CType(sender, DataGridView)
        If myGrid.Columns(e.ColumnIndex).Name = "Stat" AndAlso TypeOf e.Value Is String Then
            Dim Stat As String = CStr(e.Value)
            If Stat = "NG" Then
                e.CellStyle.BackColor = Color.Red
            End If
        End If

        If myGrid.Columns(e.ColumnIndex).Name = "Str" AndAlso TypeOf e.Value Is Int64 Then
            Dim Str As Integer = CInt(e.Value)
            If Str < 100 Then
                e.CellStyle.BackColor = Color.Red
            End If
        End If

        If myGrid.Columns(e.ColumnIndex).Name = "Hit" AndAlso TypeOf e.Value Is Int64 Then
            Dim Hit As Integer = CInt(e.Value)
            If Hit < 10 Then
                e.CellStyle.BackColor = Color.Red
            End If
        End If

    End Sub

    ''' <summary>
    ''' Draws one line per driver. The first query builds the same per-transponder summary as
    ''' UpdateView1, filtered by the chosen date and class. For each summary row, a second query
    ''' fetches that driver's sessions, and each session with a positive best lap becomes a point at
    ''' its start time.
    ''' </summary>
    Private Sub ButtonBLChart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonBLChartUpdate.Click
        Dim i As Integer
        Dim j As Integer
        Dim DA As SQLiteDataAdapter
        Dim sql As String
        Dim sqlClass As String
        Dim sqlDate As String
        Dim sqlSort As String

        Try
            If ComboBoxBestLapClassSelect.Text = "< ALL >" Then
                sqlClass = ""
            Else
                sqlClass = " and class=@class "
            End If

            sqlSort = ""

            ' Here the hide filter sits inside the WHERE clause, before grouping, unlike the outer
            ' filter UpdateView1 wraps around its query.
            If My.Settings.secretMode = True Then
                sqlSort = " and (m_tp.data_hide = 0 or m_tp.data_hide is null)"
            End If

            If ComboBoxBestLapDateSelect.Text = "< Today >" Then
                If My.Settings.displayData = 0 Then
                    sql = "select session_h.tp_no TPNum, " & _
                                "m_tp.class Class, " & _
                                "m_tp.driver_name Driver, " & _
                                "count(session_h.session_id) Run, " & _
                                "sum(session_h.laps) Laps, " & _
                                "cast(min(case when session_h.laps=0 then null else session_h.best_lap end) as real)/1000 BestLap, " & _
                                "case when sum(run_flg)=1 then 'R' else '' end R " & _
                                "from session_h left join m_tp on session_h.tp_no=m_tp.tp_no where session_h.session_start_time > date('now', 'localtime') " & sqlClass & sqlSort & " group by session_h.tp_no order by BestLap"
                Else
                    sql = "select session_h.tp_no TPNum, " & _
                                "m_tp.class Class, " & _
                                "m_tp.driver_name Driver, " & _
                                "count(session_h.session_id) Run, " & _
                                "sum(session_h.laps) Laps, " & _
                                "cast(min(case when session_h.laps=0 then null else session_h.best_lap end) as real)/1000 BestLap, " & _
                                "case when sum(run_flg)=1 then 'R' else '' end R " & _
                                "from session_h left join m_tp on session_h.tp_no=m_tp.tp_no where session_h.session_start_time > '" & TodayStr & "'  " & sqlClass & sqlSort & " group by session_h.tp_no order by BestLap"
                End If

            Else
                sql = "select session_h.tp_no TPNum, " & _
                            "m_tp.class Class, " & _
                            "m_tp.driver_name Driver, " & _
                            "count(session_h.session_id) Run, " & _
                            "sum(session_h.laps) Laps, " & _
                            "cast(min(case when session_h.laps=0 then null else session_h.best_lap end) as real)/1000 BestLap, " & _
                            "case when sum(run_flg)=1 then 'R' else '' end R " & _
                            "from session_h left join m_tp on session_h.tp_no=m_tp.tp_no where date(session_h.session_start_time) = @date  " & sqlClass & sqlSort & " group by session_h.tp_no order by BestLap"
            End If

            DA = New SQLiteDataAdapter(sql, con)
            If ComboBoxBestLapClassSelect.Text <> "< ALL >" Then
                DA.SelectCommand.Parameters.AddWithValue("@class", ComboBoxBestLapClassSelect.Text)
            End If
            If ComboBoxBestLapDateSelect.Text <> "< Today >" Then
                DA.SelectCommand.Parameters.AddWithValue("@date", ComboBoxBestLapDateSelect.Text)
            End If
            dataTableBL1.Clear()
            DA.Fill(dataTableBL1)
            DA.Dispose()

            ChartBL.Series.Clear()

            ' Each pass reuses dataTableBL2. The series is added by loop index after Series.Clear,
            ' so Series(i) refers to the series just added.
            For i = 0 To dataTableBL1.Rows.Count - 1
                If ComboBoxBestLapDateSelect.Text = "< Today >" Then
                    If My.Settings.displayData = 0 Then
                        sql = "select session_start_time StartTime, cast(best_lap as real)/1000 BestLap, best_lap_at at, round(cast(session_time as real)/1000/laps, 3) AveLap from session_h where tp_no=@tpno and session_start_time > date('now', 'localtime') order by session_id"
                    Else
                        sql = "select session_start_time StartTime, cast(best_lap as real)/1000 BestLap, best_lap_at at, round(cast(session_time as real)/1000/laps, 3) AveLap from session_h where tp_no=@tpno  and session_start_time > '" & TodayStr & "' order by session_id"
                    End If

                Else
                    sql = "select session_start_time StartTime, cast(best_lap as real)/1000 BestLap, best_lap_at at, round(cast(session_time as real)/1000/laps, 3) AveLap from session_h where tp_no=@tpno and date(session_h.session_start_time) = @date order by session_id"
                End If
                DA = New SQLiteDataAdapter(sql, con)
                DA.SelectCommand.Parameters.AddWithValue("@tpno", dataTableBL1.Rows(i)("TPNum").ToString)
                If ComboBoxBestLapDateSelect.Text <> "< Today >" Then
                    DA.SelectCommand.Parameters.AddWithValue("@date", ComboBoxBestLapDateSelect.Text)
                End If
                dataTableBL2.Clear()
                DA.Fill(dataTableBL2)
                DA.Dispose()

                ChartBL.Series.Add(CStr(i))
                ChartBL.Series(i).ChartType = DataVisualization.Charting.SeriesChartType.Line


                ' The legend uses the driver name, or the transponder number when the name is NULL
                ' or empty. DBNull is tested first, before the comparison with an empty string.
                If TypeOf dataTableBL1.Rows(i)("Driver") Is DBNull Then
                    ChartBL.Series(i).LegendText = dataTableBL1.Rows(i)("TPNum").ToString

                ElseIf dataTableBL1.Rows(i)("Driver") = "" Then
                    ChartBL.Series(i).LegendText = dataTableBL1.Rows(i)("TPNum").ToString
                Else
                    ChartBL.Series(i).LegendText = dataTableBL1.Rows(i)("Driver").ToString
                End If

                For j = 0 To dataTableBL2.Rows.Count - 1
                    If dataTableBL2.Rows(j).Item("BestLap") > 0 Then
                        ChartBL.Series(i).Points.AddXY(Date.ParseExact(CStr(dataTableBL2.Rows(j)("StartTime")), "yyyy-MM-dd HH:mm:ss", Nothing), dataTableBL2.Rows(j).Item("BestLap"))
                    End If

                Next
            Next

            ' lapMin is in milliseconds and the range box in seconds; for example, 40000 and "10"
            ' give a Y axis from 40 to 50.
            ChartBL.ChartAreas(0).AxisY.Minimum = My.Settings.lapMin / 1000
            ChartBL.ChartAreas(0).AxisY.Maximum = ChartBL.ChartAreas(0).AxisY.Minimum + CInt(ComboBoxBestLapChartRange.Text)

        Catch ex As Exception
            License.PostPGStatus("Error", "ButtonBLChart_Click " & ex.Message, 0, 0, 0, "", "", "")
        End Try
    End Sub

    ''' <summary>
    ''' One-shot timer: the first tick after AddMarquee stops it and clears the marquee text.
    ''' </summary>
    Private Sub TimerMarquee_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerMarquee.Tick
        Try
            TimerMarquee.Stop()
            TextBoxMarquee.Clear()
        Catch ex As Exception
            My.Computer.FileSystem.WriteAllText("Exception.log", "TimerMarquee_Tick " & vbCrLf, True, System.Text.Encoding.ASCII)
        End Try

    End Sub

    ''' <summary>
    ''' Shows a message with a leading space and restarts TimerMarquee, so the text stays up for one
    ''' timer interval.
    ''' </summary>
    Public Sub AddMarquee(ByVal pColor As Color, ByVal pText As String)
        TextBoxMarquee.Text = " " & pText
        TextBoxMarquee.ForeColor = pColor
        TimerMarquee.Start()
    End Sub


    ''' <summary>
    ''' Keeps only the five most recent passes. The new row is added first, then the oldest removed
    ''' once there are six. ClearSelection stops the newest row from appearing selected.
    ''' </summary>
    Public Sub PrintPassing(ByVal pClassName As String, ByVal pDriverName As String, ByVal pLapTime As Double)
        ' Height 36 overrides the designer's 21 for rows added from here on; Mono draws the 20-pt
        ' name and time only in rows this tall.
        DataGridViewPass.RowTemplate.Height = 36
        DataGridViewPass.Rows.Add(pClassName, pDriverName, pLapTime.ToString("0.000"))
        If DataGridViewPass.Rows.Count > 5 Then
            DataGridViewPass.Rows.RemoveAt(0)
        End If
        DataGridViewPass.ClearSelection()
    End Sub

    ''' <summary>
    ''' Marks transponders that are running, R = "R", in pink.
    ''' </summary>
    Private Sub DataGridView1_CellFormatting(ByVal sender As Object, ByVal e As DataGridViewCellFormattingEventArgs) Handles DataGridView1.CellFormatting
        Dim myGrid As DataGridView
        myGrid = CType(sender, DataGridView)
        If myGrid.Columns(e.ColumnIndex).Name = "R" AndAlso TypeOf e.Value Is String Then
            Dim R As String = CStr(e.Value)
            If R = "R" Then
                e.CellStyle.BackColor = Color.Pink
            End If
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the class list on every mouse down from classes that have sessions in the chosen
    ''' date range, so the list always matches the current date choice. Rows with a NULL or empty
    ''' class are dropped.
    ''' </summary>
    Private Sub ComboBoxBestLapClassSelect_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles ComboBoxBestLapClassSelect.MouseDown
        Dim DA As SQLiteDataAdapter
        Dim sql As String
        Dim i As Integer
        Try
            If ComboBoxBestLapDateSelect.Text = "< Today >" Then
                If My.Settings.displayData = 0 Then
                    sql = "select m_tp.class, count(*) from session_h left join m_tp on session_h.tp_no=m_tp.tp_no where session_start_time > date('now', 'localtime') group by m_tp.class"
                Else
                    sql = "select m_tp.class, count(*) from session_h left join m_tp on session_h.tp_no=m_tp.tp_no where session_start_time > '" & TodayStr & "' group by m_tp.class"
                End If
            Else
                sql = "select m_tp.class, count(*) from session_h left join m_tp on session_h.tp_no=m_tp.tp_no where date(session_h.session_start_time) = @date group by m_tp.class"
            End If

            DA = New SQLiteDataAdapter(sql, con)
            If ComboBoxBestLapDateSelect.Text <> "< Today >" Then
                DA.SelectCommand.Parameters.AddWithValue("@date", ComboBoxBestLapDateSelect.Text)
            End If
            dataTableBL0.Clear()
            DA.Fill(dataTableBL0)
            DA.Dispose()

            ComboBoxBestLapClassSelect.Items.Clear()
            ComboBoxBestLapClassSelect.Items.Add("< ALL >")
            For i = 0 To dataTableBL0.Rows.Count - 1
                If dataTableBL0.Rows(i)("class").ToString <> "" Then
                    ComboBoxBestLapClassSelect.Items.Add(dataTableBL0.Rows(i)("class"))
                End If
            Next

        Catch ex As Exception
            License.PostPGStatus("Error", "ComboBoxBestLapClassSelect_MouseDown " & ex.Message, 0, 0, 0, "", "", "")
        End Try
    End Sub

    Private Sub ComboBoxBestLapDateSelect_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles ComboBoxBestLapDateSelect.MouseDown
        Dim DA As SQLiteDataAdapter
        Dim sql As String
        Dim i As Integer

        Try
            sql = "select date(session_start_time) s_date, count(*) from session_h where date(session_start_time) > date('now','localtime', '-" & My.Settings.chartRange.ToString & " days') group by date(session_start_time)"

            DA = New SQLiteDataAdapter(sql, con)
            dataTableBL0.Clear()
            DA.Fill(dataTableBL0)
            DA.Dispose()

            ComboBoxBestLapDateSelect.Items.Clear()
            ComboBoxBestLapDateSelect.Items.Add("< Today >")
            For i = 0 To dataTableBL0.Rows.Count - 1
                ComboBoxBestLapDateSelect.Items.Add(dataTableBL0.Rows(i)("s_date"))
            Next

        Catch ex As Exception
            License.PostPGStatus("Error", "ComboBoxBestLapDateSelect_MouseDown " & ex.Message, 0, 0, 0, "", "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Classes come from SQL that already excludes NULL and empty names. "&lt; ALL &gt;" and "&lt;
    ''' RUN &gt;" are added first, matching the sentinels tested in UpdateView1.
    ''' </summary>
    Private Sub ComboBoxMainClassSelect_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles ComboBoxMainClassSelect.MouseDown
        Dim DA As SQLiteDataAdapter
        Dim sql As String
        Dim i As Integer
        Try
            If CheckBoxToday.Checked Then
                If My.Settings.displayData = 0 Then
                    sql = "select m_tp.class, count(*) from session_h left join m_tp on session_h.tp_no=m_tp.tp_no where m_tp.class not null and m_tp.class<>'' and session_start_time > date('now', 'localtime') group by m_tp.class"
                Else
                    sql = "select m_tp.class, count(*) from session_h left join m_tp on session_h.tp_no=m_tp.tp_no where m_tp.class not null and m_tp.class<>'' and session_start_time > '" & TodayStr & "' group by m_tp.class"
                End If
            Else
                sql = "select m_tp.class, count(*) from session_h left join m_tp on session_h.tp_no=m_tp.tp_no where m_tp.class not null and m_tp.class<>''  group by m_tp.class"
            End If

            DA = New SQLiteDataAdapter(sql, con)
            dataTableBL0.Clear()
            DA.Fill(dataTableBL0)
            DA.Dispose()

            ComboBoxMainClassSelect.Items.Clear()
            ComboBoxMainClassSelect.Items.Add("< ALL >")

            ComboBoxMainClassSelect.Items.Add("< RUN >")

            For i = 0 To dataTableBL0.Rows.Count - 1
                ComboBoxMainClassSelect.Items.Add(dataTableBL0.Rows(i)("class"))
            Next

        Catch ex As Exception
            License.PostPGStatus("Error", "ComboBoxMainClassSelect_MouseDown " & ex.Message, 0, 0, 0, "", "", "")
        End Try

    End Sub

    ''' <summary>
    ''' MouseDown clears Items, which can leave nothing selected. When there is no selection, these
    ''' handlers put the sentinel back so the query builders always receive a value they recognise.
    ''' </summary>
    Private Sub ComboBoxMainClassSelect_MouseCaptureChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ComboBoxMainClassSelect.MouseCaptureChanged
        If ComboBoxMainClassSelect.SelectedItem = "" Then
            ComboBoxMainClassSelect.SelectedItem = "< ALL >"
        End If
    End Sub

    Private Sub ComboBoxBestLapDateSelect_MouseCaptureChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ComboBoxBestLapDateSelect.MouseCaptureChanged
        If ComboBoxBestLapDateSelect.SelectedItem = "" Then
            ComboBoxBestLapDateSelect.SelectedItem = "< Today >"
        End If
    End Sub

    Private Sub ComboBoxBestLapClassSelect_MouseCaptureChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ComboBoxBestLapClassSelect.MouseCaptureChanged
        If ComboBoxBestLapClassSelect.SelectedItem = "" Then
            ComboBoxBestLapClassSelect.SelectedItem = "< ALL >"
        End If
    End Sub

    Private Sub ComboBoxBestLapChartRange_MouseCaptureChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ComboBoxBestLapChartRange.MouseCaptureChanged
        If ComboBoxBestLapChartRange.SelectedItem = "" Then
            ComboBoxBestLapChartRange.SelectedItem = "10"
        End If
    End Sub

    ''' <summary>
    ''' Plots the max, min and average noise per logged block against log_time, reading through
    ''' conNoise. The query returns lowercase column names, and DataRow lookups by name ignore case,
    ''' so "Max" finds "max".
    ''' </summary>
    Private Sub ButtonNoiseChartUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonNoiseChartUpdate.Click
        Dim DA As SQLiteDataAdapter
        Dim sql As String
        Dim i As Integer
        Try

            If ComboBoxNoiseDateSelect.Text = "< Today >" Then
                If My.Settings.displayData = 0 Then
                    sql = "select log_time, max, min, ave, cnt from noise_data where log_time > date('now', 'localtime') order by log_time"
                Else
                    sql = "select log_time, max, min, ave, cnt from noise_data where log_time > '" & TodayStr & "' order by log_time"
                End If
            Else
                sql = "select log_time, max, min, ave, cnt from noise_data where date(log_time) = @date order by log_time"
            End If

            DA = New SQLiteDataAdapter(sql, conNoise)
            If ComboBoxNoiseDateSelect.Text <> "< Today >" Then
                DA.SelectCommand.Parameters.AddWithValue("@date", ComboBoxNoiseDateSelect.Text)
            End If
            dataTableNoise.Clear()
            DA.Fill(dataTableNoise)
            DA.Dispose()

            ChartNoise.Series("SeriesMax").Points.Clear()
            ChartNoise.Series("SeriesMin").Points.Clear()
            ChartNoise.Series("SeriesAve").Points.Clear()

            For i = 0 To dataTableNoise.Rows.Count - 1

                ChartNoise.Series("SeriesMax").Points.AddXY(Date.ParseExact(CStr(dataTableNoise.Rows(i)("log_time")), "yyyy-MM-dd HH:mm:ss", Nothing), dataTableNoise.Rows(i)("Max"))
                ChartNoise.Series("SeriesMin").Points.AddXY(Date.ParseExact(CStr(dataTableNoise.Rows(i)("log_time")), "yyyy-MM-dd HH:mm:ss", Nothing), dataTableNoise.Rows(i)("Min"))
                ChartNoise.Series("SeriesAve").Points.AddXY(Date.ParseExact(CStr(dataTableNoise.Rows(i)("log_time")), "yyyy-MM-dd HH:mm:ss", Nothing), dataTableNoise.Rows(i)("Ave"))
            Next

        Catch ex As Exception
            License.PostPGStatus("Error", "ButtonNoiseChartUpdate_Click " & ex.Message, 0, 0, 0, "", "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Same date-list logic as ComboBoxBestLapDateSelect_MouseDown, applied to noise_data log
    ''' times.
    ''' </summary>
    Private Sub ComboBoxNoiseDateSelect_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles ComboBoxNoiseDateSelect.MouseDown
        Dim DA As SQLiteDataAdapter
        Dim sql As String
        Dim i As Integer

        Try
            sql = "select date(log_time) l_date, count(*) from noise_data where date(log_time) > date('now','localtime', '-" & My.Settings.chartRange.ToString & " days')  group by date(log_time)"
            DA = New SQLiteDataAdapter(sql, conNoise)
            dataTableNoise0.Clear()
            DA.Fill(dataTableNoise0)
            DA.Dispose()


            ComboBoxNoiseDateSelect.Items.Clear()
            ComboBoxNoiseDateSelect.Items.Add("< Today >")
            For i = 0 To dataTableNoise0.Rows.Count - 1
                ComboBoxNoiseDateSelect.Items.Add(dataTableNoise0.Rows(i)("l_date"))
            Next

        Catch ex As Exception
            License.PostPGStatus("Error", "ComboBoxNoiseDateSelect_MouseDown " & ex.Message, 0, 0, 0, "", "", "")
        End Try
    End Sub

    Private Sub ComboBoxNoiseDateSelect_MouseCaptureChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ComboBoxNoiseDateSelect.MouseCaptureChanged
        If ComboBoxNoiseDateSelect.SelectedItem = "" Then
            ComboBoxNoiseDateSelect.SelectedItem = "< Today >"
        End If
    End Sub

    ''' <summary>
    ''' Paints a session's best lap yellow when it equals the overall best of the driver selected in
    ''' DataGridView1. The DBNull test covers a driver without a best lap.
    ''' </summary>
    Private Sub DataGridView2_CellFormatting(ByVal sender As Object, ByVal e As DataGridViewCellFormattingEventArgs) Handles DataGridView2.CellFormatting
        Dim myGrid As DataGridView
        myGrid = CType(sender, DataGridView)
        If myGrid.Columns(e.ColumnIndex).Name = "BestLap" AndAlso TypeOf e.Value Is Double Then
            Dim RunTime As Double = CDbl(e.Value)
            If DataGridView1.SelectedRows(0).Cells("BestLap").Value IsNot DBNull.Value AndAlso RunTime = DataGridView1.SelectedRows(0).Cells("BestLap").Value Then
                e.CellStyle.BackColor = Color.Yellow
            End If
        End If
    End Sub

    Private Sub ButtonAbout_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonAbout.Click
        DialogAbout.ShowDialog()
    End Sub

    ''' <summary>
    ''' Choosing a driver clears both click flags, so the session grid jumps to the newest session
    ''' and the lap grid to the last lap of that session.
    ''' </summary>
    Private Sub DataGridView1_CellMouseClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewCellMouseEventArgs) Handles DataGridView1.CellMouseClick
        Try
            If DataGridView1.SelectedRows.Count > 0 Then
                dataGridClicked2 = False
                UpdateView2(CStr(DataGridView1.SelectedRows(0).Cells("TPNum").Value))
                UpdateChartLap2()
                dataGridClicked3 = False
                UpdateView3(CStr(DataGridView2.SelectedRows(0).Cells("session_id").Value))
                UpdateChartLap3()
            End If
        Catch ex As Exception
            License.PostPGStatus("Error", "DataGridView1_CellMouseClick " & ex.Message, 0, 0, 0, "", "", "")
        End Try
    End Sub

    ''' <summary>
    ''' The refresh timer pauses while a mouse button or key is down on the driver grid, so a refill
    ''' cannot rebind rows in the middle of a click or key selection.
    ''' </summary>
    Private Sub DataGridView1_MouseDown(ByVal sender As Object, _
        ByVal e As System.Windows.Forms.MouseEventArgs) _
        Handles DataGridView1.MouseDown
        TimerView1.Stop()
    End Sub
    Private Sub DataGridView1_MouseUp(ByVal sender As Object, _
        ByVal e As System.Windows.Forms.MouseEventArgs) _
        Handles DataGridView1.MouseUp
        TimerView1.Start()
    End Sub
    Private Sub DataGridView1_KeyDown(ByVal sender As Object, _
        ByVal e As System.Windows.Forms.KeyEventArgs) _
        Handles DataGridView1.KeyDown
        TimerView1.Stop()
    End Sub
    Private Sub DataGridView1_KeyUp(ByVal sender As Object, _
        ByVal e As System.Windows.Forms.KeyEventArgs) _
        Handles DataGridView1.KeyUp
        TimerView1.Start()
    End Sub

    ''' <summary>
    ''' A right-click selects the row under the pointer before the context menu opens, so
    ''' ShowLapEdit reads that row. A header click has RowIndex -1 and is posted as an error.
    ''' </summary>
    Private Sub DataGridView3_CellMouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellMouseEventArgs) Handles DataGridView3.CellMouseDown
        Try
            If e.Button = MouseButtons.Right Then
                DataGridView3.ClearSelection()
                DataGridView3.Rows(e.RowIndex).Selected = True
            End If
        Catch ex As Exception
            License.PostPGStatus("Error", "DataGridView3_CellMouseDown " & ex.Message, 0, 0, 0, "", "", "")
        End Try
    End Sub

    Private Sub DataGridView2_CellMouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellMouseEventArgs) Handles DataGridView2.CellMouseDown
        Try
            If e.Button = MouseButtons.Right Then
                DataGridView2.ClearSelection()
                DataGridView2.Rows(e.RowIndex).Selected = True
            End If
        Catch ex As Exception
            License.PostPGStatus("Error", "DataGridView2_CellMouseDown " & ex.Message, 0, 0, 0, "", "", "")
        End Try
    End Sub
    Private Sub DataGridView1_CellMouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellMouseEventArgs) Handles DataGridView1.CellMouseDown
        Try
            If e.Button = MouseButtons.Right Then
                DataGridView1.ClearSelection()
                DataGridView1.Rows(e.RowIndex).Selected = True
            End If
        Catch ex As Exception
            License.PostPGStatus("Error", "DataGridView1_CellMouseDown", 0, 0, 0, "", "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Sends the periodic RUN post with current counts and colours TextBoxNetStatus by whether it
    ''' succeeded.
    ''' </summary>
    Private Sub TimerPostStatus_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerPostStatus.Tick
        Try
            Dim MailResult As Boolean = False
            MailResult = License.PostPGStatus("PG", "RUN", LapData.GetCntDriver, LapData.GetCntRun, LapData.GetCntLap, LapData.GetParam("UserName"), LapData.GetParam("LicensePlan"), LapData.GetParam("ExpireDate"))
            If MailResult Then
                TextBoxNetStatus.BackColor = Color.Green
            Else
                TextBoxNetStatus.BackColor = Color.Red
            End If
        Catch ex As Exception
            My.Computer.FileSystem.WriteAllText("Exception.log", "TimerPostStatus_Tick " & vbCrLf, True, System.Text.Encoding.ASCII)
        End Try


    End Sub

    Private Sub WebBrowserCTemp_Navigated(ByVal sender As Object, ByVal e As System.Windows.Forms.WebBrowserNavigatedEventArgs)
        DisableNavigationSound(True)
    End Sub
    Private Declare Unicode Function CoInternetSetFeatureEnabled Lib "urlmon" (ByVal FeatureEntry As Integer, ByVal dwFlags As Integer, ByVal fEnable As Boolean) As Integer

    ''' <summary>
    ''' Calls urlmon's CoInternetSetFeatureEnabled with a fixed feature entry and flag value,
    ''' passing Enabled to switch that feature on or off.
    ''' </summary>
    Public Shared Sub DisableNavigationSound(ByVal Enabled As Boolean)

        CoInternetSetFeatureEnabled(21, &H2, Enabled)

    End Sub

    Private Sub ComboBoxMainClassSelect_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ComboBoxMainClassSelect.TextChanged, ComboBoxMainClassSelect.SelectedIndexChanged
        ' Calls the tick directly so the new class filter applies without waiting for the next
        ' interval. Mono raises no TextChanged when an item is chosen, only SelectedIndexChanged.
        View1Dirty = True
        TimerView1_Tick(Me, e)
    End Sub

    ''' <summary>
    ''' Shows the next message from GetADMessage on each tick. An empty message stops the timer, and
    ''' the last text stays on the marquee.
    ''' </summary>
    Private Sub TimerADMessage_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerADMessage.Tick
        Dim msg As String
        msg = License.GetADMessage
        If msg = "" Then
            TimerADMessage.Stop()
        Else
            TextBoxMarquee.ForeColor = Color.White
            TextBoxMarquee.Text = msg
        End If
    End Sub
End Class
End Namespace
