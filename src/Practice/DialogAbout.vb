Namespace Practice
Public Class DialogAbout

    Private Sub DialogAbout_Load(sender As Object, e As EventArgs) Handles Me.Load
        LabelName.Text = My.Application.Info.ProductName
        LabelVersion.Text = "Version " & My.Application.Info.Version.ToString
    End Sub

    ''' <summary>
    ''' Shown when the trial or licence has expired: the pass code field is focused for registration.
    ''' </summary>
    Public Sub LicenseMode()
        TextBoxPassCode.Select()
        Me.ShowDialog()
    End Sub

    'ライセンス登録
    Private Sub ButtonRegist_Click(sender As Object, e As EventArgs) Handles ButtonRegist.Click
        ' Blank or whitespace-only input is rejected before FormMain.LicenseRegist is called, and
        ' the trimmed text is what gets registered.
        If TextBoxPassCode.Text.Trim = "" Then
            MsgBox(My.Resources.AboutString1, MsgBoxStyle.Information)
            Exit Sub
        End If
        ' LicenseRegist returns a code: 0, 1 and 2 each get their own message, and any other value
        ' gets AboutLicenseResM1.
        Select Case FormMain.LicenseRegist(TextBoxPassCode.Text.Trim)
            Case 0
                MsgBox(My.Resources.AboutLicenseRes0, MsgBoxStyle.Information)
            Case 1
                MsgBox(My.Resources.AboutLicenseRes1, MsgBoxStyle.Information)
            Case 2
                MsgBox(My.Resources.AboutLicenseRes2, MsgBoxStyle.Information)
            Case Else
                MsgBox(My.Resources.AboutLicenseResM1, MsgBoxStyle.Information)
        End Select
    End Sub
End Class
End Namespace
