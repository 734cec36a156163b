Imports System.Xml.Linq

Module mXML
    Private ReadOnly _logger As ElriZa.Services.Logging.ILogger = ElriZa.Services.Logging.LoggerFactory.Create("mXML")

    ''' <summary>
    ''' Add or change element in XML object.
    ''' </summary>
    ''' <param name="oXML">XElement object</param>
    ''' <param name="sElementName">Element name</param>
    ''' <param name="sElementValue">Element value</param>
    ''' <remarks></remarks>
    Public Sub AddOrChangeElement(ByRef oXML As XElement, ByVal sElementName As String, ByVal sElementValue As String)
        Dim oXElementList As IEnumerable(Of XElement)
        Dim oNewXElement As XElement

        ' The string converts to a name with no namespace, so only direct children in no namespace
        ' match.
        oXElementList = (From oRecord In oXML.Elements
                         Where oRecord.Name = sElementName)
        ' No match appends a new element at the end. Otherwise every duplicate with that name gets
        ' the same value.
        If oXElementList.Count = 0 Then
            oNewXElement = New XElement(sElementName)
            oXML.Add(oNewXElement)
            oNewXElement.Value = sElementValue
            oNewXElement = Nothing
        Else
            ' The query is evaluated again here after Count. Setting a value does not change
            ' names, so the same elements come back.
            For Each myElement As XElement In oXElementList
                myElement.Value = sElementValue
            Next
        End If

    End Sub

    ''' <summary>
    ''' Funtion that writes an XML structure on file in UTF-8 format
    ''' </summary>
    ''' <param name="sFileNamePath">Full path of the file where write the XML</param>
    ''' <param name="oXMLFile">XElement object</param>
    ''' <returns>LEAPFunctionResult (Success or Failure)</returns>
    ''' <remarks></remarks>
    Public Function SaveXML(ByVal sFileNamePath As String, ByRef oXMLFile As XElement) As LEAPFunctionResult
        ' This function never returns Failure. Any error is thrown wrapped instead.
        Dim eResult As LEAPFunctionResult = LEAPFunctionResult.Failure
        Try
            _logger.Debug("SaveXML: " + sFileNamePath)
            ' Save overwrites an existing file at the path.
            oXMLFile.Save(sFileNamePath)
            eResult = LEAPFunctionResult.Success
        Catch ex As Exception
            Throw New DalteBexbillException(ex.Message, ex)
        End Try
        Return eResult
    End Function
End Module
