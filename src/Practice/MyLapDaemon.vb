' Sends lap timing records to a remote server as form-encoded HTTP POSTs. Each public method
' handles one record shape: a single lap with a fractional lap time, a record with pass time,
' session time, lap and error flag, and a session record with start time, lap count and best lap.
' All follow the same steps: check that a network is up, join the auth key, the user identifier
' and the fields into one key=value string, and start an asynchronous upload to that method's own
' path under the base URL. The user identifier is computed once, in the constructor, and reused by
' every upload.
Imports System.Net
Imports System.Text
Imports System.Net.NetworkInformation


Namespace Practice
Public Class MyLapDaemon


    Private ServerName As String = "http://lapserver.example"
    ''' <summary>
    ''' Set once by the constructor and sent as sId with every record, so all uploads from one
    ''' Windows account carry the same value.
    ''' </summary>
    Private mSID As String

    '1ラップのデータをアップロード
    Public Sub PutLapData(pLap As Integer, pLapTime As Double, pTPNum As Integer, pSessionID As Integer)

        ' Only checks whether any network interface is up; when none is, the record is dropped
        ' without retry or error, and the server itself is never tested.
        If IsInternetConnected() = False Then
            Return
        End If

        'Put先のURL。http://からでもよい
        Dim url As String = ServerName & "/lapD/recive.php"
        Dim putUri As New Uri(url)

        'POSTデータのエンコーディング
        Dim putEncode As Encoding = Encoding.GetEncoding("utf-8")

        'POSTデータに変換する文字列
        '"="でパラメータ名とその値を繋げる
        '"&"でさらにパラメータを繋げることもできる
        Dim authKey = "YOUR_API_KEY"

        ' The lap time is fixed to three decimals in invariant culture so the separator is always
        ' a dot, e.g. 65.4321 becomes 65.432 even on a comma-decimal locale.
        Dim mPutString As String = "key=" & authKey & "&sId=" & mSID & "&tpNum=" & pTPNum.ToString & "&lap=" & pLap.ToString & "&lapTime=" & pLapTime.ToString("0.000", Globalization.CultureInfo.InvariantCulture) & "&sessionId=" & pSessionID.ToString

        Dim putClient As New WebClient()
        Dim putByte As Byte()

        '文字列をPOSTデータにする
        putByte = putEncode.GetBytes(mPutString)


        '文字列の内容をコンテンツ部としてアップロード
        putClient.Encoding = putEncode
        putClient.Headers.Add("Content-Type", "application/x-www-form-urlencoded")
        Try
            ' The call returns as soon as the upload starts, so server replies and later failures
            ' are not observed; the Catch only sees errors raised while starting it.
            putClient.UploadStringAsync(putUri, mPutString)
        Catch ex As Exception
            putClient.Dispose()
        End Try
        '解放する
        putClient.Dispose()

    End Sub

    '１分間データをアップロード
    Public Sub PutLapDataD(pSessionID As Integer, pTPNum As Integer, pPassTime As Integer, pSessionTime As Integer, pLap As Integer, pLapTime As Integer, pErrFlg As Integer)

        If IsInternetConnected() = False Then
            Return
        End If

        'Put先のURL。http://からでもよい
        Dim url = ServerName & "/lapD/reciveD.php"

        Dim putUri As New Uri(url)
        'POSTデータのエンコーディング
        Dim putEncode As Encoding = Encoding.GetEncoding("utf-8")
        Dim authKey = "YOUR_API_KEY"

        'POSTデータに変換する文字列
        '"="でパラメータ名とその値を繋げる
        '"&"でさらにパラメータを繋げることもできる
        Dim mPutString As String = "key=" & authKey & "&sId=" & mSID & "&sessionId=" & pSessionID.ToString & "&tpNum=" & pTPNum.ToString & "&passTime=" & pPassTime.ToString & "&sessionTime=" & pSessionTime.ToString & "&lap=" & pLap.ToString & "&lapTime=" & pLapTime.ToString & "&errorFlg=" & pErrFlg.ToString

        Dim putClient As New WebClient()
        Dim putByte As Byte()

        '文字列をPOSTデータにする
        putByte = putEncode.GetBytes(mPutString)


        '文字列の内容をコンテンツ部としてアップロード
        putClient.Encoding = putEncode
        putClient.Headers.Add("Content-Type", "application/x-www-form-urlencoded")
        Try
            putClient.UploadStringAsync(putUri, mPutString)
        Catch ex As Exception
            putClient.Dispose()
        End Try

        '解放する
        putClient.Dispose()

    End Sub

    '１分間データをアップロード
    Public Sub PutLapDataH(pSessionID As Integer, pTPNum As Integer, pSessionStartTime As Integer, pSessionTime As Integer, pLaps As Integer, pBestLap As Integer, pBestLapAt As Integer)

        If IsInternetConnected() = False Then
            Return
        End If

        'Put先のURL。http://からでもよい
        Dim url = ServerName & "/lapD/reciveH.php"
        Dim putUri As New Uri(url)
        'POSTデータのエンコーディング
        Dim putEncode As Encoding = Encoding.GetEncoding("utf-8")
        Dim authKey = "YOUR_API_KEY"

        'POSTデータに変換する文字列
        '"="でパラメータ名とその値を繋げる
        '"&"でさらにパラメータを繋げることもできる
        Dim mPutString As String = "key=" & authKey & "&sId=" & mSID & "&sessionId=" & pSessionID.ToString & "&tpNum=" & pTPNum.ToString & "&sessionStartTime=" & pSessionStartTime.ToString & "&sessionTime=" & pSessionTime.ToString & "&laps=" & pLaps.ToString & "&bestLap=" & pBestLap.ToString & "&bestLapAt=" & pBestLapAt.ToString

        Dim putClient As New WebClient()
        Dim putByte As Byte()

        '文字列をPOSTデータにする
        putByte = putEncode.GetBytes(mPutString)


        '文字列の内容をコンテンツ部としてアップロード
        putClient.Encoding = putEncode
        putClient.Headers.Add("Content-Type", "application/x-www-form-urlencoded")
        Try
            putClient.UploadStringAsync(putUri, mPutString)
        Catch ex As Exception
            putClient.Dispose()
        End Try

        '解放する
        putClient.Dispose()

    End Sub

    Private Function IsInternetConnected() As Boolean
        'インターネット接続をチェックする処理
        'インターネットを使っていない時は　最初から処理をしない

        If Not NetworkInterface.GetIsNetworkAvailable() Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Looks up the current user through the WinNT directory provider, converts the account's
    ''' objectSid bytes to the S-1-... string form and returns it without its last five characters,
    ''' so a 46-character SID yields 41; any directory error propagates to the constructor.
    ''' </summary>
    Private Function GetSID() As String
        Dim DomainName = Environment.UserDomainName
        Dim UserName = Environment.UserName
        Dim path = "WinNT://" & DomainName & "/" & UserName, defaultValue As String = String.Empty

        Using user = New DirectoryServices.DirectoryEntry(path)
            defaultValue = New Global.System.Security.Principal.SecurityIdentifier(CType(user.Properties("objectSid")(0), Byte()), 0).Value
        End Using

        '機種依存でほぞを得ないので末尾は出さない
        Return defaultValue.Substring(0, defaultValue.Length - 5)
    End Function

    '--------
    Public Sub New()
        'コンストラクタ
        mSID = GetSID()

    End Sub


End Class
End Namespace
