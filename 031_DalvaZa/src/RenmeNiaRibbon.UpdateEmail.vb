Partial Public Class RenmeNiaRibbon

    ''' <summary>
    ''' Runs when UpdateEmail is done with the email: its buttons are read again.
    ''' </summary>
    Private Sub OnUpdateEmailWindowClosed()
        ConfigureRibbon()
    End Sub

End Class
