' Edits the stored details for one TP number: class, driver, mail address and a hide-data flag.
' SetTPNum loads the record into a TPInfo object kept for the form's life and fills the controls;
' OK copies the trimmed values back into that object and saves it, and Cancel closes without
' saving. mAdminMode is read when the form is shown and decides whether the hide-data checkbox is
' offered.
Imports System.Windows.Forms

Namespace Practice
Public Class FormTP

    Private mTPInfo As New SQLiteModule.TPInfo()
    Public mAdminMode As Boolean = False


    '[ＯＫ]ボタン(縦長)が押された時
    Private Sub ButtonOK_Click(ByVal sender As System.Object, _
                               ByVal e As System.EventArgs) _
            Handles ButtonOK.Click

        ' Hiding needs a driver name; with none, the message is shown and the form stays open with
        ' nothing saved.
        If CheckBoxHideData.Checked And TextBoxDriver.Text.Trim = "" Then
            'ドライバー未設定の時は隠ししのがせない！
            MsgBox(My.Resources.TPString1, MsgBoxStyle.Information)
            Return
        End If



            mTPInfo.ClassName = TextBoxClass.Text.Trim()
            mTPInfo.DriverName = TextBoxDriver.Text.Trim()
            mTPInfo.MailAddress = TextBoxMailAdd.Text.Trim()
            If CheckBoxHideData.Checked Then
                mTPInfo.HideData = 1
            Else
                mTPInfo.HideData = 0
            End If
            mTPInfo.saveTPInfo()
        Me.Close()

    End Sub

    ''' <summary>
    ''' Call before showing the form, since OK saves into the record loaded here; an existing mail
    ''' address starts out masked.
    ''' </summary>
    Public Sub SetTPNum(ByVal pTPNUM As String)
        mTPInfo.getTPinfo(pTPNUM)
        TextBoxTPNum.Text = mTPInfo.TPNum
        TextBoxClass.Text = mTPInfo.ClassName
        TextBoxDriver.Text = mTPInfo.DriverName
        TextBoxMailAdd.Text = mTPInfo.MailAddress
        If TextBoxMailAdd.Text = "" Then
            TextBoxMailAdd.UseSystemPasswordChar = False
        Else
            TextBoxMailAdd.UseSystemPasswordChar = True
        End If
        If mTPInfo.HideData = 1 Then
            CheckBoxHideData.Checked = True
        Else
            CheckBoxHideData.Checked = False
        End If

    End Sub

    Private Sub ButtonCancel_Click(ByVal sender As System.Object, _
                                   ByVal e As System.EventArgs) _
            Handles ButtonCancel.Click
        Me.Close()
    End Sub

    Private Sub FormTP_Load(sender As Object, e As EventArgs) Handles Me.Load
        TextBoxMailAdd.Enabled = My.Settings.lapMail

    End Sub


    ''' <summary>
    ''' Clearing the box removes the mask and typing afterwards does not bring it back, so only a
    ''' stored address that was never cleared stays masked.
    ''' </summary>
    Private Sub TextBoxMailAdd_TextChanged(sender As Object, e As EventArgs) Handles TextBoxMailAdd.TextChanged
        '文字が入力された時、パスワード風にする。古いデータを編集のときのみパスワード風になる
        If TextBoxMailAdd.Text = "" Then
            TextBoxMailAdd.UseSystemPasswordChar = False

        End If
    End Sub

    Private Sub FormTP_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        CheckBoxHideData.Visible = mAdminMode

    End Sub
End Class
End Namespace
