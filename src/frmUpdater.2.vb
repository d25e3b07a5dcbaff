Option Explicit On
Public Class frmUpdater

    Private Sub btnCancel_Click(sender As System.Object, e As System.EventArgs) Handles btnCancel.Click
        gProcessCancel = True
        If btnCancel.Text = "終了する" Then
            btnCancel.Enabled = False
        End If
    End Sub
End Class
