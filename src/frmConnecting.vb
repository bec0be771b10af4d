' Shows a status label that gains one dot every 100 ms and optionally closes itself after
' CloseAfter milliseconds.
Imports System.ComponentModel
Class frmConnecting

    Public CloseAfter As Integer = 500
    Public DefaultMessage As String = "Connect to Server ..."

    Private WithEvents mTimer As New Timer

    Private count As Integer

    Private Sub frmConnecting_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        mTimer.Interval = 100
        mTimer.Enabled = True
        mTimer.Start()
        lbStatus.Text = DefaultMessage
    End Sub

    Private Sub mTimer_Tick(sender As Object, e As EventArgs) Handles mTimer.Tick
        ' Past 50 characters the text restarts from DefaultMessage, so the dots cycle.
        If lbStatus.Text.Length > 50 Then
            lbStatus.Text = DefaultMessage
        Else
            lbStatus.Text &= "."
        End If
        ' With CloseAfter at 500, count reaches 600 on the sixth tick, and the form closes. A
        ' value of zero or less leaves it open.
        If CloseAfter > 0 Then
            count += mTimer.Interval
            If count > CloseAfter Then
                mTimer.Stop()
                Me.Close()
            End If
        End If
    End Sub

    Private Sub frmConnecting_Closing(sender As Object, e As CancelEventArgs) Handles MyBase.Closing
        Try
            mTimer.Stop()
        Catch ex As Exception

        End Try
    End Sub

End Class
