Imports System.Data.SQLite
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>One working folder for the run (lap.db, noise.db), the settings the tests rely on, and helpers.</summary>
Public Module TestEnvironment
    Private ReadOnly Folder As String = InitFolder()

    Private Function InitFolder() As String
        Dim dir As String = Path.Combine(Path.GetTempPath(), "laptimer-tests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Directory.SetCurrentDirectory(dir)
        With My.MySettings.Default
            .firstBoot = False
            .lapMin = 5000
            .lapMax = "60000"
            .enableLapD = False
            .lapMail = False
            .timeRead = False
            .adEnable = False
            .rc2Mode = False
            .secretMode = False
            .comPortID = 0
            .updateIntaval = 1
        End With
        Return dir
    End Function

    Public Sub Init()
        Directory.SetCurrentDirectory(Folder)
    End Sub

    Public Function Query(ByVal sql As String, ByVal Optional file As String = "lap.db") As DataTable
        Return QueryFile(file, sql)
    End Function

    ''' <summary>A query on lap.db whose values are passed as the parameters @p0, @p1, …</summary>
    Public Function QueryValues(ByVal sql As String, ByVal ParamArray values() As Object) As DataTable
        Return QueryFile("lap.db", sql, values)
    End Function

    Private Function QueryFile(ByVal file As String, ByVal sql As String, ByVal ParamArray values() As Object) As DataTable
        Using con As New SQLiteConnection("Data Source=" & file)
            con.SetPassword("DB_PASSWORD")
            con.Open()
            Dim table As New DataTable
            Using adapter As New SQLiteDataAdapter(sql, con)
                For i As Integer = 0 To values.Length - 1
                    adapter.SelectCommand.Parameters.AddWithValue("@p" & i, values(i))
                Next
                adapter.Fill(table)
            End Using
            Return table
        End Using
    End Function

    Public Function Scalar(ByVal sql As String) As Object
        Return Query(sql).Rows(0)(0)
    End Function

    ''' <summary>Runs the body on its own STA thread, as the program's UI thread; rethrows its failure.</summary>
    Public Sub OnUiThread(ByVal body As Action)
        Dim failure As Exception = Nothing
        Dim t As New Thread(Sub()
                                Try
                                    body()
                                Catch ex As Exception
                                    failure = ex
                                End Try
                            End Sub)
        t.SetApartmentState(ApartmentState.STA)
        t.Start()
        t.Join()
        If failure IsNot Nothing Then Throw New Exception(failure.Message, failure)
    End Sub

    ''' <summary>Pumps window messages until the condition holds or the time runs out.</summary>
    Public Function PumpUntil(ByVal condition As Func(Of Boolean), ByVal seconds As Integer) As Boolean
        Dim deadline As DateTime = DateTime.Now.AddSeconds(seconds)
        While DateTime.Now < deadline
            Application.DoEvents()
            If condition() Then Return True
            Thread.Sleep(50)
        End While
        Return condition()
    End Function

    ''' <summary>
    ''' Answers the program's modal dialogs on the thread that makes it, as a user would: message
    ''' boxes with Yes or OK (their texts are kept), the password dialog with Password.
    ''' </summary>
    Public Class DialogAnswerer
        Implements IDisposable
        Public ReadOnly Messages As New List(Of String)
        Public Password As String = "0000"
        Private WithEvents Ticker As New System.Windows.Forms.Timer With {.Interval = 100}

        Public Sub New()
            Ticker.Start()
        End Sub

        Private Sub Answer(ByVal sender As Object, ByVal e As EventArgs) Handles Ticker.Tick
            For Each form As Form In Application.OpenForms.Cast(Of Form).ToArray()
                If form.Visible AndAlso form.GetType().Name = "MessageBoxForm" Then
                    Messages.Add(CStr(form.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(form)))
                    form.DialogResult = DialogResult.Yes
                ElseIf form.Visible AndAlso TypeOf form Is Practice.DialogConfigPasswd Then
                    CType(form, Practice.DialogConfigPasswd).TextBoxPassword.Text = Password
                    CType(form, Practice.DialogConfigPasswd).OK_Button.PerformClick()
                End If
            Next
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Ticker.Stop()
        End Sub
    End Class

    Public Function FreePort() As Integer
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        listener.Stop()
        Return port
    End Function

    ''' <summary>Starts a stand-in program beside the tests under Mono and waits for its first line (it listens).</summary>
    Private Function StartStandIn(ByVal exeName As String, ByVal arguments As String) As Process
        Dim exe As String = Path.Combine(Path.GetDirectoryName(GetType(TestEnvironment).Assembly.Location), exeName)
        Dim info As New ProcessStartInfo("mono", """" & exe & """ " & arguments)
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        Dim standIn As Process = Process.Start(info)
        standIn.StandardOutput.ReadLine()
        Return standIn
    End Function

    ''' <summary>Starts the decoder stand-in on a free port with the given input and points COM1 at it.</summary>
    Public Function StartDecoder(ByVal input As String, ByVal id As String, ByVal speed As Integer) As Process
        Dim port As Integer = FreePort()
        Dim inputFile As String = Path.Combine(Folder, "decoder-" & port & ".txt")
        File.WriteAllText(inputFile, input)
        Dim decoder As Process = StartStandIn("Decoder.exe", """" & inputFile & """ --port " & port & " --id " & id & " --speed " & speed)
        Environment.SetEnvironmentVariable("PRACTICE_DECODER_PORT", port.ToString)
        Return decoder
    End Function

    ''' <summary>Starts the web server stand-in on a free port with its files in a new folder; the
    ''' program's web requests go to it as to a proxy, as http_proxy does for the program.</summary>
    Public Function StartWebServer(ByRef folderOut As String) As Process
        Dim port As Integer = FreePort()
        folderOut = Path.Combine(Folder, "web-" & port)
        Directory.CreateDirectory(folderOut)
        Dim server As Process = StartStandIn("WebServer.exe", "--port " & port & " --dir """ & folderOut & """")
        Net.WebRequest.DefaultWebProxy = New Net.WebProxy("http://127.0.0.1:" & port)
        Return server
    End Function
End Module
