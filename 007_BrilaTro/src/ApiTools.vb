' Reads service URLs from the shared DNS config XML, with one public getter per element name, each
' delegating to GetValueFromDNSConfig. That helper loads the file and picks the Environment
' element whose ServerType matches the description of the user's server enum. It then returns the
' text of the named child element. A missing file, environment or element gives an empty string
' rather than an error.
Imports ElriZa.Services
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils


Public Module ApiTools


    Private ReadOnly _logger As ILogger = LoggerFactory.Create("ApiTools")
    ''' <summary>
    ''' Get Document's APIURL
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetDocsApiFromDesktopConfig() As String

        Return GetValueFromDNSConfig("DocsRESTAPIServiceURL")

    End Function

    Public Function GetSuperDiaryApiURLFromConfig() As String

        Return GetValueFromDNSConfig("SuperDiaryApiURL")

    End Function

    ''' <summary>
    ''' Get Client Service Journey URL ShareScreen from shared DNS config XML
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetObvoLioShareScreenURL() As String

        Return GetValueFromDNSConfig("ObvoLioShareScreenURL")

    End Function

    Public Function GetLeapAuthLoginURLFromDesktopConfig() As String

        Return GetValueFromDNSConfig("LEAP365LoginURL")

    End Function

    ''' <summary>
    ''' Get Client Options from shared DNS config XML
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetOptionsURLFromDesktopConfig() As String

        Return GetValueFromDNSConfig("OptionsURL")

    End Function

    ''' <summary>
    ''' Get Value From shared DNS config XML
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetValueFromDNSConfig(name As String) As String

        Dim value As String = ""
        Dim configXML As XElement = Nothing

        Try

            ' LoadXMLFile fills configXML by reference; on Failure, Exit Try skips straight to
            ' returning the empty default value.
            If Tools.XML.XML.LoadXMLFile(configXML, My.FilePaths.FilePaths.DNSConfigXML.FullName, False, 5, True) = LeapFunctionResult.Failure Then Exit Try

            Dim serverName As String = Tools.Toolbox.ReturnEnumDescription(My.UserInformation.UserInformation.UserServer)

            ' Only the first Environment whose ServerType text equals serverName is used, and
            ' elements with no ServerType child are skipped instead of throwing.
            Dim environment = configXML.Elements("Environment").FirstOrDefault(Function(element)
                                                                                   Dim serverType = element.Element("ServerType")
                                                                                   Return serverType IsNot Nothing AndAlso serverType.Value = serverName
                                                                               End Function)
            If environment Is Nothing Then Exit Try
            ' LINQ to XML element names are case-sensitive, so name must match the config's
            ' spelling exactly or the empty default is returned.
            Dim valueElement = environment.Element(name)
            If valueElement Is Nothing Then Exit Try
            value = valueElement.Value

        Catch ex As Exception
            _logger.Error(ex)
            ' Unexpected exceptions are both logged and shown to the user, but the caller still
            ' receives the empty string.
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try

        Return value

    End Function

End Module
