' Parses an X.500 distinguished-name path such as "/O=Org/OU=Unit/CN=Recipients/CN=user" into
' properties for country, names, organization, locality and similar attributes. The constructor
' only requires that "/O=" appear somewhere, ignoring case, and then ParseAddress splits on
' slashes and assigns each key/value pair by its key. Common names, e-mail addresses and state
' accumulate in lists in path order. Other keys overwrite, so the last occurrence wins.
Namespace OfficeApplications.Outlook
    Public Class X500Address
        Implements IDisposable

        Public Property Country As String
        ''' <summary>
        ''' Holds each CN segment in the order found, so the example path above yields "Recipients"
        ''' and then "user".
        ''' </summary>
        Public Property CommonNames As List(Of String) = New List(Of String)
        Public Property DomainComponent As String
        Public Property EmailAddresses As List(Of String) = New List(Of String)
        Public Property Locality As String
        Public Property OrganizationName As String
        Public Property OrganizationalUnitName As String
        Public Property PostalCode As String
        Public Property State As List(Of String) = New List(Of String)
        Public Property FamilyName As String
        Public Property Street As String
        Public Property Title As String

        Public Sub New(sAddress As String)
            ' There is no prefix check, so text before the first slash becomes a segment of its
            ' own and is ignored unless it contains "=".
            If UCase(sAddress).Contains("/O=") = False Then
                Throw New BrilaTroInvalidArgumentException("Address does not appear to be an X500 address")
            End If

            ParseAddress(sAddress)
        End Sub

        Private Sub ParseAddress(sAddress As String)
            ' RemoveEmptyEntries drops the empty piece produced by the leading slash.
            Dim sSplit = sAddress.Split(New String() {"/"}, StringSplitOptions.RemoveEmptyEntries)
            For Each sItem In sSplit
                ' Segments without "=" are skipped rather than rejected.
                If sItem.Contains("=") Then
                    Dim sKeyValue = sItem.Split("="c)
                    If sKeyValue.Count >= 2 Then
                        Dim sKey = sKeyValue(0)
                        Dim sValue = sKeyValue(1)

                        ' Keys match case-insensitively, and several spellings can map to one
                        ' property; for example "E", "EMAIL" and "EMAILADDRESS" all add to
                        ' EmailAddresses. Unknown keys are ignored.
                        Select Case UCase(sKey)
                            Case "C" : Me.Country = sValue
                            Case "CN" : Me.CommonNames.Add(sValue)
                            Case "DC" : Me.DomainComponent = sValue
                            Case "E", "EMAIL", "EMAILADDRESS" : Me.EmailAddresses.Add(sValue)
                            Case "L" : Me.Locality = sValue
                            Case "O" : Me.OrganizationName = sValue
                            Case "OU" : Me.OrganizationalUnitName = sValue
                            Case "PC" : Me.PostalCode = sValue
                            ' Here "S" means state, unlike "SN", which sets FamilyName.
                            Case "S", "SP", "ST" : Me.State.Add(sValue)
                            Case "SN" : Me.FamilyName = sValue
                            Case "STREET" : Me.Street = sValue
                            Case "T" : Me.Title = sValue
                        End Select
                    End If
                End If
            Next
        End Sub

#Region "IDisposable Support"
        Private disposedValue As Boolean ' To detect redundant calls

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not Me.disposedValue Then

            End If
            Me.disposedValue = True
        End Sub

#Region " IDisposable Support "
        ' Do not change or add Overridable to these methods.
        ' Put cleanup code in Dispose(ByVal disposing As Boolean).
        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region
#End Region

    End Class
End Namespace
