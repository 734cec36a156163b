''' <summary>
''' Hosts the insert panel: on load it sets the header caption and image, and LoadData passes the
''' parent Wordbill straight to the embedded field-list control.
''' </summary>
Public Class ucInsert
    Private Sub ucInsert_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        lblHeader.Text = "Insert ..."

        pbHeader.Image = My.Resources.Resources.Image_TableAdd
    End Sub

    Public Sub LoadData(ByRef oParentWordbill As Wordbill)
        oInsertField.LoadData(oParentWordbill)
    End Sub

    Private Sub oInsertField_Load(sender As Object, e As EventArgs) Handles oInsertField.Load

    End Sub
End Class
