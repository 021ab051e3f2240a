Imports Microsoft.Win32
Imports System.Reflection
Imports System.Net.NetworkInformation
Imports System.Net
Imports System.IO

Imports System.DirectoryServices
Imports System.Security.Principal

Namespace Practice
''' <summary>
''' アプリケーションプランクラス - License
''' </summary>
Public Class MyLicense
    ''' <summary>
    ''' Base address for every server call: the three message and status endpoints and the licence
    ''' endpoint append their paths to it, and IsInternetConnected sends its HEAD probe to this
    ''' root.
    ''' </summary>
    Dim ServerName As String = "http://www.sytenix.example"
    ''' <summary>
    ''' Subkey under HKEY_CURRENT_USER where GetRegValue and SetRegValue keep the "LastUse" and "ID"
    ''' values, so the stored dates are per Windows user.
    ''' </summary>
    Dim RegKeyBase As String = "SOFTWARE\sytenix-studio\Practice\1.0"   '変更

    ''' <summary>
    ''' Ｗｉｎｄｏｗｓログインユーザーを一意に特定するＳＩＤを返します
    ''' </summary>
    ''' <returns>末尾5文字を除いたセキュリティＩＤが返ります</returns>
    Function GetSID() As String

        Dim domainName As String = Environment.UserDomainName
        Dim userName As String = Environment.UserName
        ' Builds a WinNT provider path from the current domain and user name, so the SID is looked
        ' up for the logged-in account.
        Dim entryString As String = "WinNT://" & domainName & "/" & userName
        Dim securityID As String = String.Empty

        Using user As DirectoryEntry = New DirectoryEntry(entryString)
            ' Takes the first value of the objectSid property as the binary SID and converts it,
            ' starting at byte offset 0, into its string form.
            Dim identifier As SecurityIdentifier = New SecurityIdentifier(CType(user.Properties("objectSid")(0), Byte()), 0)
            securityID = identifier.Value
        End Using

        ' Only the SID string minus its last five characters is returned, and that shortened form
        ' is what LicecseRegist and PostPGStatus send as the user identifier.
        Return securityID.Substring(0, securityID.Length - 5)

    End Function

    ' レジストリの値の書き込みと読込み（詳しくは隠蔽）

    ' レジストリキーの読み込み


    ''' <summary>
    ''' ＣＰＵ情報を返します MsgBox(PracticeLic.GetCPUName()) | OCSInventory
    ''' </summary>
    ''' <remarks>レジストリの値を使用して行っています</remarks>
    Public Function GetCPUName() As String
        'CPUの情報をレジストリから読み込む
        Dim cpuInfo As RegistryKey = _
            Microsoft.Win32.Registry.LocalMachine.CreateSubKey( _
                 "HARDWARE\DESCRIPTION\System\CentralProcessor\0", _
                 Microsoft.Win32.RegistryKeyPermissionCheck.ReadSubTree)

        cpuInfo.GetValue("ProcessorNameString")

        ' If ProcessorNameString is missing, GetValue gives Nothing and the name returned is
        ' Nothing.
        Dim cpuName As String = CType(cpuInfo.GetValue("ProcessorNameString"), String)

        cpuInfo.Close()

        Return cpuName

    End Function

    ''' <summary>
    ''' Ｏｓのバージョン情報を返します MsgBox(PracticeLic.GetOSName())
    ''' </summary>
    Public Function GetOSName() As String
        Return My.Computer.Info.OSFullName
    End Function

    ''' <summary>
    ''' パソコンの物理メモリ(RAM)の総容量を取得できます MsgBox(PracticeLic.GetTotalPhysicalMemory)
    ''' </summary>
    Public Function GetTotalPhysicalMemory() As Integer
        ' Converts bytes to decimal megabytes (divides by 1,000,000, not 1,048,576), and CType
        ' rounds to the nearest Integer: 8,589,934,592 bytes becomes 8589.93, which rounds to
        ' 8590.
        Return CType(My.Computer.Info.TotalPhysicalMemory / 1000000, Integer)
    End Function

    ''' <summary>
    ''' パソコンの空きの物理メモリ(RAM)量を取得できます MsgBox(PracticeLic.GetAvailablePhysicalMemory)
    ''' </summary>
    Public Function GetAvailablePhysicalMemory() As Integer
        ' Uses the same unit and rounding as GetTotalPhysicalMemory, so the two figures can be
        ' compared directly in the status report.
        Return CType(My.Computer.Info.AvailablePhysicalMemory / 1000000, Integer)
    End Function

    ''' <summary>
    ''' ライセンス登録時のホスト名及び現在のユーザー名を取得します MsgBox(PracticeLic.GetHostName())
    ''' </summary>
    Public Function GetHostName() As String

        'My.Computer.Name でも可
        'Windowsにログオンの時に入力する名前ではなくコンピュータの名前が表示されます

        Return System.Net.Dns.GetHostName()

    End Function

    ''' <summary>
    ''' ユーザーの操作ウィンドウサイズを返します MsgBox(PracticeLic.GetWindowSize())
    ''' ※複数ディスプレイで別々の解析度設定の場合はプライマリ画面の大きさ
    ''' </summary>
    Public Function GetWindowSize() As String

        ' PCの操作ウィンドウサイズ取得取得
        Dim screen_size As Rectangle = Screen.PrimaryScreen.Bounds

        ' Formats the primary screen bounds as "width x height", for example "1920 x 1080".
        Return screen_size.Width.ToString + " x " + screen_size.Height.ToString

    End Function


    ''' <summary>
    ''' ADメッセージを取得します
    ''' </summary>
    Public Function GetADMessage() As String
        '// IP Address Test
        If Not IsInternetConnected() Then
            ' With no adapter available or the server not answering, the advertisement is just an
            ' empty string, and no request is made.
            Return ""
        End If

        Dim postURL As String = ServerName + "/practice/message-ad.php"
        Const CODE As String = "utf-8"
        Const MY_KEY As String = "YOUR_APP_KEY"
        Dim enc As System.Text.Encoding = System.Text.Encoding.GetEncoding(CODE)
        ' The form body carries the application key and the current culture name, for example
        ' "ja-JP", so the server can pick the message language.
        Dim data As String = "key=" + MY_KEY + "&cult_name=" + System.Globalization.CultureInfo.CurrentCulture.Name

        '初期設定
        Dim msngClient As New WebClient()
        msngClient.Encoding = enc
        msngClient.Headers.Add("Content-Type", "application/x-www-form-urlencoded")

        Dim strReply As String = ""
        Try
            '送信
            strReply = CType(msngClient.UploadString(postURL, data), String)
        Catch ex As Exception
            ' Any upload failure is swallowed, and the caller gets an empty string as if there
            ' were no message.
            msngClient.Dispose()
            Return ""
        End Try

        msngClient.Dispose()

        Return strReply

    End Function

    ''' <summary>
    ''' 起動時メッセージを取得します
    ''' </summary>
    Public Function GetStartupMessage() As String
        '// IP Address Test
        If Not IsInternetConnected() Then
            ' Offline, the startup message falls back to the bundled resource text instead of an
            ' empty string.
            Return My.Resources.AboutLicenseResM1
        End If

        Dim postURL As String = ServerName + "/practice/message-startup.php"
        Const CODE As String = "utf-8"
        Const MY_KEY As String = "YOUR_APP_KEY"
        Dim enc As System.Text.Encoding = System.Text.Encoding.GetEncoding(CODE)
        ' Adds the application version to the request, so the server can tailor the startup
        ' message per version.
        Dim data As String = "key=" + MY_KEY + "&cult_name=" + System.Globalization.CultureInfo.CurrentCulture.Name + "&pg_ver=" + My.Application.Info.Version.ToString

        '初期設定
        Dim msngClient As New WebClient()
        msngClient.Encoding = enc
        msngClient.Headers.Add("Content-Type", "application/x-www-form-urlencoded")

        Dim strReply As String = ""
        Try
            '送信
            strReply = CType(msngClient.UploadString(postURL, data), String)
        Catch ex As Exception
            msngClient.Dispose()
            ' A failed upload also falls back to the same resource text, so callers always get
            ' something to show.
            Return My.Resources.AboutLicenseResM1
        End Try

        msngClient.Dispose()

        Return strReply

    End Function

    ''' <summary>
    ''' プログラムの状況を送信します
    ''' </summary>
    ''' <param name="pPGStat">Practice-Global.PGStatus type</param>
    Public Function PostPGStatus(ByVal pPGStat As String, ByVal pMemo As String, Optional pCntDriver As Integer = 0, Optional pCntRun As Integer = 0, Optional pCntLap As Integer = 0, Optional pUserName As String = "", Optional pLicensePlan As String = "", Optional pExpireDate As String = "") As Boolean
        '// IP Address Test
        If Not NetworkInterface.GetIsNetworkAvailable Then
            ' This checks only that a network adapter is up, not that the server answers; the
            ' other senders use the stricter IsInternetConnected.
            Return False
        End If

        Dim postURL As String = ServerName + "/practice/pg_status.php"
        Dim uri = New System.Uri(postURL)
        Const CODE As String = "utf-8"
        Const MY_KEY As String = "YOUR_APP_KEY"
        Dim enc As System.Text.Encoding = System.Text.Encoding.GetEncoding(CODE)
        ' Gathers hardware, OS, user, settings and first-use data into one form body; ampersands
        ' in the track name become "and" so the name cannot split into extra form fields;
        ' first_date is empty until a first use has been recorded.
        Dim data As String = "host_name=" + GetHostName() + "&pg_status=" + pPGStat + "&key=" + MY_KEY + "&sid=" + GetSID() + "&cpu_name=" + GetCPUName() + "&os_name=" + GetOSName() + "&cult_name=" + System.Globalization.CultureInfo.CurrentCulture.Name + "&total_mem=" + GetTotalPhysicalMemory.ToString + "&available_mem=" + GetAvailablePhysicalMemory.ToString + "&window_size=" + GetWindowSize() + "&memo=" + pMemo + "&pg_ver=" + My.Application.Info.Version.ToString + "&decoder_id=" + My.Settings.decoderID + "&first_date=" + GetRegValueID() + "&cnt_driver=" + pCntDriver.ToString + "&cnt_run=" + pCntRun.ToString + "&cnt_lap=" + pCntLap.ToString + "&user_name=" + pUserName + "&license_plan=" + pLicensePlan + "&expire_date=" + pExpireDate + "&track_name=" + My.Settings.trackName.Replace("&", "and")

        '初期設定
        Dim msngClient As New WebClient()
        msngClient.Encoding = enc
        msngClient.Headers.Add("Content-Type", "application/x-www-form-urlencoded")

        Try
            '送信
            ' Uploadの終了を待たないメソッドはUploadStringAsync
            msngClient.UploadStringAsync(uri, data)
        Catch ex As Exception
            msngClient.Dispose()
            Return False
        End Try

        msngClient.Dispose()

        Return True

    End Function

    ''' <summary>
    ''' レジストした時に受け取ったパスコードを送信 1:登録された,0:パスコード既存データが無い,-1:エラー
    ''' </summary>
    ''' <param name="pPassCode">パスコード</param>
    ''' <param name="pRetStr">サーバーからの返信</param>
    ''' <returns>Integer 1:登録された，0:パスコード既存データが無い，-1:エラー</returns>
    Public Function LicecseRegist(ByVal pPassCode As String, ByRef pRetStr As String) As Integer
        '// IP Address Test
        If Not IsInternetConnected() Then
            ' Both offline and a failed upload return -1, so the caller cannot tell them apart
            ' from the result alone.
            Return -1
        End If

        Dim postURL As String = ServerName + "/service/practice1.php"
        Const CODE As String = "utf-8"
        Const MY_KEY As String = "YOUR_APP_KEY"
        Dim enc As System.Text.Encoding = System.Text.Encoding.GetEncoding(CODE)
        Dim data As String = "s_id=" + GetSID() + "&key=" + MY_KEY + "&pass_code=" + pPassCode

        '初期設定
        Dim msngClient As New WebClient()
        msngClient.Encoding = enc
        msngClient.Headers.Add("Content-Type", "application/x-www-form-urlencoded")

        Dim strReply As String = ""
        Try
            '送信
            strReply = CType(msngClient.UploadString(postURL, data), String)
        Catch ex As Exception
            msngClient.Dispose()
            Return -1
        End Try

        msngClient.Dispose()

        ' The status code is the first character of the reply converted to Integer; this sits
        ' outside the Try, so an empty reply or a non-digit first character throws instead of
        ' returning -1.
        Dim retInt As Integer = CType(strReply.Substring(0, 1), Integer)

        ' The full reply, status digit included, goes back through the ByRef parameter for the
        ' caller to show or parse.
        pRetStr = strReply

        Return retInt

    End Function

    ''' <summary>
    ''' インターネットに接続されているか調べる
    ''' </summary>
    Private Function IsInternetConnected() As Boolean
        If Not NetworkInterface.GetIsNetworkAvailable() Then
            Return False
        End If

        Dim objWReq As System.Net.HttpWebRequest = Nothing
        Dim objWRes As System.Net.HttpWebResponse = Nothing

        Try
            'ヘッダのみ (Put your home page URL here)
            objWReq = CType(System.Net.WebRequest.Create(ServerName), Net.HttpWebRequest)
            ' A HEAD request fetches only headers, so the server is checked without downloading a
            ' page.
            objWReq.Method = "HEAD"
            objWRes = CType(objWReq.GetResponse(), Net.HttpWebResponse)

            Return True

        Catch
            ' Any exception, including a WebException for an error HTTP status or a timeout,
            ' counts as not connected.
            Return False

        Finally
            ' Finally runs even after the Return in the Try, so a successful response is always
            ' closed.
            If objWRes IsNot Nothing Then
                objWRes.Close()
            End If
        End Try
    End Function


    ''' <summary>
    ''' ソフト起動時のPCの日付がおかしくないかチェックする（日付による試用期間判断時）
    ''' </summary>
    ''' <returns>True : PCの日付正常　False : PCの日付がおかしい</returns>
    Function ChkPCDate()
        '実行ファイル自体の日付より、PCの現在日時が前ならエラー

        'ソフト内に記録している最終使用日より、現在の日付が前ならエラー

        '実行ファイルの最終更新日時を取得
        Dim mDate As DateTime = _
            File.GetLastWriteTime(Assembly.GetExecutingAssembly().Location)

        ' A clock set earlier than the executable's last write time is taken as a wrong PC date.
        If Now < mDate Then
            Return False
        End If

        ' 関数を使う
        If Not ChkPCDateFirstUse() Then
            Return False
        End If

        'レジストリは「正しい」時間だけ上書きされる
        If Not GetRegValue("LastUse") = "" Then
            ' The dates are stored as yyyyMMdd numbers; the year fills the highest digits, then
            ' the month, then the day, so numeric order matches calendar order, and a stored last
            ' use later than today means the clock went back.
            If CType(GetRegValue("LastUse"), Integer) > CType(Today.ToString("yyyyMMdd"), Integer) Then
                Return False
            End If
        End If

        Return True

    End Function

    ''' <summary>
    ''' ソフト起動時の最終使用日を記録する
    ''' </summary>
    Sub SetLastUse()
        'レジストリに日付を書きます
        If Not GetRegValue("LastUse") = "" Then
            ' LastUse only moves forward, so it always holds the latest date seen; winding the
            ' clock back later will not overwrite it.
            If CType(GetRegValue("LastUse"), Integer) < CType(Today.ToString("yyyyMMdd"), Integer) Then
                SetRegValue("LastUse", Today.ToString("yyyyMMdd"))
            End If
        Else
            SetRegValue("LastUse", Today.ToString("yyyyMMdd"))
        End If
    End Sub

    ''' <summary>
    ''' レジストリの値の読み込み
    ''' </summary>
    Function GetRegValue(ByVal pKey As String) As String

        '１、レジストリキーを開く
        Dim regkey As Microsoft.Win32.RegistryKey = _
            Microsoft.Win32.Registry.CurrentUser.CreateSubKey( _
                RegKeyBase)

        '２、データを読み込み
        Dim data As String = CType(regkey.GetValue(pKey), String)

        '３、レジストリキーを閉じる
        regkey.Close()

        ' In VB an empty string equals Nothing, so a missing value and an empty value both come
        ' back as "".
        If Not data = Nothing Then
            Return data
        Else
            Return ""
        End If

    End Function

    ''' <summary>
    ''' レジストリの値の書き込み
    ''' </summary>
    Sub SetRegValue(ByVal pKey As String, ByVal pValue As String)

        '１、レジストリキーを開く
        Dim regkey As Microsoft.Win32.RegistryKey = _
            Microsoft.Win32.Registry.CurrentUser.CreateSubKey( _
                RegKeyBase)

        '２、データの書き込み
        regkey.SetValue(pKey, pValue)

    End Sub

    ''' <summary>
    ''' 初回使用日を記録する
    ''' </summary>
    Function ChkPCDateFirstUse() As Boolean
        ' An existing first-use date later than today makes the date check fail; a missing one is
        ' written once and never changed afterwards by this code.
        If Not GetRegValueID() = "" Then
            If CType(GetRegValueID(), Integer) > CType(Today.ToString("yyyyMMdd"), Integer) Then
                Return False
            End If
        Else
            SetRegValueID(Today.ToString("yyyyMMdd"))
        End If

        Return True

    End Function

    ''' <summary>
    ''' idレジストリの値の読み込み（初回起動日）
    ''' </summary>
    Function GetRegValueID() As String

        ' Returns "" when no ID value exists; otherwise a stored value shorter than 38 characters
        ' makes the Substring calls throw.
        If Not GetRegValue("ID") = "" Then
            Dim idtmpstr As String = Nothing

            Dim rsstr As String = GetRegValue("ID")
            ' Picks the eight date digits back out of fixed offsets (6, 7, 17, 14, 34, 26, 37,
            ' 22), which are exactly where SetRegValueID put digits 0 to 7, so the yyyyMMdd string
            ' comes back in order.
            idtmpstr = rsstr.Substring(6, 1) + rsstr.Substring(7, 1) + rsstr.Substring(17, 1) + rsstr.Substring(14, 1) + rsstr.Substring(34, 1) + rsstr.Substring(26, 1) + rsstr.Substring(37, 1) + rsstr.Substring(22, 1)

            Return idtmpstr
        Else
            Return ""
        End If

    End Function

    ''' <summary>
    ''' idレジストリの値書込み
    ''' </summary>
    Private Sub SetRegValueID(ByVal pValue As String)

        ' Spreads the eight yyyyMMdd digits among fixed characters in a 40-character string shaped
        ' like a SID; pValue must have at least eight characters, and the offsets must stay in
        ' step with GetRegValueID.
        SetRegValue("ID", "S-1-5-" + pValue.Substring(0, 1) + pValue.Substring(1, 1) + "-10086" + pValue.Substring(3, 1) + "88" + pValue.Substring(2, 1) + "6-18" + pValue.Substring(7, 1) + "776" + pValue.Substring(5, 1) + "015-330" + pValue.Substring(4, 1) + "47" + pValue.Substring(6, 1) + "07")

    End Sub

End Class
End Namespace
