' Resolves an SMTP address for an Outlook address entry: Exchange ("EX") entries first try the
' entry's own SMTPAddress, then look the entry up by ID through the RDO session, and all other
' types return the entry's Address unchanged.
Imports Microsoft.Office.Interop
Imports ElriZa.Services.Logging

Module AddressEntryExtensions

    Private ReadOnly _logger As ILogger = LoggerFactory.Create("AddressEntryExtensions")
    ''' <summary>
    ''' Gets the Email Address of a Fav Contact (works with Exchange Contacts AND SMTP Contacts)
    ''' </summary>
    ''' <param name="addressEntry"> </param>
    Public Function GetAddressEntrySMTPAddress(addressEntry As Outlook.AddressEntry) As String

        If addressEntry.Type.Equals("EX") Then

            Try

                ' SMTPAddress is read late-bound through CObj, so an entry that lacks it throws;
                ' the error is logged and the RDO lookup still runs.
                If Not String.IsNullOrEmpty(CObj(addressEntry).SMTPAddress) Then
                    Return CObj(addressEntry).SMTPAddress
                End If
            Catch ex As Exception
                _logger.Error(ex)
            End Try

            Dim oAPIContactAddressEntrySMTP = OfficeApplications.Outlook.Outlook.RDOSession.GetAddressEntryFromID(addressEntry.ID).SMTPAddress

            If Not String.IsNullOrEmpty(oAPIContactAddressEntrySMTP) Then

                Return oAPIContactAddressEntrySMTP

            Else

                Return String.Empty

            End If

        Else

            Return addressEntry.Address

        End If

    End Function

End Module
