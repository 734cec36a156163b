' Reads a named custom property from an Outlook mail item, first through the accessor built from
' the email property schema resource and, when that value is blank, from the RDO message for the
' same mail. For items that are not mail it returns an empty string, and exceptions are swallowed
' so whatever was read so far is returned.
Imports ElriZa.Services.Logging

Public Class LEAPMAPIPropertyUtils
    Public Shared Function TryGetPropertyValue(ByVal item As Object, ByVal propertyName As String) As String
        Dim albeRelValue = String.Empty
        Try
            If TypeOf item Is Microsoft.Office.Interop.Outlook.MailItem Then
                Dim outlookMail = CType(item, Microsoft.Office.Interop.Outlook.MailItem)
                Using mapiPropertyAccessor = New LEAPMAPIPropertyAccessor(My.Resources.OutlookPropertySchemaEmails, outlookMail.PropertyAccessor)
                    albeRelValue = mapiPropertyAccessor.GetCustomPropertyValue(propertyName)
                    ' Whitespace-only values count as missing, so the fallback read also runs for
                    ' them.
                    If String.IsNullOrWhiteSpace(albeRelValue) Then
                        Dim rdoMessage = OfficeApplications.Outlook.Outlook.RDOSession.GetRDOObjectFromOutlookObject(outlookMail)
                        albeRelValue = mapiPropertyAccessor.GetPropertyFromRedemptionMail(rdoMessage, propertyName)
                    End If
                End Using
            End If
        Catch ex As Exception
        End Try

        Return albeRelValue
    End Function

End Class
