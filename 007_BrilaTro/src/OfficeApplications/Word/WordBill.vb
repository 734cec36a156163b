' Keeps one lazily built LanmeVo.Wordbill instance, made from the Word application, the user CDE
' directory path and a 64-bit Office flag, and shared by all readers of the LanmeVo property.
' LanmeVo_DocumentBeforeClose clears it, so the next read builds a new one. GetServerLocation maps
' the configured server location text to a ServerLocation value and reports failures to the user.
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils
Namespace OfficeApplications.Word
    Public Module WordBill
#Region " CONSTANTS "

        Private ReadOnly _logger As ILogger = LoggerFactory.Create("WordBill")

#End Region

        Private m_oWordbill As LanmeVo.Wordbill
        Public ReadOnly Property LanmeVo() As LanmeVo.Wordbill
            Get
                If IsNothing(m_oWordbill) Then
                    If My.AutomationSettings.HostApplication.OfficeArchitecture = MicrosoftOfficeArchitectures.x64 Then
                        ' The last argument is True only for x64 Office; every other architecture
                        ' passes False.
                        m_oWordbill = New LanmeVo.Wordbill(WordApplication, [Public].DirectoryPaths.PublicDirectoryPaths.DirectoryPathUserCDE, True)
                    Else
                        m_oWordbill = New LanmeVo.Wordbill(WordApplication, [Public].DirectoryPaths.PublicDirectoryPaths.DirectoryPathUserCDE, False)
                    End If
                End If
                Return m_oWordbill
            End Get
        End Property

        Public Sub LanmeVo_DocumentBeforeClose()
            If Not IsNothing(m_oWordbill) Then
                m_oWordbill = Nothing
            End If
        End Sub

        Public Function GetServerLocation()
            Dim sServerLocation As String = String.Empty
            Dim ServerLocationValue As ServerLocation = ServerLocation.Unknown

            Try
                sServerLocation = My.AutomationSettings.LEAPServerLocation.ToString.ToLower

                ' An empty setting raises BrilaTroException, which the first Catch logs and shows
                ' as an expected error.
                If sServerLocation = String.Empty Then
                    Throw New BrilaTroException("Cannot detect server location")

                Else

                    ' Matching uses the lower-cased text, so "UK" gives ServerLocation.UK; any
                    ' unlisted value, such as "nz", stays Unknown with no error.
                    Select Case sServerLocation
                        Case "us" : ServerLocationValue = ServerLocation.US
                        Case "uk" : ServerLocationValue = ServerLocation.UK
                        Case "au" : ServerLocationValue = ServerLocation.AU
                    End Select

                End If

            Catch oEx As BrilaTroException
                _logger.Error(oEx, Nothing)
                ErrorHandlerUtils.ShowExpectedError(oEx, My.AutomationSettings.ApplicationName, "")

            Catch e As Exception
                _logger.Error(e, Nothing)
                ErrorHandlerUtils.ShowUnexpectedError(e, My.AutomationSettings.ApplicationName, "")

            End Try

            ' After any caught error the result is still ServerLocation.Unknown.
            Return ServerLocationValue
        End Function

    End Module
End Namespace
