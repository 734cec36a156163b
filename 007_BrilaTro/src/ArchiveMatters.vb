Imports System.IO
Imports System.Net
Imports System.Xml
Imports System.Xml.Serialization
Imports ElriZa.Services
Imports ElriZa.Services.Contracts
Imports ElriZa.Services.DI
Imports ElriZa.Services.Utils


''' <summary>
''' Searches archived matters through the docs API and returns one XML element per matter. Failures
''' are logged and shown to the user, and callers receive Nothing.
''' </summary>
Module ArchiveMatters

    Private ReadOnly _logger As Logging.ILogger = Logging.LoggerFactory.Create("ArchiveMatters")

    Private _tokenService As ITokenService = ServiceLocator.Resolve(Of ITokenService)()

    ''' <summary>
    ''' Returns Nothing for a null or empty query, a missing token or any failure. Errors are shown
    ''' to the user here rather than rethrown.
    ''' </summary>
    Public Function GetArchivedMatters(searchQuery As String) As IEnumerable(Of XElement)

        Dim archivedMatterXMLList As IEnumerable(Of XElement) = Nothing

        Try
            If String.IsNullOrEmpty(searchQuery) Then
                Return archivedMatterXMLList
            End If

            Tools.StatusForm.StatusFormShow("Loading Archived Matters...")

            Dim authToken As String = Modules.Auth.LeapAuth.GetAuthToken()

            ' A missing token is raised as an exception so it takes the same log-and-show path as
            ' a failed download.
            If authToken Is Nothing Then
                Throw New BrilaTroException("Unable to download Archived matters", New BrilaTroException("The AuthToken we got is NOTHING"))
            End If

            archivedMatterXMLList = GetArchivedMattersFromDocsApi(authToken, searchQuery)

            If IsNothing(archivedMatterXMLList) Then
                Return archivedMatterXMLList
            End If

            Tools.StatusForm.StatusFormHide()

        Catch exception As Exception
            _logger.Error(exception, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(exception, My.AutomationSettings.ApplicationName, "")

        Finally
            ' Runs on every path, including the early return and exceptions, so the status form
            ' never stays open.
            Tools.StatusForm.StatusFormHide()
        End Try

        Return archivedMatterXMLList

    End Function

    ''' <summary>
    ''' Returns Nothing when no docs API address is configured, the status is not 200 OK, or the
    ''' body is empty. Any failure is wrapped in BrilaTroException for the caller to report.
    ''' </summary>
    Private Function GetArchivedMattersFromDocsApi(authToken As String, searchQuery As String) As IEnumerable(Of XElement)

        Dim apiResponse As HttpWebResponse = Nothing
        Dim docsApiURLFromDNSConfig As String = String.Empty
        Dim archivedMatterXMLList As IEnumerable(Of XElement) = Nothing
        Dim stopwatch = New Stopwatch()

        Try
            stopwatch.Start()

            docsApiURLFromDNSConfig = ApiTools.GetDocsApiFromDesktopConfig()

            If String.IsNullOrEmpty(docsApiURLFromDNSConfig) Then
                _logger.Debug($"No Docs api info found in DNSConfig")

                Return archivedMatterXMLList
            End If

            ' UriBuilder accepts an address without a scheme and assumes http. Only the scheme and
            ' host are used below, so any path or port in the configured value is dropped.
            Dim docsApiUri As Uri = New System.UriBuilder(docsApiURLFromDNSConfig).Uri
            Dim getArchivedMattersForSearchQueryAPI As String = docsApiUri.Scheme + Uri.SchemeDelimiter + docsApiUri.Host + $"/api/v1/search/matters?query=" + Uri.EscapeDataString(searchQuery) + "&archivedonly=true"

            _logger.Debug($"GET archived matters for query: {searchQuery} - {getArchivedMattersForSearchQueryAPI}")

            Dim apiRequest As HttpWebRequest = HttpWebRequest.CreateHttp(getArchivedMattersForSearchQueryAPI)
            apiRequest.Method = "GET"

            ApiRequestHelper.ApplyDefaultRequestHeaders(apiRequest, authToken, _tokenService)
            apiRequest.UserAgent = "RenmeNia Automation"

            ' GetResponse throws for error status codes, so the OK check below only sets aside
            ' other success codes.
            apiResponse = apiRequest.GetResponse()

            If apiResponse.StatusCode = HttpStatusCode.OK Then
                Dim responseReader = New IO.StreamReader(apiResponse.GetResponseStream)
                Dim apiJsonResponse = responseReader.ReadToEnd
                _logger.Debug($"GET archived matters - OK Response: {apiJsonResponse}")

                If String.IsNullOrEmpty(apiJsonResponse) = False Then
                    archivedMatterXMLList = CreateArchivedMatterListXml(apiJsonResponse)
                End If
            End If

        Catch ex As Exception
            Throw New BrilaTroException("Unable to download archived matters", ex)
        End Try

        Return archivedMatterXMLList
    End Function

    Private Function CreateArchivedMatterListXml(jsonResponse As String) As IEnumerable(Of XElement)
        Dim archivedMatterXMList As XElement = Nothing
        Dim archivedMatterElements As IEnumerable(Of XElement) = Nothing

        Try
            If String.IsNullOrEmpty(jsonResponse) Then
                Return archivedMatterElements
            End If

            ' The response is a bare JSON array. Wrapping it as the value of root lets it bind to
            ' MatterDetailsList: "[{...}]" becomes "{root: [{...}]}". Newtonsoft accepts the
            ' unquoted key.
            jsonResponse = "{root: " + jsonResponse + "}"
            archivedMatterXMList = GetXml(Newtonsoft.Json.JsonConvert.DeserializeObject(Of MatterDetailsList)(jsonResponse))

            If IsNothing(archivedMatterXMList) Then
                Return archivedMatterElements
            End If

            ' One child element per Matter in the list.
            archivedMatterElements = archivedMatterXMList.Elements

        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")

        End Try

        Return archivedMatterElements

    End Function

    Private Function GetXml(matterDetails As MatterDetailsList) As XElement
        Dim archivedMatterXMList As XElement = Nothing

        Try
            Dim xmlSerializer As New XmlSerializer(matterDetails.GetType)
            Dim namespaces As New XmlSerializerNamespaces()
            Dim xmlWriterSettings As New XmlWriterSettings()
            ' An empty prefix and namespace pair stops XmlSerializer adding the xsi and xsd
            ' declarations to the root.
            namespaces.Add(String.Empty, String.Empty)
            xmlWriterSettings.OmitXmlDeclaration = True

            Using memoryStream As New MemoryStream()
                Dim xmlWriter As XmlWriter = XmlWriter.Create(memoryStream, xmlWriterSettings)
                Dim sreader As New StreamReader(memoryStream)

                xmlSerializer.Serialize(xmlWriter, matterDetails, namespaces)
                ' Rewinds to the start so the reader sees what was just written to the same
                ' stream.
                memoryStream.Position = 0

                ' Takes the first child, so the returned element is the list of matters rather
                ' than its MatterDetailsList wrapper.
                archivedMatterXMList = XElement.Parse(ToXElement(sreader.ReadToEnd).FirstNode.ToString)
            End Using

        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try

        Return archivedMatterXMList
    End Function
End Module


Public Class MatterDetailsList
    <Newtonsoft.Json.JsonProperty("root")>
    Public Property MatterDetails As List(Of Matter)
End Class

Public Class Matter
    ''' <summary>
    ''' Has no JsonProperty and defaults to True, so every matter from this search is marked
    ''' archived unless the response carries a property of the same name.
    ''' </summary>
    Public Property IsArchivedMatter As Boolean = True

    ''' <summary>
    ''' Empty-string defaults mean a field missing from the response still appears as an element in
    ''' the XML, because XmlSerializer omits only null strings.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("matterId")>
    Public Property Id As String = String.Empty

    <Newtonsoft.Json.JsonProperty("accessible")>
    Public Property UserHasAccess As Boolean = False

    <Newtonsoft.Json.JsonProperty("responsibleuserid")>
    Public Property Responsible As String = String.Empty

    <Newtonsoft.Json.JsonProperty("actinguserid")>
    Public Property Acting As String = String.Empty

    <Newtonsoft.Json.JsonProperty("assistinguserid")>
    Public Property Assisting As String = String.Empty

    <Newtonsoft.Json.JsonProperty("credituserid")>
    Public Property Credit As String = String.Empty

    <Newtonsoft.Json.JsonProperty("customdesc")>
    Public Property CustomDescription As String = String.Empty

    <Newtonsoft.Json.JsonProperty("firstdesc")>
    Public Property FirstDescription As String = String.Empty

    <Newtonsoft.Json.JsonProperty("seconddesc")>
    Public Property SecondDescription As String = String.Empty

    <Newtonsoft.Json.JsonProperty("filenumber")>
    Public Property FileNumber As String = String.Empty

    <Newtonsoft.Json.JsonProperty("mattertype")>
    Public Property Type As String = String.Empty

    <Newtonsoft.Json.JsonProperty("state")>
    Public Property State As String = String.Empty

    <Newtonsoft.Json.JsonProperty("staffinitials")>
    Public Property Staff As String = String.Empty

    <Newtonsoft.Json.JsonProperty("matterstatus")>
    Public Property Status As String = String.Empty

End Class
