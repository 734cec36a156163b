' Decides whether two Outlook email contact entries are the same contact, wherever an
' IEqualityComparer is accepted. Names are compared first, ignoring commas and case. If the names
' differ, record ids decide. Otherwise the address lists must match in the same order.
Imports ElriZa.Services
Imports ElriZa.Services.Logging

Friend Class OutlookoEmailContactDetailsComparer
    Implements IEqualityComparer(Of OutlookEmailContactDetails)

    Private ReadOnly _logger As ILogger = LoggerFactory.Create(Of OutlookoEmailContactDetailsComparer)

    Public Overloads Function Equals(ByVal x As OutlookEmailContactDetails, ByVal y As OutlookEmailContactDetails) As Boolean Implements IEqualityComparer(Of OutlookEmailContactDetails).Equals

        Dim bIsEqual As Boolean = False

        Try

            ' Example: "Smith, John" and "smith John" both become "Smith John" when case is
            ' ignored, so the check moves on to the addresses.
            If String.Compare(x.Description.Replace(",", String.Empty),
                              y.Description.Replace(",", String.Empty),
                              True) <> 0 Then

                ' When the names differ, matching record ids alone make the entries equal, and the
                ' addresses are not checked. A missing id on either side leaves the result False.
                If Not String.IsNullOrEmpty(x.RecordId) AndAlso Not String.IsNullOrEmpty(y.RecordId) Then
                    Return String.Compare(x.RecordId, y.RecordId, True) = 0
                Else
                    Exit Function
                End If

                'use normal description compare and use RECORD_ID, which of course may not
                'be available in unit tests but representative of the app

            End If

            If x.Addresses.Count <> y.Addresses.Count Then Exit Function

            For i As Integer = 0 To x.Addresses.Count - 1
                If String.Compare(x.Addresses.Item(i), y.Addresses.Item(i), True) <> 0 Then Exit Function
            Next

            bIsEqual = True

        Catch ex As Exception
            ' A null argument or Description throws inside the Try, so the result stays False
            ' after the error is shown.
            _logger.Error(ex)

            Utils.ErrorHandlerUtils.ShowUnexpectedError(ex,
                                                        My.AutomationSettings.ApplicationName,
                                                        "")
        End Try

        Equals = bIsEqual

    End Function

    ''' <summary>
    ''' Every entry hashes to 0, so hash-based callers fall back to Equals for each pair.
    ''' </summary>
    Public Overloads Function GetHashCode(ByVal obj As OutlookEmailContactDetails) As Integer Implements IEqualityComparer(Of OutlookEmailContactDetails).GetHashCode
        Return 0
    End Function
End Class
