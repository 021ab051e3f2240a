' Forces the splash form to repaint and process pending window messages when it loads, when it is
' shown and when its status label text changes, so each change is drawn straight away.
Imports System

Namespace Practice
Public Class FormSplash


    Private Sub FormSplash_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        Me.Refresh()

        Application.DoEvents()


    End Sub

    Private Sub FormSplash_Load(sender As Object, e As EventArgs) Handles Me.Load
        Me.Refresh()
        Application.DoEvents()


    End Sub

    Private Sub Label1_TextChanged(sender As Object, e As EventArgs)
        Me.Refresh()
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Without DoEvents a status change made while the UI thread stays busy would not appear until
    ''' that work returns.
    ''' </summary>
    Private Sub LabelStat_TextChanged(sender As Object, e As EventArgs) Handles LabelStat.TextChanged
        Me.Refresh()
        Application.DoEvents()
    End Sub
End Class
End Namespace
