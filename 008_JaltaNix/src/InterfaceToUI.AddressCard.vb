Imports BrilaTro
Imports ElriZa.Services.Utils
' The address card launcher that RenmeNiaRibbon.LoggerAndMiscHandlers.vb's address handler calls, and the service that
' reuses the window it opened.
Partial Friend NotInheritable Class InterfaceToUI

    ''' <summary>Opens the address book (040) on the current document's matter.</summary>
    Public Shared Sub LaunchAddressCard()
        Try
            Dim talveRex As TalveRexument = GetCurrentTalveRexument()
            Dim input As New ElriZa.Robin.AddressBook.AddressBookInput With {.MatterId = talveRex?.MatterGUID.ToString()}
            PreprocessInput(input)
            Call New ElriZa.Robin.Facade.UIApplicationFacadeService().ShowAddressBookDialog(input)
        Catch ex As Exception
            _logger.[Error](ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex)
        End Try
    End Sub

End Class

''' <summary>Opens an application window through its launcher unless the window that launcher opened is still open
''' (then the request is dropped and that window stays in front).</summary>
Friend Module ApplicationWindowService

    Private m_bWindowOpen As Boolean

    Public Sub SetActiveLWPApplicationWindowOrLaunch(launch As Action)
        If m_bWindowOpen Then Return
        m_bWindowOpen = True
        Try
            launch()
        Finally
            m_bWindowOpen = False
        End Try
    End Sub

End Module
