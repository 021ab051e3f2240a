Namespace Practice
Public Class DialogConfigPasswd

    '表示される度にパスワード欄を空にする
    Private Sub DialogConfigPasswd_VisibleChanged(sender As Object, e As EventArgs) Handles Me.VisibleChanged
        ' VisibleChanged also fires when the dialog hides, so the field is cleared and focused
        ' only when it becomes visible.
        If Me.Visible Then
            TextBoxPassword.Text = ""
            TextBoxPassword.Select()
        End If
    End Sub

End Class
End Namespace
