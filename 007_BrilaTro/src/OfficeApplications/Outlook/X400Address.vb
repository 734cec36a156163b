' Parses an X.400 address string of the form "X400:key=value;key=value" into separate properties
' for name parts, organization, organizational units, management domains and country. The
' constructor checks the prefix, then ParseAddress splits the remainder on semicolons and assigns
' each key/value pair by its key. Unknown keys and segments without "=" are ignored, so properties
' for absent keys stay Nothing.
Namespace OfficeApplications.Outlook

    Public Class X400Address
        Implements IDisposable

        Public Property GivenName As String
        Public Property Initial As String
        Public Property Surname As String
        Public Property GenerationQualifier As String
        Public Property CommonName As String
        Public Property Organization As String
        ''' <summary>
        ''' Initialized at declaration so OU1 to OU4 entries can be appended in the order they
        ''' appear; the OU number itself is not kept.
        ''' </summary>
        Public Property OrganizationalUnits As List(Of String) = New List(Of String)
        Public Property PrivateManagementDomainName As String
        Public Property AdministrationManagementDomainName As String
        Public Property Country As String

        Public Sub New(sAddress As String)
            ' The prefix test ignores case, so "x400:" also passes; any other string is rejected
            ' before parsing.
            If UCase(sAddress).StartsWith("X400:") = False Then
                Throw New BrilaTroInvalidArgumentException("Address does not appear to be an X400 address")
            End If

            ParseAddress(sAddress)
        End Sub

        Private Sub ParseAddress(sAddress As String)
            ' The constructor has already checked the prefix, so the first five characters can be
            ' dropped whatever their case.
            sAddress = sAddress.Substring("X400:".Length)

            ' RemoveEmptyEntries skips empty segments such as those from a trailing or doubled
            ' semicolon.
            Dim sSplit = sAddress.Split(New String() {";"}, StringSplitOptions.RemoveEmptyEntries)
            For Each sItem In sSplit
                If sItem.Contains("=") Then
                    Dim sKeyValue = sItem.Split("="c)
                    If sKeyValue.Count >= 2 Then
                        Dim sKey = sKeyValue(0)
                        Dim sValue = sKeyValue(1)

                        ' Keys match case-insensitively; for example "X400:g=Ann;S=Lee;C=US" sets
                        ' GivenName to "Ann", Surname to "Lee" and Country to "US". A repeated
                        ' single-valued key keeps its last value.
                        Select Case UCase(sKey)
                            Case "G" : Me.GivenName = sValue
                            Case "I" : Me.Initial = sValue
                            Case "S" : Me.Surname = sValue
                            Case "Q" : Me.GenerationQualifier = sValue
                            Case "CN" : Me.CommonName = sValue
                            Case "O" : Me.Organization = sValue
                            Case "OU1", "OU2", "OU3", "OU4" : Me.OrganizationalUnits.Add(sValue)
                            Case "P" : Me.PrivateManagementDomainName = sValue
                            Case "A" : Me.AdministrationManagementDomainName = sValue
                            Case "C" : Me.Country = sValue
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
