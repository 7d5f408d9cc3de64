''' <summary>
''' The calibration prompt. measData_Calib shows it through the default instance before the
''' reference reading (formMain.pInfo = "-1") and before each position ("0" to "12"). OK goes on;
''' Cancel gives DialogResult.Abort.
''' </summary>
Public Class formInfo

    ' The same instance is shown again for every step, so each showing reads pInfo anew.
    Private Sub formInfo_VisibleChanged(sender As Object, e As EventArgs) Handles MyBase.VisibleChanged
        If Not Visible Then Exit Sub
        If formMain.pInfo = "-1" Then
            lbINFO.Text = "Set the CL-200A head" & vbCrLf & "on the REFERENCE position"
        Else
            lbINFO.Text = "Set the CL-200A head" & vbCrLf & "on position No." & formMain.pInfo
        End If
        DialogResult = DialogResult.None
    End Sub

    Private Sub btOK_Click(sender As Object, e As EventArgs) Handles btOK.Click
        DialogResult = DialogResult.OK
    End Sub

    Private Sub btCANCEL_Click(sender As Object, e As EventArgs) Handles btCANCEL.Click
        DialogResult = DialogResult.Abort
    End Sub

End Class
