Imports System.IO
Imports System.Xml
Imports ElriZa.Services.Logging
Imports BrilaTro.Tools.XML
Imports BrilaTro.My.FilePaths

Namespace My.ElvoBex
    Module CloudInfo
        Private ReadOnly _logger As ILogger = LoggerFactory.Create("CloudInfo")

        Private Const LIVE_MARKER_FILE As String = "Galnelia_Acc_RM_L.txt"

        ''' <summary>
        ''' The arguments fill placeholders 0, 1 and 2 of the resource template in order: server
        ''' address, firm GUID, matter GUID. A blank server address still gets substituted.
        ''' </summary>
        Public Function GetDocListURI(oMatterGUID As Guid) As Uri
            Return New Uri(String.Format(My.Resources.ServiceDocList, GetServerAddressFromDNSConfig(), AutomationSettings.FirmGUID.ToString(), oMatterGUID.ToString()))
        End Function

        ''' <summary>
        ''' Get the server address from a DNS Config XML file.
        ''' </summary>
        ''' <returns>The expected server address, or blank if no DNS Config XML file exists or no server address is listed as being available.</returns>
        Private Function GetServerAddressFromDNSConfig() As String
            Dim m_oXDoc As XElement = Nothing

            ' Starts blank, so a missing file, a failed load or no usable record all return "".
            Dim sServerAddress As String = ""
            Try
                If DNSConfigXML.Exists Then
                    If LoadXMLFile(m_oXDoc, DNSConfigXML.FullName, True, 5, True) = LEAPFunctionResult.Success Then
                        'Check all endpoints and see if their marker files exist.
                        'First one found, win.
                        For Each oRecord As XElement In m_oXDoc.Elements
                            'We have found the expected marker file...
                            If MarkerExists(oRecord.<MarkerFile>.Value) Then
                                'Extract the server address.
                                sServerAddress = oRecord.<ClientComponentEndPoint>.Value

                                ' Records are checked in document order and the first one whose
                                ' marker file exists wins. Later records are never examined.
                                Exit For
                            End If
                        Next

                        ' Value is Nothing when a record lacks the element, so an empty or absent
                        ' endpoint also triggers the fallback. The fallback matches the live
                        ' marker name case-insensitively without checking that its file exists.
                        If IsNothing(sServerAddress) OrElse sServerAddress.Length = 0 Then
                            'We did not find the expected marker file...
                            'Let's check for the default one...
                            Dim oRec As XElement = (From oRecord As XElement In m_oXDoc.Elements
                                                    Where UCase(oRecord.<MarkerFile>.Value) = UCase(LIVE_MARKER_FILE)).FirstOrDefault
                            If IsNothing(oRec) Then
                                ' Skips to the logging below, returning blank.
                                Exit Try
                            Else
                                'Extract the server address.
                                sServerAddress = oRec.<ClientComponentEndPoint>.Value

                                Exit Try
                            End If
                        End If
                    End If
                End If
            Catch oEx As Exception
                ' Any failure, including load or file-system errors, surfaces as this exception
                ' with the original kept as inner. No address is returned.
                Throw New BrilaTroException(oEx.Message, oEx)
            End Try

            _logger.Debug($"Server Address from DNS Config: {sServerAddress}")

            Return sServerAddress
        End Function

        ''' <summary>
        ''' True if the marker is present in either folder.
        ''' </summary>
        Private Function MarkerExists(ByVal sMarkerFilename As String) As Boolean
            'Check for the marker file in the ProgramData folder first since it contains the file when AutomationMode is turned off.
            'Then check for the marker file in the 4D Resource pointing folder - it will exist when AutomationMode is turned on...
            Return (File.Exists(FileIO.FileSystem.CombinePath(My.DirectoryPaths.ProgramData.FullName, sMarkerFilename)) OrElse
                    File.Exists(FileIO.FileSystem.CombinePath(My.DirectoryPaths.FourDResource.FullName, sMarkerFilename)))
        End Function
    End Module


End Namespace
