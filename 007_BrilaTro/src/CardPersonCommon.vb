''' <summary>
''' Collects email addresses from web-address elements, keeping each Value whose Type contains EMAIL
''' in any letter case; entries with an empty Type or Value are skipped, and input order and
''' duplicates are kept.
''' </summary>
Module CardPersonCommon

    Friend Function ExtractEmailAddressFromCardsPersons(oWebAddressesXML As IEnumerable(Of XElement)) As List(Of String)
        Dim oEmailAddresses As List(Of String) = New List(Of String)
        For Each oWebAddress As XElement In oWebAddressesXML
            Dim sType As String = oWebAddress.Elements("Type").Value
            Dim sValue As String = oWebAddress.Elements("Value").Value

            If Not String.IsNullOrEmpty(sType) AndAlso UCase(sType).Contains("EMAIL") AndAlso Not String.IsNullOrEmpty(sValue) Then
                oEmailAddresses.Add(sValue)
            End If
        Next
        Return oEmailAddresses
    End Function
End Module
