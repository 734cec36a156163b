' Fetches and caches the matter JSON for a late-bound parent that supplies MatterGUID, CodeUnique
' and CallBack. The default property returns the cache if it can, then a matter file on disk, and
' otherwise asks the front end. For that request, SendUpdateMatterJSONXML writes a LEAP_Data
' request to the automation output file, and GetMatterJSONFromFrontEnd polls for the matter file
' to appear and keeps only its "matter" token. Errors are logged and shown to the user, and the
' result is then Nothing.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils


Public Class MatterData
    Private m_oParent As Object = Nothing
    Private m_oMatterJSON As JObject = Nothing
    Private ReadOnly _logger As ILogger = LoggerFactory.Create("MatterData")

    Public Sub New(ByVal oParent As Object)
        m_oParent = oParent
    End Sub

    Default Public ReadOnly Property JSON(bReload As Boolean) As JObject
        Get
            ' With bReload True both this check and the file check fail, so a reload always goes
            ' to the front end.
            If (Not IsNothing(m_oMatterJSON) And Not bReload) Then
                Return m_oMatterJSON
            End If 
            ' The file is cached with the same "matter" token selection that
            ' GetMatterJSONFromFrontEnd applies.
            If (FilePaths.MatterJSON(m_oParent.MatterGUID).Exists And Not bReload) Then
                m_oMatterJSON = JsonConvert.DeserializeObject(IO.File.ReadAllText(FilePaths.MatterJSON(m_oParent.MatterGUID).FullName))
                ' A file lacking a "matter" property leaves the cache Nothing, so the next call
                ' reads the file again.
                m_oMatterJSON = m_oMatterJSON.SelectToken("matter")
            Else
                m_oMatterJSON = GetMatterJSONFromFrontEnd()
            End If 
            Return m_oMatterJSON
            
        End Get
    End Property

    Public Function GetMatterJSONFromFrontEnd() As JObject
        GetMatterJSONFromFrontEnd = Nothing
        Dim oTokenFilter As String = "matter" 

        Try 
            'Make sure we dont have a file to be accidentally read'
            FilePaths.MatterJSON(m_oParent.MatterGUID).Delete()

            Call SendUpdateMatterJSONXML()

            ' Sleeps 250 ms before each check and stops after at most 3 seconds, so there are
            ' roughly twelve checks in all.
            Using oTimeOut As New TimeOut(new TimeSpan(0,0,3))
                While True
                    System.Threading.Thread.Sleep(250)
                    If oTimeOut.HasTimedOut Then
                        _logger.Debug(String.Format("We have timed out wainting for: {0}", FilePaths.MatterJSON(m_oParent.MatterGUID).FullName))
                        ' After a timeout the read below still runs; a missing file makes
                        ' ReadAllText throw, which lands in the Catch.
                        Exit While
                    End If 
                    If FilePaths.MatterJSON(m_oParent.MatterGUID).Exists() Then Exit While
                End While
            End Using

            GetMatterJSONFromFrontEnd = JsonConvert.DeserializeObject(IO.File.ReadAllText(FilePaths.MatterJSON(m_oParent.MatterGUID).FullName))

            GetMatterJSONFromFrontEnd = GetMatterJSONFromFrontEnd.SelectToken(oTokenFilter)


        Catch oEx As Exception
            _logger.Error(oEx, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(oEx, My.AutomationSettings.ApplicationName, "")
        End Try 
        
    End Function

    Public Function GetMatterJSONFromServer() As JObject
        GetMatterJSONFromServer = Nothing

        Try 
            ' Always throws inside its own Try, so the method only logs, shows the error and
            ' returns Nothing.
            Throw new NotImplementedException("Server Side Calculation Engine Not Implemented")
        Catch oEx As Exception 
            _logger.Error(oEx, Nothing) 
            ErrorHandlerUtils.ShowUnexpectedError(oEx, My.AutomationSettings.ApplicationName, "") 
        End Try 
    End Function
    
    Public Sub SendUpdateMatterJSONXML()
        Dim oXMLElement As System.Xml.Linq.XElement = New System.Xml.Linq.XElement(System.Xml.Linq.XName.Get("LEAP_Data", ""))
        oXMLElement.Add(New System.Xml.Linq.XElement(System.Xml.Linq.XName.Get("PID", ""), My.AutomationSettings.HostApplication.Process.Id))
        oXMLElement.Add(New System.Xml.Linq.XElement(System.Xml.Linq.XName.Get("Action", ""), "Update_Matter_JSON"))
        oXMLElement.Add(New System.Xml.Linq.XElement(System.Xml.Linq.XName.Get("Code_Document", ""), m_oParent.CodeUnique))
        oXMLElement.Add(New System.Xml.Linq.XElement(System.Xml.Linq.XName.Get("MatterId", ""), m_oParent.MatterGUID.ToString))
        ' The request written out is a copy of the element, so the optional callback is attached
        ' to the copy only.
        Dim oLEAPDataXElement As System.Xml.Linq.XElement = New System.Xml.Linq.XElement(oXMLElement)
        If Not IsNothing(m_oParent.CallBack) Then oLEAPDataXElement.Add(m_oParent.CallBack)
        BrilaTro.Tools.XML.SaveXML(FilePaths.AutomationOutputFileNamePath.FullName, oLEAPDataXElement)
    End Sub

End Class
