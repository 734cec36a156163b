' Presents a matter's critical dates as a table of definable fields. It reads the matter's JSON
' file, found through the GUID given to the constructor. Exists is True only when the JS
' calculation engine is enabled and the JSON holds "matter.criticalDates"; any read or parse
' failure is logged and reported as False. Fields builds a date field for every entry, plus a
' confirm field for entries marked confirmable. Each field uses the JSON token path as its id,
' document name and code. Nothing is cached, so each read of Exists or Fields parses the file
' again.
Imports ElriZa.Services.Logging
Imports ValbeLio.Api
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Public Class LEAPCriticalDatesTable
    Implements ILEAPTable

#Region "Constants"
    Private Const ObjectDataType As String = "Object"
#End Region

#Region "Private Variables"
    ReadOnly _logger As ILogger = LoggerFactory.create(Of LEAPCriticalDatesTable)()
    Private m_matterGuid As Guid
#End Region

#Region "Properties"

    Public Property DisplaySequence As Integer Implements ILEAPTable.DisplaySequence
    Public Property IsDownloaded As Boolean Implements ILEAPTable.IsDownloaded
    ''' <summary>
    ''' The Integer literal is stored as the string "-88". It is written into each field's TableId
    ''' and TableCode.
    ''' </summary>
    Public Property TableId As String = -88 Implements ILEAPTable.TableId
    Public Property CardId As String Implements ILEAPTable.CardId
    Public Property BasedOnCard As Boolean Implements ILEAPTable.BasedOnCard

    Public ReadOnly Property Exists As Boolean
        Get
            Try
                ' When the engine is disabled, the file is not read at all.
                If My.AutomationSettings.JSCalculationEngineEnabled = False Then Return False
                Dim jsonFile = My.FilePaths.FilePaths.MatterJSON(m_matterGuid).FullName
                Dim jsonString = IO.File.ReadAllText(jsonFile)
                Dim jsonObject = CType(JsonConvert.DeserializeObject(jsonString), JObject)
                Dim jObjectCriticalDates = jsonObject.SelectToken("matter.criticalDates")
                Return jObjectCriticalDates IsNot Nothing
            Catch ex As Exception
                _logger.Error(ex, Nothing)
                Return False
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Unlike Exists, this has no guard. A missing file or missing criticalDates section throws to
    ''' the caller. bShowHidden is not consulted, because every field is emitted with Hidden
    ''' "false".
    ''' </summary>
    Public ReadOnly Property Fields(bShowHidden As Boolean) As XElement Implements ILEAPTable.Fields
        Get
            Dim jsonFile = My.FilePaths.FilePaths.MatterJSON(m_matterGuid).FullName
            Const valCriticalDates = "matter.criticalDates"
            Dim jsonString = IO.File.ReadAllText(jsonFile)
            Dim oJsonData = CType(JsonConvert.DeserializeObject(jsonString), JObject)
            Dim jObjectCriticalDates = oJsonData.SelectToken(valCriticalDates)
            Dim xLines As New XElement("TableFields")
            ' Adding empty text makes the element serialize with separate start and end tags even
            ' when no fields follow.
            xLines.Add("")
            Dim xReturn = New XElement(xLines)
            ' Each entry is deserialized to CriticalDate only to read its name and isConfirmable.
            ' The fields themselves point at the raw JSON tokens.
            For Each child In jObjectCriticalDates.Children.Values
                Dim oCriticalDate = child.ToObject(Of CriticalDate)
                xReturn.Add(CreateDateFieldElement(child, oCriticalDate.name))
                ' A confirmable entry contributes two fields, date and then confirm, so field
                ' order follows entry order.
                If oCriticalDate.isConfirmable Then
                    xReturn.Add(CreateConfirmFieldElement(child, oCriticalDate.name))
                End If
            Next

            Return xReturn
        End Get
    End Property

    ''' <summary>
    ''' Builds the field for the entry's "date" child. Its path comes from the document root; for an
    ''' entry keyed settlement it would be "matter.criticalDates.settlement.date". A missing "date"
    ''' child makes oDateToken Nothing, and reading Path then throws.
    ''' </summary>
    Private Function CreateDateFieldElement(oToken As JToken, name As String) As XElement
        Const valDate = "date"
        Dim oDateToken As JToken = oToken.SelectToken(valDate)

        Dim xNewField As New XElement("Field")
        xNewField.Add(New XElement("TableId", TableId))
        xNewField.Add(New XElement("FieldId", oDateToken.Path))
        xNewField.Add(New XElement("Name", name))
        xNewField.Add(New XElement("DocName", oDateToken.Path))
        xNewField.Add(New XElement("Type", "Definable_Field"))
        xNewField.Add(New XElement("DataType", ObjectDataType))
        xNewField.Add(New XElement("Sort", "1"))
        xNewField.Add(New XElement("Format"))
        xNewField.Add(New XElement("Hidden", "false"))
        xNewField.Add(New XElement("DeleteCode", "0"))
        xNewField.Add(New XElement("TableCode", TableId))
        ' The same DisplaySequence is stamped on every field, so all of them sort together as one
        ' table.
        xNewField.Add(New XElement("TableOrder", DisplaySequence))
        xNewField.Add(New XElement("FieldCode", oDateToken.Path))
        xNewField.Add(New XElement("FieldFormat", ObjectDataType))

        Return New XElement(xNewField)
    End Function

    ''' <summary>
    ''' Same layout as the date field, but for the "confirmed" child, with " Confirm" appended to
    ''' the display name. It is only called for confirmable entries.
    ''' </summary>
    Private Function CreateConfirmFieldElement(oToken As JToken, name As String) As XElement
        Const valConfirmed = "confirmed"
        Dim oConfirmedToken As JToken = oToken.SelectToken(valConfirmed)

        Dim xNewField As New XElement("Field")
        xNewField.Add(New XElement("TableId", TableId))
        xNewField.Add(New XElement("FieldId", oConfirmedToken.Path))
        xNewField.Add(New XElement("Name", name & " Confirm"))
        xNewField.Add(New XElement("DocName", oConfirmedToken.Path))
        xNewField.Add(New XElement("Type", "Definable_Field"))
        xNewField.Add(New XElement("DataType", ObjectDataType))
        xNewField.Add(New XElement("Sort", "1"))
        xNewField.Add(New XElement("Format"))
        xNewField.Add(New XElement("Hidden", "false"))
        xNewField.Add(New XElement("DeleteCode", "0"))
        xNewField.Add(New XElement("TableCode", TableId))
        xNewField.Add(New XElement("TableOrder", DisplaySequence))
        xNewField.Add(New XElement("FieldCode", oConfirmedToken.Path))
        xNewField.Add(New XElement("FieldFormat", ObjectDataType))

        Return New XElement(xNewField)
    End Function

    Public Property Name As String = "Critical Dates" Implements ILEAPTable.Name
    Public Property TableClassName As String = "criticalDates" Implements ILEAPTable.TableClassName

    ''' <summary>
    ''' There is no table XML to reload, because Fields reads the JSON each time, so this always
    ''' reports success.
    ''' </summary>
    Public Function ReloadTableXML(bPerformVersionCheck As Boolean) As LEAPFunctionResult Implements ILEAPTable.ReloadTableXML
        Return LEAPFunctionResult.Success
    End Function

#End Region

    ''' <summary>
    ''' The GUID is the only state; Exists and Fields both use it to locate the matter JSON file.
    ''' </summary>
    Public Sub New(matterGuid As Guid)
        m_matterGuid = matterGuid
    End Sub
End Class
