''' <summary>
''' A progress window whose cancel button sets gProcessCancel and whose detail button toggles
''' between a compact layout and a taller one that shows the log box.
''' </summary>
Public Class frmUpdater

    Private Sub btnCancel_Click(sender As System.Object, e As System.EventArgs) Handles btnCancel.Click
        ' The flag is set on every click, but the button disables itself only when its caption
        ' reads 終了する, so repeated clicks are blocked just in that state.
        gProcessCancel = True
        If btnCancel.Text = "終了する" Then
            btnCancel.Enabled = False
        End If
    End Sub


    Private Sub frmUpdater_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The form always opens collapsed with the log hidden, whatever state it was last in.
        InitForm()
    End Sub
    Private Sub InitForm()

        Me.Width = 480
        Me.Height = 160

        btnCancel.Left = 345
        ' Run after the Height change, since ClientSize follows it; keeps the button 5 px above
        ' the bottom.
        btnCancel.Top = Me.ClientSize.Height - btnCancel.Height - 5

        txtLog.Visible = False


        btnDetail.Text = "▼"
        lblDetail.Text = "詳細表示"


    End Sub

    Private Sub btnDetail_Click(sender As Object, e As EventArgs) Handles btnDetail.Click
        Call DetailVisible()
    End Sub
    Public Sub DetailVisible()

        ' Reading txtLog.Visible as the current state makes each call flip the layout, whether it
        ' comes from the detail button or from other code.
        If txtLog.Visible = True Then

            Me.Width = 470
            Me.Height = 160

            btnCancel.Left = 345
            btnCancel.Top = Me.ClientSize.Height - btnCancel.Height - 5

            txtLog.Visible = False

            btnDetail.Text = "▼"
            lblDetail.Text = "詳細表示"

        Else
            Me.Width = 470
            Me.Height = 380

            btnCancel.Left = 345
            btnCancel.Top = Me.ClientSize.Height - btnCancel.Height - 5

            txtLog.Visible = True
            ' Leaves 5 px above and below the button: client height 361 gives 361-109-32-10 = 210.
            txtLog.Height = Me.ClientSize.Height - txtLog.Top - btnCancel.Height - 5 - 5

            ' The up arrow and label mark the expanded state; the other branch restores the
            ' captions InitForm sets.
            btnDetail.Text = "▲"
            lblDetail.Text = "詳細非表示"

        End If

    End Sub
End Class
