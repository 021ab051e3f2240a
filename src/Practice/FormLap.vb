Namespace Practice
Public Class FormLap

    ''' <summary>
    ''' Holds the lap loaded by SetLap. The delete buttons act on it and read its sessionID and lap
    ''' back to reload it.
    ''' </summary>
    Private mLapEdit As New SQLiteModule.LapEdit()

    Public Sub SetLap(ByVal pSessionID As String, ByVal pLap As String)
        ' Both strings go through CInt, so a session or lap that is not numeric throws.
        mLapEdit.getLapData(CInt(pSessionID), CInt(pLap))
        ShowLap()
    End Sub

    Private Sub ShowLap()
        TextBoxSession.Text = mLapEdit.sessionID.ToString
        TextBoxLap.Text = mLapEdit.lap.ToString
        TextBoxLapTime.Text = mLapEdit.lapTime.ToString("0.000")
        If mLapEdit.errFlg = 1 Then
            TextBoxState.Text = "NG (deleted)"
        Else
            TextBoxState.Text = "OK"
        End If
        ' Only errFlg 0 enables Delete and only 1 enables UnDelete, so any other value disables
        ' both buttons while the state still reads OK.
        ButtonDelete.Enabled = (mLapEdit.errFlg = 0)
        ButtonUnDelete.Enabled = (mLapEdit.errFlg = 1)
    End Sub

    Private Sub ButtonDelete_Click(sender As Object, e As EventArgs) Handles ButtonDelete.Click
        If MessageBox.Show(My.Resources.LapDeleteString1, "LAP Edit", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
            mLapEdit.DeleteLap()
            ' Reloads the same lap from the data, so the form shows the stored state after the
            ' change.
            SetLap(mLapEdit.sessionID.ToString, mLapEdit.lap.ToString)
        End If
    End Sub

    Private Sub ButtonUnDelete_Click(sender As Object, e As EventArgs) Handles ButtonUnDelete.Click
        If MessageBox.Show(My.Resources.LapDeleteString2, "LAP Edit", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
            mLapEdit.UnDeleteLap()
            SetLap(mLapEdit.sessionID.ToString, mLapEdit.lap.ToString)
        End If
    End Sub
End Class
End Namespace
