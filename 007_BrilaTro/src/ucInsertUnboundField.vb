''' <summary>
''' When the insert button is clicked, passes the title text unchanged to
''' WordContentControls.InsertUnboundContentControl.
''' </summary>
Public Class ucInsertUnboundField
    Private Sub cmdInsert_Click(sender As Object, e As EventArgs) Handles cmdInsert.Click
        WordContentControls.WordContentControls.InsertUnboundContentControl(txtTitle.Text)
    End Sub
End Class
