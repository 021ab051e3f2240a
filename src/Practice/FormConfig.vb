Imports System.IO.Ports

Namespace Practice
Public Class FormConfig

    ''' <summary>
    ''' The serial port that comPortID points at among the ports of this PC.
    ''' </summary>
    Public Function GetComportName() As String
        ' If comPortID indexes the sorted list, that port's name is returned. Otherwise a name is
        ' built from the index. For example, comPortID 2 with only two ports present gives "COM3",
        ' so a saved choice still yields a name after its port disappears.
        Dim names() As String = PortNames()
        If My.Settings.comPortID >= 0 And My.Settings.comPortID < names.Length Then
            Return names(My.Settings.comPortID)
        End If
        Return "COM" & (My.Settings.comPortID + 1).ToString
    End Function

    ''' <summary>The serial ports of this PC in name order; comPortID indexes this list.</summary>
    Private Function PortNames() As String()
        ' Sorting keeps the combo box order in FormConfig_Load the same as the list GetComportName
        ' indexes, so a saved index means the same port in both places.
        Dim names() As String = SerialPort.GetPortNames()
        Array.Sort(names)
        Return names
    End Function

    Private Sub FormConfig_Load(sender As Object, e As EventArgs) Handles Me.Load
        Dim names() As String = PortNames()
        ComboBoxComPort.Items.Clear()
        ComboBoxComPort.Items.AddRange(names)
        ' If the saved index is past the end of the list, no item is selected, and ButtonOK_Click
        ' then keeps the old comPortID. SelectedIndex accepts -1 but throws for any lower value.
        If My.Settings.comPortID < names.Length Then ComboBoxComPort.SelectedIndex = My.Settings.comPortID
        ' A NumericUpDown throws when given a value outside its Minimum and Maximum, so each saved
        ' setting must stay within the range set on its control.
        NumericUpDownLapMin.Value = My.Settings.lapMin
        ' lapMax is kept as text, so it is converted here, and a non-numeric value throws.
        NumericUpDownLapMax.Value = CInt(My.Settings.lapMax)
        TextBoxTrackName.Text = My.Settings.trackName
        ' displayData is used directly as a list index, so it must match the order of the items in
        ' ComboBoxDisplayData.
        ComboBoxDisplayData.SelectedIndex = My.Settings.displayData
        NumericUpDownUpdateIntaval.Value = My.Settings.updateIntaval
        NumericUpDownChartRange.Value = My.Settings.chartRange
        TextBoxConfigPasswd.Text = My.Settings.configPasswd
        TextBoxMailAddress.Text = My.Settings.mailAddress
        CheckBoxLapMail.Checked = My.Settings.lapMail
        NumericUpDownTimeReadLang.Value = My.Settings.timeReadLang
        CheckBoxTimeRead.Checked = My.Settings.timeRead
        CheckBoxExpectedTime3.Checked = My.Settings.expectedTime3
        CheckBoxExpectedTime5.Checked = My.Settings.expectedTime5
        CheckBoxExpectedTime8.Checked = My.Settings.expectedTime8
        CheckBoxExpectedTime10.Checked = My.Settings.expectedTime10
        CheckBoxShutdownPasswd.Checked = My.Settings.shutdownPasswd
        CheckBoxRegistNamePasswd.Checked = My.Settings.registNamePasswd
        CheckBoxAdEnable.Checked = My.Settings.adEnable
        CheckBoxEnableLapD.Checked = My.Settings.enableLapD
        CheckBoxSecretMode.Checked = My.Settings.secretMode
        CheckBoxRc2Mode.Checked = My.Settings.rc2Mode
    End Sub

    '[ＯＫ]ボタン：設定を保存する
    Private Sub ButtonOK_Click(sender As Object, e As EventArgs) Handles ButtonOK.Click
        ' If no port is selected (-1), the saved port is kept instead of being overwritten.
        If ComboBoxComPort.SelectedIndex >= 0 Then My.Settings.comPortID = ComboBoxComPort.SelectedIndex
        My.Settings.lapMin = CInt(NumericUpDownLapMin.Value)
        ' Written back as text to match the string setting that FormConfig_Load reads with CInt.
        My.Settings.lapMax = NumericUpDownLapMax.Value.ToString
        My.Settings.trackName = TextBoxTrackName.Text
        My.Settings.displayData = ComboBoxDisplayData.SelectedIndex
        My.Settings.updateIntaval = CInt(NumericUpDownUpdateIntaval.Value)
        My.Settings.chartRange = CInt(NumericUpDownChartRange.Value)
        My.Settings.configPasswd = TextBoxConfigPasswd.Text
        ' Only the mail address is trimmed; the track name and the password are saved exactly as
        ' typed.
        My.Settings.mailAddress = TextBoxMailAddress.Text.Trim
        My.Settings.lapMail = CheckBoxLapMail.Checked
        My.Settings.timeReadLang = CInt(NumericUpDownTimeReadLang.Value)
        My.Settings.timeRead = CheckBoxTimeRead.Checked
        My.Settings.expectedTime3 = CheckBoxExpectedTime3.Checked
        My.Settings.expectedTime5 = CheckBoxExpectedTime5.Checked
        My.Settings.expectedTime8 = CheckBoxExpectedTime8.Checked
        My.Settings.expectedTime10 = CheckBoxExpectedTime10.Checked
        My.Settings.shutdownPasswd = CheckBoxShutdownPasswd.Checked
        My.Settings.registNamePasswd = CheckBoxRegistNamePasswd.Checked
        My.Settings.adEnable = CheckBoxAdEnable.Checked
        My.Settings.enableLapD = CheckBoxEnableLapD.Checked
        My.Settings.secretMode = CheckBoxSecretMode.Checked
        My.Settings.rc2Mode = CheckBoxRc2Mode.Checked
        ' Nothing is stored until Save runs. Setting DialogResult then closes the form with OK
        ' when it was opened with ShowDialog.
        My.Settings.Save()
        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub

    'テストメール送信（保存済みの mailAddress 宛）
    Private Sub ButtonTestMail_Click(sender As Object, e As EventArgs) Handles ButtonTestMail.Click
        If FormMain.TestMail() Then
            MsgBox(My.Resources.ConfigString3, MsgBoxStyle.Information)
        Else
            MsgBox(My.Resources.ConfigString4, MsgBoxStyle.Information)
        End If
    End Sub

    '全データ削除
    Private Sub ButtonDeleteAll_Click(sender As Object, e As EventArgs) Handles ButtonDeleteAll.Click
        If MessageBox.Show(My.Resources.ConfigString1, "Confirm", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
            ' Only a Yes answer deletes anything, and ConfigString2 is shown without checking any
            ' result from DeleteAllData.
            FormMain.DeleteAllData()
            MsgBox(My.Resources.ConfigString2, MsgBoxStyle.Information)
        End If
    End Sub

    'ドライバーリスト（タブ区切り）の取り込み
    Private Sub ButtonImport_Click(sender As Object, e As EventArgs) Handles ButtonImport.Click
        Using dialog As New OpenFileDialog()
            ' Cancelling the file dialog exits before any import, and the Using block disposes the
            ' dialog on every path.
            If dialog.ShowDialog() <> Windows.Forms.DialogResult.OK Then Exit Sub
            Dim ok As Boolean
            Try
                ok = New SQLiteModule.TPInfo().Import(dialog.FileName)
            Catch ex As Exception
                ok = False
            End Try
            If ok Then
                MsgBox(My.Resources.ConfigString5, MsgBoxStyle.Information)
            Else
                MsgBox(My.Resources.ConfigString6, MsgBoxStyle.Information)
            End If
        End Using
    End Sub
End Class
End Namespace
