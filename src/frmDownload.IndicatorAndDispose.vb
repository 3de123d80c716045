' Shows a red or green connection indicator and a matching status label from a connection flag,
' re-running itself on the control's thread when called from another thread, and on disposal drops
' a temporary table, closes the open connection and stops the background worker.
Partial Public Class frmDownload
    Inherits System.Windows.Forms.Form

    Protected Sub Switch(ByVal lConnected As Boolean, Optional lMessage As String = "")
        ' When called off the UI thread, the call is re-posted through the control's Invoke and
        ' this pass returns, so the labels are set only on their owning thread.
        If lblGreen.InvokeRequired Then
            lblGreen.Invoke(New SwitchDelegate(AddressOf Switch), lConnected, lMessage)
            Return
        End If
        If lblRed.InvokeRequired Then
            lblRed.Invoke(New SwitchDelegate(AddressOf Switch), lConnected, lMessage)
            Return
        End If
        If Label2.InvokeRequired Then
            Label2.Invoke(New SwitchDelegate(AddressOf Switch), lConnected, lMessage)
            Return
        End If
        If lConnected = False Then
            lblRed.Visible = True
            lblGreen.Visible = False
            Label2.Text = lMessage
        Else
            lblRed.Visible = False
            lblGreen.Visible = True
            Label2.Text = "Connected"
        End If
    End Sub

    Private Sub frmDownload_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        ' Any error from the drop is ignored, so disposal still reaches the connection close and
        ' the worker shutdown.
        Try
            gda.InsertUpdateDeleteRecord("drop table zzTmpOrderAIOCD", 0)
        Catch ex As Exception
        End Try
        If db.State = ConnectionState.Open Then
            db.Close()
        End If
        BackgroundWorker1.CancelAsync()
        BackgroundWorker1.Dispose()
        Me.Close()
    End Sub

    Private Sub btn_Settings_Click(sender As Object, e As EventArgs) Handles btn_Settings.Click
        CheckTpSettings(True)
    End Sub
End Class
