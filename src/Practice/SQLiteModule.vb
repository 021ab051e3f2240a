' Stores a lap-timing system's data in two SQLite files: CNoiseData summarises integer readings
' into noise.db, and lap.db holds passes, session headers, id counters, transponder details and
' parameters. CLapData handles each pass: SetPassData matches it to per-transponder state in the
' module-level LapDatas list, opens or closes a session by the gap since the previous pass, writes
' a detail row, updates the session header, then shows and announces the pass. Closed sessions are
' queued by id in MailList, which a 100 ms timer drains on a BackgroundWorker through a second
' connection, posting a lap report to a web service. TPInfo edits transponder rows, and LapEdit
' toggles a lap's error flag and rebuilds that session's header from its detail rows.
Imports System.Data.SQLite
Namespace Practice
Module SQLiteModule

    ''' <summary>
    ''' Key read by FindTP. List.Find only hands the element to its predicate, so the number being
    ''' searched for is staged here just before each Find call; any new use of FindTP must set it
    ''' first.
    ''' </summary>
    Private TPNumToFind As String
    ''' <summary>
    ''' One LapData per transponder seen since start-up, added on its first pass and never removed.
    ''' Being module-level it is shared by every CLapData instance, and it is the only record of
    ''' which sessions are still open.
    ''' </summary>
    Private LapDatas As New List(Of LapData)
    ''' <summary>
    ''' Largest gap between passes, in the same millisecond units as pass times, that still counts
    ''' as a lap; a longer gap closes the session in SetPassData and ChkTimeOutAll. The setting is
    ''' read when the module initialises, so later changes to it are not seen here.
    ''' </summary>
    Private LapTimeMax As Integer = CInt(My.Settings.lapMax)
    ''' <summary>
    ''' Shortest lap accepted as valid; a shorter lap is stored with its error flag set and is
    ''' subtracted from the header's lap count.
    ''' </summary>
    Private LapTimeMin As Integer = My.Settings.lapMin

    ''' <summary>
    ''' Predicate for LapDatas.Find, matching on TPNumToFind; VB compares the Integer TPNum with the
    ''' String key by converting between them.
    ''' </summary>
    Private Function FindTP(ByVal pLap As LapData) As Boolean
        If pLap.TPNum = TPNumToFind Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Accumulates integer samples in memory through SetData and writes one summary row per Save to
    ''' noise_data; Clear starts a new window, so the expected order is Clear, several SetData
    ''' calls, then Save.
    ''' </summary>
    Public Class CNoiseData
        ''' <summary>
        ''' Reused for every open and close cycle; each OpenDB sets the connection string again
        ''' before opening.
        ''' </summary>
        Private Connection As New SQLiteConnection
        Private Command As SQLiteCommand

        ''' <summary>
        ''' Summary of the samples since the last Clear: DataCont counts them, DataSum totals them,
        ''' and DataAve is recomputed from both on every SetData.
        ''' </summary>
        Public Property DataCont() As Integer
        Public Property DataMax() As Integer
        Public Property DataMin() As Integer
        Public Property DataSum() As Integer
        Public Property DataLast() As Integer
        Public Property DataAve() As Integer


        Public Sub New()
            Me.Clear()
        End Sub

        Public Sub Dispose()
            Connection.Dispose()
        End Sub

        ''' <summary>
        ''' Each call opens noise.db, creating it with its table when absent, inserts one row
        ''' stamped with the current local time and closes again, so no connection stays open
        ''' between saves.
        ''' </summary>
        Public Sub Save()
            OpenDB()
            WriteData()
            CloseDB()
        End Sub
        Private Sub OpenDB()
            ' The existence check chooses New=False or New=True; only a freshly created file gets
            ' CreateTables, so an existing file is expected to contain noise_data already.
            If System.IO.File.Exists("noise.db") Then
                Connection.ConnectionString = "Version=3;Data Source=noise.db;New=False;Compress=True;Pooling=True"
                Connection.SetPassword("DB_PASSWORD")
                Connection.Open()
            Else
                Connection.ConnectionString = "Version=3;Data Source=noise.db;New=True;Compress=True;Pooling=True"
                Connection.SetPassword("DB_PASSWORD")
                Connection.Open()
                CreateTables()
            End If
        End Sub

        Private Sub CloseDB()
            Connection.Close()
        End Sub

        ''' <summary>
        ''' Opening and closing at once creates noise.db and its table when they are missing,
        ''' without writing any data.
        ''' </summary>
        Public Sub CheckDB()
            OpenDB()
            CloseDB()
        End Sub

        Private Sub CreateTables()
            Command = Connection.CreateCommand()
            Command.CommandText = "create table noise_data(log_time text, ave integer, min integer, max integer, cnt integer)"
            Command.ExecuteNonQuery()
            Command.Dispose()

        End Sub

        Private Sub WriteData()
            ' Year-month-day, 24-hour text, so stored rows sort in time order as plain text.
            Dim tString As String = Now.ToString("yyyy-MM-dd HH:mm:ss")

            Command = Connection.CreateCommand()
            ' Values follow the table's column order: log_time, ave, min, max, cnt. DataSum and
            ' DataLast are not stored.
            Command.CommandText = "insert into noise_data values('" & tString & "', " & DataAve.ToString & "," & DataMin.ToString & "," & DataMax.ToString & "," & DataCont.ToString & ")"
            Command.ExecuteNonQuery()

            Command.Dispose()
        End Sub
        ''' <summary>
        ''' Resets the counters for a new window; DataLast is not reset, so it keeps the previous
        ''' window's last sample until the next SetData.
        ''' </summary>
        Public Sub Clear()
            DataCont = 0
            DataMax = 0
            DataMin = 0
            DataSum = 0
            DataAve = 0

        End Sub
        Public Sub SetData(ByRef pValue As Integer)
            ' The first sample after Clear seeds max and min; otherwise their zero starting values
            ' would stay in place for input that is all positive or all negative.
            If DataCont = 0 Then
                DataMax = pValue
                DataMin = pValue
            End If

            DataCont = DataCont + 1
            DataSum = DataSum + pValue
            DataLast = pValue

            If pValue > DataMax Then DataMax = pValue
            If pValue < DataMin Then DataMin = pValue

            ' The division is floating-point and CInt rounds halves to even: samples 1 and 2 give
            ' 1.5 and store 2, while samples 2 and 3 give 2.5 and also store 2.
            DataAve = CInt(DataSum / DataCont)

        End Sub
        ''' <summary>
        ''' The copy is named with the current time to the second and does nothing when noise.db is
        ''' absent; File.Copy without overwrite throws if a backup of that same name already exists.
        ''' </summary>
        Public Sub BackupNoiseData()
            If System.IO.File.Exists("noise.db") Then
                System.IO.File.Copy("noise.db", "noise" & DateTime.Now.ToString("yyyy-MM-dd-HH-mm-ss") & ".db")
            End If
        End Sub

        ''' <summary>
        ''' Empties noise_data but keeps the table, then VACUUM rebuilds the file so the freed pages
        ''' are returned and the file shrinks.
        ''' </summary>
        Public Sub DeleteAllNoiseData()
            OpenDB()

            Command = Connection.CreateCommand()
            Command.CommandText = "delete from noise_data"
            Command.ExecuteNonQuery()
            Command.Dispose()

            Command = Connection.CreateCommand()
            ' VACUUM cannot run inside an open transaction; each command here commits on its own,
            ' so it runs after the delete is committed.
            Command.CommandText = "VACUUM"
            Command.ExecuteNonQuery()
            Command.Dispose()

            CloseDB()
        End Sub
    End Class

    ''' <summary>
    ''' Records transponder passes into lap.db, keeps per-transponder session state in LapDatas, and
    ''' mails finished sessions from a queue drained in the background.
    ''' </summary>
    Public Class CLapData
        Private Connection As New SQLiteConnection
        ''' <summary>
        ''' Separate connection to the same file, used only by SendMail and its helpers, which run
        ''' on the BackgroundWorker thread, so the mail reads do not open or close the Connection
        ''' used by the other methods.
        ''' </summary>
        Private ConnectionMail As New SQLiteConnection

        Private Command As SQLiteCommand
        ''' <summary>
        ''' Shared reader field; CloseDB closes whichever reader was last left here before it closes
        ''' the connection.
        ''' </summary>
        Private DataReader As SQLiteDataReader
        ''' <summary>
        ''' Pass sounds and spoken times; started and stopped together with the mail timer.
        ''' </summary>
        Private TimeSound As New Sound.TimeSound
        Private LapD As New MyLapDaemon

        ''' <summary>
        ''' Base address used both for the connectivity check and for the mail form post.
        ''' </summary>
        Private ServerName As String = "http://www.sytenix.com"

        ''' <summary>
        ''' Session ids waiting for mail, held as strings; SetMailQ appends and the worker removes
        ''' from the front, both under SyncLock on this list.
        ''' </summary>
        Private MailList As New List(Of String)
        ''' <summary>
        ''' Polls the mail queue; it is stopped while a send run is in progress and restarted when
        ''' the run completes.
        ''' </summary>
        Private SendTimer As New Timer()
        Private BWSendMail As New System.ComponentModel.BackgroundWorker()

        Public Sub CheckDB()
            OpenDB()
            CloseDB()
        End Sub

        ''' <summary>
        ''' Seeds DB_VERSION as 1.0 when the parameter is missing or empty, then reads it back from
        ''' the table. GetParam and SetParam each open and close the connection themselves.
        ''' </summary>
        Public Function CheckDBVersion() As String
            If Me.GetParam("DB_VERSION") = "" Then Me.SetParam("DB_VERSION", "1.0")
            Return GetParam("DB_VERSION")
        End Function
        Private Sub OpenDB()
            ' The early exit lets code call OpenDB when the connection is already open, so a
            ' method can open it and call helpers that also call OpenDB.
            If Connection.State = ConnectionState.Open Then Exit Sub
            If System.IO.File.Exists("lap.db") Then
                Connection.ConnectionString = "Version=3;Data Source=lap.db;New=False;Compress=True;Pooling=True"
                Connection.SetPassword("DB_PASSWORD")
                Connection.Open()
            Else
                Connection.ConnectionString = "Version=3;Data Source=lap.db;New=True;Compress=True;Pooling=True"
                Connection.SetPassword("DB_PASSWORD")
                Connection.Open()
                CreateTables()
            End If

        End Sub
        Private Sub OpenDB4Mail()

            ' Only a Closed connection is opened; in any other state the method returns and the
            ' existing connection is used as it is.
            If Not ConnectionMail.State = ConnectionState.Closed Then Exit Sub
            ' New=False and no CreateTables: this connection relies on lap.db and its tables
            ' already existing, which OpenDB arranges.
            ConnectionMail.ConnectionString = "Version=3;Data Source=lap.db;New=False;Compress=True;Pooling=True"
            ConnectionMail.SetPassword("DB_PASSWORD")
            ConnectionMail.Open()

        End Sub
        Private Sub CloseDB()
            If Not Connection.State = ConnectionState.Open Then Exit Sub
            ' A reader left open by PrintPassData or GetSeq is closed first so the connection can
            ' close.
            If DataReader IsNot Nothing Then DataReader.Close()
            Connection.Close()

        End Sub
        Private Sub CloseDB4Mail()

            If Not ConnectionMail.State = ConnectionState.Open Then Exit Sub
            ConnectionMail.Close()

        End Sub

        ''' <summary>
        ''' Runs only when OpenDB has just created lap.db. session_d holds one row per pass keyed by
        ''' session and lap, so a second insert for the same pair fails; session_h holds one header
        ''' per session; sys_id_seq holds named counters for GetSeq; m_tp holds transponder details;
        ''' m_param is a key/value store seeded with DB_VERSION.
        ''' </summary>
        Private Sub CreateTables()
            Command = Connection.CreateCommand()
            Command.CommandText = "create table session_d(rec_time text, tp_no integer, session_id integer, pass_time integer, session_time integer, lap integer, lap_time integer, hit integer, count integer, error_flg integer, primary key(session_id, lap))"

            Command.ExecuteNonQuery()
            Command.Dispose()

            Command = Connection.CreateCommand()
            Command.CommandText = "create table session_h(session_id integer primary key,  tp_no integer, session_start_time text, session_time integer, laps integer, best_lap integer, best_lap_at integer, run_flg integer, delete_flg integer, ave_lap integer, av_lap_no_miss integer) "

            Command.ExecuteNonQuery()
            Command.Dispose()

            Command = Connection.CreateCommand()
            Command.CommandText = "create table sys_id_seq(id_name text primary key, value integer)"
            Command.ExecuteNonQuery()
            Command.Dispose()

            Command = Connection.CreateCommand()
            Command.CommandText = "create table m_tp(tp_no text primary key, driver_name text, class text, mail_add text, password text, time_read integer, data_hide integer)"
            Command.ExecuteNonQuery()
            Command.Dispose()

            Command = Connection.CreateCommand()
            Command.CommandText = "create table m_param(key text primary key, value text)"
            Command.ExecuteNonQuery()
            Command.Dispose()

            Command = Connection.CreateCommand()
            Command.CommandText = "insert into m_param values('DB_VERSION', '1.0')"
            Command.ExecuteNonQuery()
            Command.Dispose()

        End Sub

        ''' <summary>
        ''' Inserts one detail row. Values follow the column order rec_time, tp_no, session_id,
        ''' pass_time, session_time, lap, lap_time, hit, count, error_flg; only the record-time text
        ''' is bound as a parameter, and the numbers are formatted into the SQL text.
        ''' </summary>
        Private Sub WriteSessionD(ByVal pTPNum As Integer, _
                                  ByVal pSessionId As Integer, _
                                  ByVal pRecTime As String, ByVal pPassTime As Integer, _
                                  ByVal pHit As Integer, ByVal pCount As Integer, _
                                  ByVal pLapTime As Integer, ByVal pLap As Integer, _
                                  ByRef pSessionTime As Integer, ByVal pErrFlg As Boolean)

            Dim ErrFlg As Integer
            ' The flag is stored as 0 or 1, which GetLapBody and LapEdit test with error_flg=0.
            If pErrFlg = True Then
                ErrFlg = 1
            Else
                ErrFlg = 0
            End If
            Command = Connection.CreateCommand()
            Command.CommandText = "insert into session_d values(@rec_time, " _
                                                 & pTPNum.ToString _
                                                 & ", " _
                                                 & pSessionId.ToString _
                                                 & ", " _
                                                 & pPassTime.ToString _
                                                 & ", " _
                                                 & pSessionTime.ToString _
                                                 & ", " _
                                                 & pLap.ToString _
                                                 & ", " _
                                                 & pLapTime.ToString _
                                                 & ", " _
                                                 & pHit.ToString _
                                                 & ", " _
                                                 & pCount.ToString _
                                                 & ", " _
                                                 & ErrFlg.ToString _
                                                 & ")"
            Command.Parameters.AddWithValue("@rec_time", pRecTime.ToString)
            Command.ExecuteNonQuery()
            Command.Dispose()

        End Sub
        ''' <summary>
        ''' Inserts the header when a session starts. The trailing literals set run_flg to 1 and
        ''' delete_flg, ave_lap and av_lap_no_miss to 0, so all eleven columns are filled in order.
        ''' </summary>
        Private Sub WriteSessionH(ByVal pSessionId As Integer, ByVal pTPNum As Integer, ByVal pSessionStartTime As String, _
                                    ByVal pSessionTime As Integer, ByVal pLaps As Integer, _
                                    ByVal pBestLap As Integer, ByVal pBestLapAt As Integer)
            Command = Connection.CreateCommand()
            Command.CommandText = "insert into session_h values(" _
                                                & pSessionId.ToString _
                                                & ", " _
                                                & pTPNum.ToString _
                                                & ", @start_time, " _
                                                & pSessionTime.ToString _
                                                & "," _
                                                & pLaps.ToString _
                                                & ", " _
                                                & pBestLap.ToString _
                                                & ", " _
                                                & pBestLapAt.ToString _
                                                & ", 1, 0, 0, 0)"
            Command.Parameters.AddWithValue("@start_time", pSessionStartTime.ToString)
            Command.ExecuteNonQuery()
            Command.Dispose()

        End Sub

        ''' <summary>
        ''' Overwrites the running totals of an existing header found by session id; run_flg is 1
        ''' while the session is live and 0 once it is closed. delete_flg and the average columns
        ''' are left as they are, and a session id with no header row changes nothing without any
        ''' error.
        ''' </summary>
        Private Sub UpdateSessionH(ByVal pSessionId As Integer, ByVal pTPNum As Integer, ByVal pSessionStartTime As String, _
                                       ByVal pSessionTime As Integer, ByVal pLaps As Integer, _
                                       ByVal pBestLap As Integer, ByVal pBestLapAt As Integer, ByVal pRunFlg As Integer)
            Command = Connection.CreateCommand()
            Command.CommandText = "update session_h set tp_no=" & pTPNum.ToString _
                                                & ", session_start_time=@start_time, session_time=" _
                                                & pSessionTime.ToString _
                                                & ", laps=" _
                                                & pLaps.ToString _
                                                & ", best_lap=" _
                                                & pBestLap.ToString _
                                                & ", best_lap_at=" _
                                                & pBestLapAt.ToString _
                                                & ", run_flg=" _
                                                & pRunFlg.ToString _
                                                & " where session_id=" & pSessionId.ToString
            Command.Parameters.AddWithValue("@start_time", pSessionStartTime.ToString)

            Command.ExecuteNonQuery()
            Command.Dispose()

        End Sub

        ''' <summary>
        ''' Handles one pass of transponder pTPnum at pPassTime, in milliseconds on the same clock
        ''' as LapTimeMax, with pPassRecTime as the text stored as rec_time and as the session
        ''' start. The connection stays open from here through the session writes and is closed
        ''' before PrintPassData, which opens its own; LapD is notified only when the enableLapD
        ''' setting is on.
        ''' </summary>
        Public Sub SetPassData(ByVal pPassRecTime As String, _
                               ByVal pTPnum As Integer, ByVal pPassTime As Integer, _
                               ByVal pHit As Integer, ByVal pCount As Integer)
            OpenDB()
            Dim ErrFlg As Boolean
            ErrFlg = False
            TPNumToFind = pTPnum
            ' Find or create the in-memory state; a new LapData starts with every number at 0,
            ' which the steps below treat as no open session.
            Dim Lap As LapData = LapDatas.Find(AddressOf FindTP)
            If Not (Lap Is Nothing) Then
            Else
                Lap = New LapData
                Lap.TPNum = pTPnum
                LapDatas.Add(Lap)
            End If
            ' A gap longer than LapTimeMax first closes the previous session: its header gets the
            ' net lap count (laps minus error laps) and run_flg 0, its id is queued for mail, and
            ' lastPassTime is zeroed so this pass opens a new session below. With LapTimeMax 60000
            ' and the last pass at 100000, a pass at 160001 closes the session, while one at
            ' 160000 still counts as a lap.
            If pPassTime - Lap.lastPassTime > LapTimeMax AndAlso Not (Lap.lastPassTime = 0) Then
                UpdateSessionH(Lap.sessionID, Lap.TPNum, Lap.sessionStartTimeStr, Lap.sessionTime, Lap.lap - Lap.errorCnt, Lap.bestLap, Lap.bestLapAt, 0)
                Me.SetMailQ(Lap.sessionID)
                With Lap
                    If My.Settings.enableLapD Then LapD.PutLapDataH(.sessionID, _
                                                                    .TPNum, _
                                                                    .sessionStartTime, _
                                                                    .sessionTime, _
                                                                    .lap, _
                                                                    .bestLap, .bestLapAt)
                End With
                ' Nothing on an Integer is 0, so this check and the ones below compare with 0; a
                ' genuine pass time of 0 is treated the same as no previous pass.
                Lap.lastPassTime = Nothing
            End If


            ' Session start: this pass becomes lap 0 with a zero lap time, and a fresh id is drawn
            ' from sys_id_seq through GetSeq on the connection already opened above.
            If Lap.lastPassTime = Nothing Then
                Lap.lapTime = 0
                Lap.sessionStartTime = pPassTime
                Lap.sessionStartTimeStr = pPassRecTime
                Lap.lap = 0
                Lap.sessionID = GetSeq("session_id")
                Lap.bestLap = 0
                Lap.bestLapAt = 0

                Lap.errorCnt = 0
            Else
                Lap.lapTime = pPassTime - Lap.lastPassTime
                ' A negative difference is taken as the clock passing a 24-hour boundary: adding
                ' 86400000 ms turns a last pass of 86395000 and this pass at 5000 into a 10000 ms
                ' lap.
                If Lap.lapTime < 0 Then
                    Lap.lapTime = Lap.lapTime + (86400 * 1000)
                End If
                Lap.lap = Lap.lap + 1
            End If
            ' Trace with LapTimeMin 5000 and passes at 10000, 40000, 42000 and 70000: lap 0; lap 1
            ' of 30000 (best, at lap 1); lap 2 of 2000, flagged, errorCnt 1; lap 3 of 28000 (new
            ' best, at lap 3). Flagged laps still advance lap and lastPassTime, so lap 3 is
            ' measured from the flagged pass.
            If Lap.lap > 0 And Lap.lapTime < LapTimeMin Then
                ErrFlg = True
                Lap.errorCnt = Lap.errorCnt + 1
            End If
            ' A bestLap of 0 means no best yet: on lap 0 this stores 0 at lap 0, and the first
            ' valid lap then replaces it. The ElseIf takes only strictly faster laps, so a tie
            ' keeps the earlier lap number.
            If Lap.bestLap = 0 And Not ErrFlg Then
                Lap.bestLap = Lap.lapTime
                Lap.bestLapAt = Lap.lap
            ElseIf Not Lap.lapTime = 0 And Lap.bestLap > Lap.lapTime And Not ErrFlg Then
                Lap.bestLap = Lap.lapTime
                Lap.bestLapAt = Lap.lap
            End If
            Lap.lastPassTime = pPassTime
            ' Session time runs from the lap-0 pass, with the same 24-hour correction as the lap
            ' time.
            Lap.sessionTime = pPassTime - Lap.sessionStartTime
            If Lap.sessionTime < 0 Then
                Lap.sessionTime = Lap.sessionTime + (86400 * 1000)
            End If

            WriteSessionD(pTPnum, Lap.sessionID, pPassRecTime, pPassTime, pHit, pCount, Lap.lapTime, Lap.lap, Lap.sessionTime, ErrFlg)

            ' Lap 0 inserts the header; every later pass updates it with run_flg 1 and the net lap
            ' count, so the header always reflects the latest pass.
            If Lap.lap = 0 Then
                WriteSessionH(Lap.sessionID, pTPnum, Lap.sessionStartTimeStr, Lap.sessionTime, Lap.lap, Lap.bestLap, Lap.bestLapAt)
            Else
                UpdateSessionH(Lap.sessionID, pTPnum, Lap.sessionStartTimeStr, Lap.sessionTime, Lap.lap - Lap.errorCnt, Lap.bestLap, Lap.bestLapAt, 1)
            End If

            CloseDB()
            ' Times are passed on in seconds, since / yields a Double (28000 becomes 28.0); the
            ' lap count passed here is the gross count including flagged laps.
            PrintPassData(pTPnum, Lap.lapTime / 1000, Lap.bestLap / 1000, Lap.sessionTime / 1000, Lap.lap, ErrFlg, Lap.sessionID)
            If My.Settings.enableLapD Then
                With Lap
                    ' lastPassTime now holds this pass's time.
                    LapD.PutLapDataD(.sessionID, _
                                     .TPNum, _
                                     .lastPassTime, _
                                     .sessionTime, _
                                     .lap, _
                                     .lapTime, ErrFlg)
                End With
            End If

        End Sub

        ''' <summary>
        ''' Marks every header still flagged as running as finished. The LapDatas entries are not
        ''' changed, so a later pass in such a session updates its header with run_flg 1 again.
        ''' </summary>
        Public Sub ClearRunFlg()
            OpenDB()
            Command = Connection.CreateCommand()
            Command.CommandText = "update session_h set run_flg=0 where run_flg=1"
            Command.ExecuteNonQuery()
            Command.Dispose()
            CloseDB()
        End Sub
        ''' <summary>
        ''' Shows and announces one pass. The m_tp row supplies a display name and class, and hidden
        ''' transponders are skipped entirely when the secretMode setting is on; otherwise the pass
        ''' goes to the main form, a spoken time or a pass sound is queued, and marquee messages are
        ''' added for flagged, best and slow laps.
        ''' </summary>
        Private Sub PrintPassData(ByVal pTPNum As Integer, ByVal pLapTime As Double, ByVal pBestLap As Double, ByVal pTime As Double, ByVal pLap As Integer, ByVal pErrFlg As Boolean, ByVal pSessionID As Integer)
            OpenDB()
            Dim tpNum As String = pTPNum.ToString
            Dim tClass As String = ""
            Dim tHideData As Boolean

            tHideData = False
            Command = Connection.CreateCommand()
            Command.CommandText = "select driver_name, class, data_hide from m_tp where tp_no = " & pTPNum.ToString
            DataReader = Command.ExecuteReader()
            ' Read is called before HasRows; when no row matches, the transponder number itself is
            ' displayed and the class stays empty.
            DataReader.Read()
            If DataReader.HasRows Then
                ' A non-empty driver name replaces the transponder number in every message below.
                If DataReader("driver_name") <> "" Then
                    tpNum = DataReader("driver_name")
                End If

                tClass = DataReader("class")
                If DataReader("data_hide") = 1 Then
                    tHideData = True
                End If
            End If
            Command.Dispose()
            CloseDB()
            If tHideData And My.Settings.secretMode Then Exit Sub

            FormMain.PrintPassing(tClass, tpNum, pLapTime)
            If My.Settings.timeRead Then
                ' The spoken text always uses a period and three decimals whatever the user's
                ' culture, so 28.0 becomes "28.000".
                TimeSound.SetSoundQ(pLapTime.ToString("0.000", Globalization.CultureInfo.InvariantCulture))
            Else
                TimeSound.PlayPassSound()
            End If
            If pErrFlg Then
                FormMain.AddMarquee(Color.Red, My.Resources.SQLiteString1 & " " & tpNum & " " & pLapTime.ToString("0.000"))
            End If
            ' Lap 1 is always the first best, so the notice needs a lap above 1; both values are
            ' the same integers divided by 1000, so exact equality is reliable.
            If pBestLap = pLapTime And pLap > 1 Then
                FormMain.AddMarquee(Color.Yellow, My.Resources.SQLiteString2 & " " & tpNum & " " & pLapTime.ToString("0.000"))
            End If
            If pLap > 0 Then
                ' Slow-lap notice when this lap is more than 10% above the session's average: 300
                ' s over 10 laps averages 30 s, so a 34 s lap (over 33 s) is shown with "+4.00".
                ' The average uses the gross lap count, including flagged laps.
                If (pTime / pLap) * 1.1 < pLapTime Then
                    FormMain.AddMarquee(Color.Pink, My.Resources.SQLiteString3 & " " & tpNum & " " & pLapTime.ToString("0.000") & " (" & (pLapTime - (pTime / pLap)).ToString("+0.00;-0.000") & ")")
                End If

            End If

        End Sub

        ''' <summary>
        ''' Increments and then reads the named counter, on a connection the caller has already
        ''' opened. A missing row is created with value 1 and 1 is returned, so the first id is 1. A
        ''' stored 41 becomes 42 and 42 is returned; after DeleteAllLapData resets the counter to 0,
        ''' the next id is 1.
        ''' </summary>
        Private Function GetSeq(ByVal pSeqKey As String) As Integer
            Dim tSeq As Integer = 0

            Command = Connection.CreateCommand()
            Command.CommandText = "update sys_id_seq set value=value+1 where id_name = @id_name"
            Command.Parameters.AddWithValue("@id_name", pSeqKey)
            Command.ExecuteNonQuery()
            Command.Dispose()

            Command = Connection.CreateCommand()
            Command.CommandText = "select * from sys_id_seq where id_name = @id_name"
            Command.Parameters.AddWithValue("@id_name", pSeqKey)
            DataReader = Command.ExecuteReader()
            DataReader.Read()
            If DataReader.HasRows Then
                ' The value is read as text and converted implicitly to Integer.
                tSeq = DataReader("value").ToString()
            Else
                Command = Connection.CreateCommand()
                Command.CommandText = "insert into sys_id_seq values(@id_name, 1)"
                Command.Parameters.AddWithValue("@id_name", pSeqKey)
                Command.ExecuteNonQuery()
                Command.Dispose()
                tSeq = 1
            End If

            DataReader.Close()
            Command.Dispose()

            Return tSeq

        End Function

        ''' <summary>
        ''' pNowTime must come from the same millisecond clock as the pass times. Every transponder
        ''' whose last pass is older than LapTimeMax is counted, including idle ones whose
        ''' lastPassTime is already 0, since their difference is pNowTime itself; only those still
        ''' open are closed. No 24-hour correction is made here, so a negative difference never
        ''' counts.
        ''' </summary>
        Public Function ChkTimeOutAll(ByVal pNowTime As Integer) As Integer
            Dim tCnt As Integer = 0
            Dim i As Integer
            Dim Lap As LapData

            For i = 0 To (LapDatas.Count - 1)
                Lap = LapDatas(i)
                If pNowTime - Lap.lastPassTime > LapTimeMax Then
                    tCnt = tCnt + 1
                    ' Closing writes the header with run_flg 0 and the net lap count, queues the
                    ' mail, and zeroes lastPassTime so the next pass starts a new session.
                    If Not (Lap.lastPassTime = Nothing) Then
                        OpenDB()
                        UpdateSessionH(Lap.sessionID, Lap.TPNum, Lap.sessionStartTimeStr, Lap.sessionTime, Lap.lap - Lap.errorCnt, Lap.bestLap, Lap.bestLapAt, 0)
                        CloseDB()

                        Me.SetMailQ(Lap.sessionID)
                        With Lap
                            If My.Settings.enableLapD Then LapD.PutLapDataH(.sessionID, _
                                                                            .TPNum, _
                                                                            .sessionStartTime, _
                                                                            .sessionTime, _
                                                                            .lap, _
                                                                            .bestLap, .bestLapAt)
                        End With

                        Lap.lastPassTime = Nothing
                    End If
                End If
            Next
            Return tCnt

        End Function
        ''' <summary>
        ''' Closes every open session at once, whatever the elapsed time, in the same way as
        ''' ChkTimeOutAll.
        ''' </summary>
        Public Sub ChkTimeOutForce()
            Dim i As Integer
            Dim Lap As LapData

            For i = 0 To (LapDatas.Count - 1)
                Lap = LapDatas(i)
                If Not (Lap.lastPassTime = Nothing) Then
                    OpenDB()
                    UpdateSessionH(Lap.sessionID, Lap.TPNum, Lap.sessionStartTimeStr, Lap.sessionTime, Lap.lap - Lap.errorCnt, Lap.bestLap, Lap.bestLapAt, 0)
                    CloseDB()
                    Me.SetMailQ(Lap.sessionID)
                    With Lap
                        If My.Settings.enableLapD Then LapD.PutLapDataH(.sessionID, _
                                                                        .TPNum, _
                                                                        .sessionStartTime, _
                                                                        .sessionTime, _
                                                                        .lap, _
                                                                        .bestLap, .bestLapAt)
                    End With
                    Lap.lastPassTime = Nothing
                End If
            Next
        End Sub

        ''' <summary>
        ''' Same timestamped naming as BackupNoiseData, with the same behaviour when the file is
        ''' absent or the name already exists.
        ''' </summary>
        Public Sub BackupLapData()
            If System.IO.File.Exists("lap.db") Then
                System.IO.File.Copy("lap.db", "lap" & DateTime.Now.ToString("yyyy-MM-dd-HH-mm-ss") & ".db")
            End If
        End Sub
        Public Sub DeleteAllLapData()
            ' The forced close runs first, so each open session gets its final header update and a
            ' mail queue entry, and its in-memory state is reset before the tables are emptied;
            ' the next pass then starts a new session instead of updating a deleted header.
            ChkTimeOutForce()
            OpenDB()

            Command = Connection.CreateCommand()
            Command.CommandText = "delete from session_d"
            Command.ExecuteNonQuery()
            Command.Dispose()

            Command = Connection.CreateCommand()
            Command.CommandText = "delete from session_h"
            Command.ExecuteNonQuery()
            Command.Dispose()

            Command = Connection.CreateCommand()
            ' Resetting the counter makes the next session id 1; m_tp and m_param are kept.
            Command.CommandText = "update sys_id_seq set value=0 where id_name = 'session_id' "
            Command.ExecuteNonQuery()
            Command.Dispose()

            Command = Connection.CreateCommand()
            Command.CommandText = "VACUUM"
            Command.ExecuteNonQuery()
            Command.Dispose()

            CloseDB()
        End Sub

        ''' <summary>
        ''' The timer is configured but not started here; MailTimerStart must be called before any
        ''' queued mail is sent.
        ''' </summary>
        Public Sub New()
            AddHandler SendTimer.Tick, AddressOf Timer_Tick
            SendTimer.Interval = 100
            AddHandler BWSendMail.DoWork, AddressOf BWSendMail_DoWork
            AddHandler BWSendMail.RunWorkerCompleted, AddressOf BWSendMail_RunWorkerCompleted
        End Sub
        Public Sub MailTimerStart()
            SendTimer.Start()
            TimeSound.SoundStart()
        End Sub
        ''' <summary>
        ''' Stops both the mail polling and the sound; a send run already in progress still
        ''' completes and its completion handler starts the timer again.
        ''' </summary>
        Public Sub MailTimerStop()
            SendTimer.Stop()
            TimeSound.soundStop()
        End Sub
        ''' <summary>
        ''' Stopping the timer before starting the worker keeps ticks from overlapping a running
        ''' send; RunWorkerCompleted restarts the timer, giving 100 ms between runs. If
        ''' RunWorkerAsync throws, only a fixed line is appended to Exception.log.
        ''' </summary>
        Private Sub Timer_Tick(sender As Object, e As EventArgs)
            Try
                SendTimer.Stop()
                BWSendMail.RunWorkerAsync(0)
            Catch ex As Exception
                My.Computer.FileSystem.WriteAllText("Exception.log", "CLapData_SendTimer_Timer_Tick " & vbCrLf, True, System.Text.Encoding.ASCII)
            End Try
        End Sub
        Private Sub BWSendMail_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs)

            ' Runs on a thread-pool thread; Timer_Tick always passes 0 as the argument, and the
            ' result is the number of queue entries processed.
            Dim worker As System.ComponentModel.BackgroundWorker = DirectCast(sender, System.ComponentModel.BackgroundWorker)

            ' Save the result of expensive time consuming process
            ' in the Result property of the DoWorkEventArgs parameter.

            Dim mailId As Int32 = Fix(e.Argument)
            e.Result = TimeConsumingOperation(worker, mailId)

            'Example : catch the CancelAsync()
            If worker.CancellationPending Then
                e.Cancel = True
            End If
        End Sub
        ''' <summary>
        ''' An exception thrown by SendMail during the run arrives in e.Error and its message is
        ''' logged; the timer is restarted in every case, including cancellation.
        ''' </summary>
        Private Sub BWSendMail_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
            If e.Cancelled Then

            ElseIf e.Error IsNot Nothing Then
                My.Computer.FileSystem.WriteAllText("Exception.log", "CLapData_BWSendMail " & e.Error.Message & vbCrLf, True, System.Text.Encoding.ASCII)
            End If
            SendTimer.Start()
        End Sub
        ''' <summary>
        ''' Processes only the entries present when the run starts; ids queued meanwhile wait for
        ''' the next tick. The head entry is removed in Finally, so it is dropped whether SendMail
        ''' returns False or throws; a throw also ends the run, leaving the remaining entries for
        ''' the next tick. The While body runs at most once.
        ''' </summary>
        Private Function TimeConsumingOperation(ByVal bw As System.ComponentModel.BackgroundWorker, ByVal sleepPeriod As Integer) As Integer
            Dim processTimeInMs As Integer = 0

            While Not bw.CancellationPending


                Dim tEmpty As Boolean = False
                Dim tQcount As Integer = MailList.Count
                Dim loopCounter As Integer
                For loopCounter = 0 To tQcount - 1
                    Try
                        ' Queue entries are strings and are converted back to the session id.
                        Me.SendMail(CInt(MailList(0)))
                    Finally
                        SyncLock MailList
                            MailList.RemoveAt(0)
                        End SyncLock
                    End Try
                Next
                processTimeInMs = tQcount
                Exit While
            End While
            Return processTimeInMs
        End Function

        ''' <summary>
        ''' Sends at once on the calling thread, bypassing the queue; when the lapMail setting is
        ''' off it returns True without sending anything.
        ''' </summary>
        Public Function LapMailNow(ByVal pSessionId As Integer) As Boolean
            If My.Settings.lapMail = False Then Return True
            Return SendMail(pSessionId)

        End Function

        ''' <summary>
        ''' Gathers the recipient, header and body through ConnectionMail and closes it before any
        ''' network traffic, then posts them form-encoded; the result is True only when the response
        ''' body is exactly "OK". Session id 0 yields the configured own address and sample text,
        ''' making a test message. A failed send is not retried.
        ''' </summary>
        Private Function SendMail(pSessionID As Integer) As Boolean

            If Not Me.IsInternetConnected Then Return False

            Me.OpenDB4Mail()
            Dim tUrl As String = ServerName & "/practice/lap_mail.php"
            Dim tEncoding = System.Text.Encoding.GetEncoding("utf-8")
            Dim tFrom As String = My.Settings.mailAddress
            Dim tTo As String = GetMailTo(pSessionID)
            Dim tKey As String = "YOUR_MAIL_KEY"
            Dim tMailSubject As String = "Lap Time Mail Service - " & My.Settings.trackName & " -"
            Dim tMailTextHeader As String = GetLapHeader(pSessionID)
            Dim tMailTextBody As String = GetLapBody(pSessionID)
            Dim tCult As String = System.Globalization.CultureInfo.CurrentCulture.Name()

            Me.CloseDB4Mail()
            ' An empty recipient, such as a transponder with no m_tp row or no mail address, sends
            ' nothing and returns False.
            If Not (tTo = "") Then
                ' Each field is URL-encoded separately, and header and body are joined into the
                ' single mail_text field.
                Dim tData As String = "to=" & System.Net.WebUtility.UrlEncode(tTo) _
                                           & "&from=" & System.Net.WebUtility.UrlEncode(tFrom) _
                                           & "&key=" & System.Net.WebUtility.UrlEncode(tKey) _
                                           & "&mail_subject=" & System.Net.WebUtility.UrlEncode(tMailSubject) _
                                           & "&cult=" & System.Net.WebUtility.UrlEncode(tCult) _
                                           & "&mail_text=" & System.Net.WebUtility.UrlEncode(tMailTextHeader _
                                           & tMailTextBody)
                Dim tWebClient As New System.Net.WebClient()
                tWebClient.Encoding = tEncoding
                tWebClient.Headers.Add("Content-Type", "application/x-www-form-urlencoded")
                Dim TResult As String = ""
                Try
                    ' Any transport or HTTP error is caught and reported as False.
                    TResult = tWebClient.UploadString(tUrl, tData)
                Catch ex As Exception
                    tWebClient.Dispose()
                    Return False
                End Try
                tWebClient.Dispose()
                If TResult = "OK" Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If

        End Function
        ''' <summary>
        ''' Two checks: some network interface is up, then a HEAD request to ServerName succeeds.
        ''' GetResponse throws for error status codes, so any failure, an HTTP error included,
        ''' returns False; the response is closed in Finally.
        ''' </summary>
        Private Function IsInternetConnected() As Boolean


            If Not System.Net.NetworkInformation.NetworkInterface.GetIsNetworkAvailable() Then
                Return False
            End If


            Dim request As System.Net.HttpWebRequest = Nothing
            Dim response As System.Net.HttpWebResponse = Nothing

            Try
                request = System.Net.WebRequest.Create(ServerName)
                request.Method = "HEAD"
                response = request.GetResponse()

                Return True
            Catch
                Return False
            Finally
                If response IsNot Nothing Then
                    response.Close()
                End If
            End Try

        End Function

        ''' <summary>
        ''' Nothing is queued while the lapMail setting is off; the lock matters because the worker
        ''' removes entries on another thread.
        ''' </summary>
        Private Sub SetMailQ(ByVal pSessionID As Integer)

            If My.Settings.lapMail Then
                SyncLock MailList
                    MailList.Add(pSessionID)
                End SyncLock
            End If
        End Sub
        ''' <summary>
        ''' Session 0 returns the configured own address. Otherwise the left join yields an empty
        ''' string when the session's transponder has no m_tp row, while a session id with no header
        ''' row makes Rows(0) throw.
        ''' </summary>
        Private Function GetMailTo(ByVal pSessionID As Integer) As String
            If pSessionID = 0 Then Return My.Settings.mailAddress
            Dim MailAdd As String
            Dim dataTable As New DataTable
            Dim tSql As String = "select m_tp.mail_add MailAdd from session_h left join m_tp on session_h.tp_no=m_tp.tp_no where session_h.session_id =" & pSessionID.ToString
            Dim DataAdapter As New SQLiteDataAdapter(tSql, Me.ConnectionMail)
            DataAdapter.Fill(dataTable)
            MailAdd = dataTable.Rows(0)("MailAdd").ToString
            DataAdapter.Dispose()
            dataTable.Dispose()
            Return MailAdd
        End Function
        ''' <summary>
        ''' Laps needed to cross the line after pRaceTime minutes at an average of pAveTime seconds:
        ''' floor(race seconds / average) + 1. Five minutes at 32.5 s gives 300 / 32.5 = 9.23, so 10
        ''' laps.
        ''' </summary>
        Private Function CalcExpPaceLap(ByVal pRaceTime As Integer, ByVal pAveTime As Double) As Integer
            Dim ExpLaps As Integer
            ExpLaps = (Math.Floor((pRaceTime * 60) / pAveTime) + 1)
            Return ExpLaps
        End Function
        ''' <summary>
        ''' How far that last lap finishes beyond the race length, in seconds: 10 × 32.5 − 300 =
        ''' 25.0, printed by GetLapHeader as "5:25.0". An exact division still adds a lap: 3 minutes
        ''' at 30 s gives 7 laps and 30.0.
        ''' </summary>
        Private Function CalcExpPaceTime(ByVal pRaceTime As Integer, ByVal pAveTime As Double) As Double
            Dim ExpLaps As Integer
            Dim ExpTime As Double
            ExpLaps = (Math.Floor((pRaceTime * 60) / pAveTime) + 1)
            ExpTime = ExpLaps * pAveTime - (pRaceTime * 60)
            Return ExpTime
        End Function
        ''' <summary>
        ''' Session 0 returns fixed sample text. Otherwise one query over the header joined with
        ''' m_tp gives number, class, driver, start, best lap in seconds and average lap, and the
        ''' forecast block is added only when at least one forecast setting is on and the average is
        ''' not NULL.
        ''' </summary>
        Private Function GetLapHeader(ByVal pSessionID As Integer) As String
            If pSessionID = 0 Then
                Return "TP Num: #XXXXXXX" & vbCrLf _
                     & "Class: XXXXXXX" & vbCrLf _
                     & "Driver: XXXX XXXXXX" & vbCrLf _
                     & "Start Time: 2012-10-10 00:00:00" & vbCrLf _
                     & "Best Lap: XXX.XXX (XXX)" & vbCrLf _
                     & "Ave Lap: XXX.XXX" & vbCrLf _
                     & "Forecast Pace:" & vbCrLf _
                     & " 3min: 00L 3:00.0" & vbCrLf _
                     & " 5min: 00L 5:00.0" & vbCrLf _
                     & " 8min: 00L 8:00.0" & vbCrLf & vbCrLf
            End If

            Dim dataAdapter As SQLiteDataAdapter
            Dim dataTable As New DataTable
            ' The average is session_time/1000/laps, where laps is net of flagged laps while
            ' session_time includes them; SQLite returns NULL on division by zero, so a session
            ' with no net laps gets a NULL AveLap, hence the IsDBNull checks below.
            Dim tSql As String = "select session_h.tp_no TPNum, m_tp.class Class, m_tp.driver_name Driver, " _
                                & "session_h.session_start_time StartTime, " _
                                & "round(cast(session_h.best_lap as real)/1000, 3) BestLap, " _
                                & "session_h.best_lap_at BestLapAt, " _
                                & "round(cast(session_time as real)/1000/laps, 3) AveLap " _
                                & "from session_h " _
                                & "left join m_tp on session_h.tp_no=m_tp.tp_no " _
                                & "where session_h.session_id =" & pSessionID.ToString

            dataAdapter = New SQLiteDataAdapter(tSql, Me.ConnectionMail)
            dataAdapter.Fill(dataTable)


            Dim AveLap As String

            Dim Header As String

            AveLap = ""
            If Not IsDBNull(dataTable.Rows(0)("AveLap")) Then
                AveLap = CDbl(dataTable.Rows(0)("AveLap")).ToString("0.000")
            End If
            Header = "TP Num: #" & dataTable.Rows(0)("TPNum").ToString & vbCrLf _
                    & "Class: " & dataTable.Rows(0)("Class").ToString & vbCrLf _
                    & "Driver: " & dataTable.Rows(0)("Driver").ToString & vbCrLf _
                    & "Start Time: " & dataTable.Rows(0)("StartTime").ToString & vbCrLf _
                    & "Best Lap: " & CDbl(dataTable.Rows(0)("BestLap")).ToString("0.000") _
                    & " (" & dataTable.Rows(0)("BestLapAt").ToString & ")" & vbCrLf _
                    & "Ave Lap: " & AveLap & vbCrLf
            If My.Settings.expectedTime3 Or _
               My.Settings.expectedTime5 Or _
               My.Settings.expectedTime8 Or _
               My.Settings.expectedTime10 Then
                If Not TypeOf (dataTable.Rows(0)("AveLap")) Is System.DBNull Then

                    Header = Header & "Forecast Pace:" & vbCrLf
                    If My.Settings.expectedTime3 Then
                        Header = Header & "  3min: " & CalcExpPaceLap(3, CDbl(dataTable.Rows(0)("AveLap"))).ToString & "L " _
                                        & "3:" & CalcExpPaceTime(3, CDbl(dataTable.Rows(0)("AveLap"))).ToString("00.0") & vbCrLf
                    End If
                    If My.Settings.expectedTime5 Then
                        Header = Header & "  5min: " & CalcExpPaceLap(5, CDbl(dataTable.Rows(0)("AveLap"))).ToString & "L " _
                                        & "5:" & CalcExpPaceTime(5, CDbl(dataTable.Rows(0)("AveLap"))).ToString("00.0") & vbCrLf
                    End If
                    If My.Settings.expectedTime8 Then
                        Header = Header & "  8min: " & CalcExpPaceLap(8, CDbl(dataTable.Rows(0)("AveLap"))).ToString & "L " _
                                        & "8:" & CalcExpPaceTime(8, CDbl(dataTable.Rows(0)("AveLap"))).ToString("00.0") & vbCrLf
                    End If
                    If My.Settings.expectedTime10 Then
                        Header = Header & "  10min: " & CalcExpPaceLap(10, CDbl(dataTable.Rows(0)("AveLap"))).ToString & "L " _
                                        & "10:" & CalcExpPaceTime(10, CDbl(dataTable.Rows(0)("AveLap"))).ToString("00.0") & vbCrLf
                    End If
                End If
            End If
            Header = Header & vbCrLf
            dataAdapter.Dispose()
            dataTable.Dispose()
            Return Header
        End Function
        ''' <summary>
        ''' Session 0 returns sample lines. Otherwise one line per detail row ordered by lap,
        ''' starting from the second row so the lap-0 start pass is left out; a line looks like "LAP
        ''' 003  01:05.432  28.000  -- BL --".
        ''' </summary>
        Private Function GetLapBody(ByVal pSessionID As Integer) As String
            If pSessionID = 0 Then
                Return "LAP 001  00:00.000   0.000" & vbCrLf _
                & "LAP 002  00:00.000   0.000" & vbCrLf _
                & "LAP 003  00:00.000   0.000" & vbCrLf _
                & "LAP 004  00:00.000   0.000" & vbCrLf _
                & "LAP 005  00:00.000   0.000" & vbCrLf & vbCr _
                & "----- Race Management Practice -----"
            End If
            Dim dataAdapter2 As SQLiteDataAdapter
            Dim dataTable2 As DataTable

            Dim Result As String = ""

            dataTable2 = New DataTable
            ' SessionTime joins HH:MM:SS from whole seconds (SQLite integer division truncates)
            ' with the last three digits of the millisecond count: 65432 gives "00:01:05.432", and
            ' Substring(3) below trims it to "01:05.432".
            Dim tSql2 As String = "select substr(datetime(d.pass_time/1000,'unixepoch'), -8,8) PassTime, " _
                        & "d.lap Lap, " _
                        & "substr(datetime(d.session_time/1000,'unixepoch'), -8,8)|| '.' || substr(substr(d.session_time, -3,3)||'00', 1,3) SessionTime, " _
                        & "cast(d.lap_time as real)/1000 LapTime, " _
                        & "case when d.lap_time = 0 then null else cast(d.lap_time - h.best_lap as real)/1000 end Diff, " _
                        & "d.hit Hit, " _
                        & "d.count Count, " _
                        & "case when d.error_flg=0 then 'OK' else 'NG' end Stat " _
                        & "from session_d d, session_h h " _
                        & "where d.session_id=h.session_id and d.session_id=" & pSessionID.ToString & " " _
                        & "order by lap"

            dataAdapter2 = New SQLiteDataAdapter(tSql2, Me.ConnectionMail)
            dataAdapter2.Fill(dataTable2)


            Dim i As Integer
            ' Row 0 is the lap-0 start pass, which has a NULL Diff and is skipped by starting at
            ' 1.
            For i = 1 To (dataTable2.Rows.Count - 1)
                Result = Result & "LAP " & CInt(dataTable2.Rows(i)("Lap")).ToString("000") _
                    & "  " & dataTable2.Rows(i)("SessionTime").ToString.Substring(3) _
                    & "  " & CDbl(dataTable2.Rows(i)("LapTime")).ToString("0.000")
                If Not (i = 0) Then
                    ' Diff is this lap minus the session best in seconds, so exactly 0 marks a
                    ' best lap; "-- NG --" follows for flagged rows, and one line can carry both
                    ' markers.
                    If CDbl(dataTable2.Rows(i)("Diff")) = 0 Then
                        Result = Result & "  -- BL --"
                    End If
                    If dataTable2.Rows(i)("Stat") = "NG" Then
                        Result = Result & "  -- NG --"
                    End If
                End If
                Result = Result & vbCrLf
            Next

            Result = Result & vbCrLf & "----- sytenix's Practice -----"

            dataAdapter2.Dispose()
            dataTable2.Dispose()

            Return Result
        End Function

        ''' <summary>
        ''' Returns the value for pKey, or "" when there is no row; key is the primary key, so at
        ''' most one row exists. CloseDB at the end closes the main connection even when a caller
        ''' had opened it beforehand.
        ''' </summary>
        Public Function GetParam(ByVal pKey As String) As String

            Dim tValue As String = ""
            Dim DataAdapter As SQLiteDataAdapter
            Dim dataTable As New DataTable


            OpenDB()

            Dim tSql As String = "select value from m_param where key=@key"
            DataAdapter = New SQLiteDataAdapter(tSql, Me.Connection)
            DataAdapter.SelectCommand.Parameters.AddWithValue("@key", pKey)
            DataAdapter.Fill(dataTable)

            If dataTable.Rows.Count = 1 Then
                tValue = dataTable.Rows(0)("value")
            Else
                tValue = ""
            End If

            CloseDB()

            dataTable.Dispose()
            Return tValue

        End Function

        ''' <summary>
        ''' Upsert: update first and insert only when the update touched no rows; the insert reuses
        ''' the same command, whose two parameters are still bound. A null key or value is stored as
        ''' "".
        ''' </summary>
        Public Sub SetParam(ByVal pKey As String, ByVal pValue As String)

            OpenDB()

            Command = Connection.CreateCommand()
            Command.CommandText = "update m_param set value = @value where key = @key"
            Command.Parameters.AddWithValue("@value", If(pValue, ""))
            Command.Parameters.AddWithValue("@key", If(pKey, ""))

            If Command.ExecuteNonQuery = 0 Then
                Command.CommandText = "insert into m_param values(@key, @value)"
                Command.ExecuteNonQuery()
            End If

            Command.Dispose()

            CloseDB()

        End Sub
        ''' <summary>
        ''' Counts distinct transponders with a session started today: the inner query groups
        ''' today's headers by tp_no and the outer one counts the groups. date('now','localtime') is
        ''' today's date as YYYY-MM-DD, and the text comparison selects only today's starts when the
        ''' stored start text begins with a date in that same form.
        ''' </summary>
        Public Function GetCntDriver() As Integer

            Dim tCnt As Integer = 0
            Dim DataAdapter As SQLiteDataAdapter
            Dim dataTable As New DataTable

            OpenDB()
            Dim tSql As String = "select count(*) cnt from (select count(*) from session_h where session_start_time > date('now','localtime') group by tp_no)"
            DataAdapter = New SQLiteDataAdapter(tSql, Me.Connection)
            DataAdapter.Fill(dataTable)

            If dataTable.Rows.Count = 1 Then
                tCnt = dataTable.Rows(0)("cnt")
            Else
                tCnt = 0
            End If

            dataTable.Dispose()
            DataAdapter.Dispose()

            CloseDB()
            Return tCnt

        End Function
        ''' <summary>
        ''' Same date test as GetCntDriver, counting session headers instead of transponders.
        ''' </summary>
        Public Function GetCntRun() As Integer

            Dim tCnt As Integer = 0
            Dim DataAdapter As SQLiteDataAdapter
            Dim dataTable As New DataTable

            OpenDB()
            Dim tSql As String = "select count(*) cnt from session_h where session_start_time > date('now','localtime');"
            DataAdapter = New SQLiteDataAdapter(tSql, Me.Connection)
            DataAdapter.Fill(dataTable)

            If dataTable.Rows.Count = 1 Then
                tCnt = dataTable.Rows(0)("cnt")
            Else
                tCnt = 0
            End If

            dataTable.Dispose()
            DataAdapter.Dispose()
            CloseDB()
            Return tCnt

        End Function

        ''' <summary>
        ''' Counts today's detail rows by rec_time, so every lap-0 start pass and every flagged lap
        ''' is counted too.
        ''' </summary>
        Public Function GetCntLap() As Integer

            Dim tCnt As Integer = 0
            Dim DataAdapter As SQLiteDataAdapter
            Dim dataTable As New DataTable

            OpenDB()
            Dim tSql As String = "select count(*) cnt from session_d where rec_time > date('now','localtime')"
            DataAdapter = New SQLiteDataAdapter(tSql, Me.Connection)
            DataAdapter.Fill(dataTable)

            If dataTable.Rows.Count = 1 Then
                tCnt = dataTable.Rows(0)("cnt")
            Else
                tCnt = 0
            End If

            dataTable.Dispose()
            DataAdapter.Dispose()
            CloseDB()
            Return tCnt

        End Function

    End Class

    ''' <summary>
    ''' Per-transponder state between passes, times in pass-clock milliseconds. lastPassTime 0 means
    ''' no open session; lap counts every pass after the start, flagged ones included, and errorCnt
    ''' counts the flagged ones; bestLap is in ms with bestLapAt its lap number; sessionStartTimeStr
    ''' is the text reused for every header write.
    ''' </summary>
    Public Class LapData
        Public TPNum As Integer
        Public lastPassTime As Integer
        Public sessionStartTime As Integer
        Public sessionStartTimeStr As String
        Public sessionTime As Integer
        Public sessionID As Integer
        Public lap As Integer
        Public lapTime As Integer
        Public bestLap As Integer
        Public bestLapAt As Integer
        Public errorCnt As Integer
    End Class


    ''' <summary>
    ''' Edits one m_tp row: getTPinfo loads it or blanks the fields and sets noRecord, the caller
    ''' changes the properties, and saveTPInfo inserts or updates according to noRecord. Without a
    ''' prior getTPinfo, noRecord stays False and saveTPInfo always updates.
    ''' </summary>
    Public Class TPInfo
        Private Connection As New SQLiteConnection
        Private Command As SQLiteCommand
        Private DataReader As SQLiteDataReader

        Public Sub New()

        End Sub
        ''' <summary>
        ''' The number is bound as text and a null becomes ""; every field is overwritten, so no
        ''' value from an earlier lookup survives.
        ''' </summary>
        Public Sub getTPinfo(ByVal pTPNum As String)
            _TPNum = pTPNum
            OpenDB()
            Command = Connection.CreateCommand()
            Command.CommandText = "select * from m_tp where tp_no = @tp_no"
            Command.Parameters.AddWithValue("@tp_no", If(_TPNum, ""))
            DataReader = Command.ExecuteReader()

            DataReader.Read()

            If DataReader.HasRows Then
                _ClassName = DataReader("class").ToString()
                _DriverName = DataReader("driver_name").ToString()
                _MailAddress = DataReader("mail_add").ToString()
                _HideData = DataReader("data_hide")
                noRecord = False
            Else
                _ClassName = ""
                _DriverName = ""
                _MailAddress = ""
                _HideData = 0
                noRecord = True
            End If
            Command.Dispose()
            CloseDB()

        End Sub
        Public Sub saveTPInfo()

            OpenDB()

            If Me.noRecord Then

                Command = Connection.CreateCommand()
                ' New rows get an empty password and time_read 0; HideData is formatted into the
                ' SQL while the text fields are bound as parameters.
                Command.CommandText = "insert into m_tp values(@tp_no, @driver_name, @class, @mail_add, " _
                & "''" _
                & ", 0" _
                & ", " _
                & _HideData.ToString _
                & " )"
                Command.Parameters.AddWithValue("@tp_no", If(_TPNum, ""))
                Command.Parameters.AddWithValue("@driver_name", If(_DriverName, ""))
                Command.Parameters.AddWithValue("@class", If(_ClassName, ""))
                Command.Parameters.AddWithValue("@mail_add", If(_MailAddress, ""))

                Command.ExecuteNonQuery()
                Command.Dispose()

            Else

                Command = Connection.CreateCommand()
                ' An update leaves password and time_read as they are.
                Command.CommandText = "update m_tp set driver_name = @driver_name" _
                 & ", class = @class" _
                 & ", mail_add = @mail_add" _
                 & ", data_hide = " _
                 & _HideData.ToString _
                 & " where tp_no = @tp_no"
                Command.Parameters.AddWithValue("@driver_name", If(_DriverName, ""))
                Command.Parameters.AddWithValue("@class", If(_ClassName, ""))
                Command.Parameters.AddWithValue("@mail_add", If(_MailAddress, ""))
                Command.Parameters.AddWithValue("@tp_no", If(_TPNum, ""))
                Command.ExecuteNonQuery()
                Command.Dispose()

            End If

            CloseDB()
        End Sub
        ''' <summary>
        ''' No existence check and New=False, so lap.db must already exist; each public method pairs
        ''' one OpenDB with one CloseDB.
        ''' </summary>
        Private Sub OpenDB()
            Connection.ConnectionString = "Version=3;Data Source=lap.db;New=False;Compress=True;Pooling=True;"
            Connection.SetPassword("DB_PASSWORD")
            Connection.Open()
        End Sub

        Private Sub CloseDB()
            If DataReader IsNot Nothing Then DataReader.Close()
            Connection.Close()
        End Sub

        Public Sub Export(ByVal pFileName As String)
        End Sub
        ''' <summary>
        ''' Reads a tab-separated UTF-8 file whose columns are driver name, class, transponder
        ''' number and an optional mail address, and upserts each line through a single TPInfo. An
        ''' error on one line, such as fewer than three fields, skips that line silently; only a
        ''' failure of the parser itself makes the result False. With no declared return type, the
        ''' Boolean is returned as Object.
        ''' </summary>
        Public Function [Import](ByVal pFileName As String)
            Dim tTPInfo As New SQLiteModule.TPInfo
            Dim tReturn As Boolean = True
            ' CSVファイルを開く (#1)
            Using parser As New Microsoft.VisualBasic.FileIO.TextFieldParser(pFileName, System.Text.Encoding.GetEncoding("UTF-8"))
                Dim fields() As String

                ' タブ区切りに設定 (#2)
                Try
                    parser.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited
                    parser.SetDelimiters(vbTab)

                    Do Until parser.EndOfData

                        'フィールドを読み込む (#4)
                        fields = parser.ReadFields()
                        Try
                            ' Loading first sets noRecord and keeps the stored mail address and
                            ' HideData, so a line without a fourth column leaves the existing
                            ' address unchanged.
                            tTPInfo.getTPinfo(fields(2))
                            tTPInfo.TPNum = fields(2)
                            tTPInfo.ClassName = fields(1)
                            tTPInfo.DriverName = fields(0)
                            If fields.Count > 3 AndAlso Not fields(3) = "" Then
                                tTPInfo.MailAddress = fields(3)
                            End If
                            tTPInfo.saveTPInfo()
                        Catch ex As Exception

                        End Try

                    Loop
                Catch ex As Exception
                    tReturn = False
                End Try
            End Using

            Return tReturn
        End Function

        Private _noRecord As Boolean
        Private _TPNum As String
        Private _ClassName As String
        Private _DriverName As String
        Private _MailAddress As String
        Private _HideData As Integer

        Property noRecord() As Boolean
            Get
                Return _noRecord
            End Get
            Set(ByVal value As Boolean)
                _noRecord = value
            End Set
        End Property
        Property TPNum() As String
            Get
                Return _TPNum
            End Get
            Set(ByVal value As String)
                _TPNum = value
            End Set
        End Property
        Property ClassName() As String
            Get
                Return _ClassName
            End Get
            Set(ByVal value As String)
                _ClassName = value
            End Set
        End Property
        Property DriverName() As String
            Get
                Return _DriverName
            End Get
            Set(ByVal value As String)
                _DriverName = value
            End Set
        End Property
        Property MailAddress() As String
            Get
                Return _MailAddress
            End Get
            Set(ByVal value As String)
                _MailAddress = value
            End Set
        End Property
        Property HideData() As Integer
            Get
                Return _HideData
            End Get
            Set(ByVal value As Integer)
                _HideData = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Loads one detail row by session and lap, then DeleteLap or UnDeleteLap toggles its error
    ''' flag and rebuilds the header totals from the valid rows; the row itself is never removed.
    ''' </summary>
    Public Class LapEdit

        Private Connection As New SQLiteConnection
        Private Command As SQLiteCommand
        Private DataReader As SQLiteDataReader

        Public Sub New()
        End Sub

        Private _sessionID As Integer
        Private _lap As Integer
        Private _lapTime As Double
        Private _errFlg As Integer

        Property sessionID() As Integer
            Get
                Return _sessionID
            End Get
            Set(ByVal value As Integer)
                _sessionID = value
            End Set
        End Property
        Property lap() As Integer
            Get
                Return _lap
            End Get
            Set(ByVal value As Integer)
                _lap = value
            End Set
        End Property
        Property lapTime() As Double
            Get
                Return _lapTime
            End Get
            Set(ByVal value As Double)
                _lapTime = value
            End Set
        End Property
        Property errFlg() As Integer
            Get
                Return _errFlg
            End Get
            Set(ByVal value As Integer)
                _errFlg = value
            End Set
        End Property

        ''' <summary>
        ''' The lap time is converted to seconds as a Double; when no row matches, every field is 0,
        ''' so a following DeleteLap targets session 0 and lap 0.
        ''' </summary>
        Public Sub getLapData(ByVal pSessionID As Integer, ByVal pLap As Integer)
            OpenDB()
            Command = Connection.CreateCommand()
            Command.CommandText = "select * from session_d where session_id = " & pSessionID.ToString & " and lap =" & pLap.ToString
            DataReader = Command.ExecuteReader()

            DataReader.Read()

            If DataReader.HasRows Then
                _sessionID = DataReader("session_id")
                _lap = DataReader("lap")
                _lapTime = DataReader("lap_time") / 1000
                _errFlg = DataReader("error_flg")
            Else
                _sessionID = 0
                _lap = 0
                _lapTime = 0
                _errFlg = 0
            End If
            CloseDB()
        End Sub

        ''' <summary>
        ''' The flag update and the header rebuild run on the same open connection, so the rebuild
        ''' already sees the new flag.
        ''' </summary>
        Public Sub DeleteLap()
            OpenDB()
            Command = Connection.CreateCommand()
            Command.CommandText = "update session_d set error_flg = 1 where session_id =" & _sessionID.ToString & " and lap = " & _lap.ToString
            Command.ExecuteNonQuery()
            Command.Dispose()
            UpdateSession_h()
            CloseDB()
        End Sub
        Public Sub UnDeleteLap()
            OpenDB()
            Command = Connection.CreateCommand()
            Command.CommandText = "update session_d set error_flg = 0 where session_id =" & _sessionID.ToString & " and lap = " & _lap.ToString
            Command.ExecuteNonQuery()
            Command.Dispose()
            UpdateSession_h()
            CloseDB()
        End Sub

        ''' <summary>
        ''' Rebuilds the header from rows with error_flg 0: laps is their count minus one for the
        ''' start row, best_lap the smallest non-zero lap time, session_time the largest session
        ''' time among them. Valid rows lap 0 (0), lap 1 (30000) and lap 3 (28000) with lap 2
        ''' flagged give laps 2 and best 28000 at lap 3, matching SetPassData's figures. run_flg is
        ''' not touched.
        ''' </summary>
        Private Sub UpdateSession_h()

            Dim SessionTime As Integer
            Dim Laps As Integer
            Dim bestLap As Integer
            Dim bestLapAt As Integer

            Command = Connection.CreateCommand()
            Command.CommandText = "select count(*) - 1 laps, " _
                                  & "min(case when lap_time = 0 then null else lap_time end) best_lap, " _
                                  & "max(session_time) as session_time " _
                                  & "from session_d " _
                                  & "where error_flg=0 and " _
                                  & " session_id = " & _sessionID.ToString

            DataReader = Command.ExecuteReader()
            DataReader.Read()
            Command.Dispose()
            ' An aggregate query without GROUP BY always returns one row, so this branch is always
            ' taken.
            If DataReader.HasRows Then

                SessionTime = DataReader("session_time")
                Laps = DataReader("laps")

                If Not IsDBNull(DataReader("best_lap")) Then
                    bestLap = DataReader("best_lap")
                    DataReader.Close()
                    Command = Connection.CreateCommand()

                    ' The best lap's number is found by matching its time among the valid rows;
                    ' when two laps share that time, the row SQLite returns first is used.
                    Command.CommandText = "select lap from session_d " _
                                          & "where error_flg=0 and session_id = " & _sessionID.ToString _
                                          & " and lap_time = " & bestLap.ToString

                    DataReader = Command.ExecuteReader()
                    DataReader.Read()
                    Command.Dispose()
                    bestLapAt = DataReader("lap")
                Else
                    bestLap = 0
                    bestLapAt = 0
                End If
                DataReader.Close()
                Command = Connection.CreateCommand()
                Command.CommandText = "update session_h set laps = " & Laps.ToString _
                                      & ", best_lap = " & bestLap.ToString _
                                      & ", best_lap_at = " & bestLapAt.ToString _
                                      & ", session_time = " & SessionTime.ToString _
                                      & " where session_id =" & _sessionID.ToString

                Command.ExecuteNonQuery()
                Command.Dispose()

            End If

        End Sub

        ''' <summary>
        ''' Same connection settings as TPInfo.OpenDB: no existence or state check, and lap.db must
        ''' already exist.
        ''' </summary>
        Private Sub OpenDB()
            Connection.ConnectionString = "Version=3;Data Source=lap.db;New=False;Compress=True;Pooling=True"
            Connection.SetPassword("DB_PASSWORD")
            Connection.Open()
        End Sub

        Private Sub CloseDB()
            If DataReader IsNot Nothing Then DataReader.Close()
            Connection.Close()
        End Sub
    End Class

End Module
End Namespace
