Imports System.Runtime.CompilerServices
Imports System.Xml.Linq
Imports ElriZa.Extensions
Imports ElriZa.Framework
Imports ElriZa.Services
Imports ElriZa.Services.Contracts.Models
Imports ElriZa.Services.Logging

Namespace My
''' <summary>
''' Module-level state. Each property keeps its initial value until ReadWordSettings overwrites it,
''' and SaveWordSettings writes the current values back.
''' </summary>
Public Module WordSettings

    Private ReadOnly _logger As ILogger = LoggerFactory.Create("WordSettings")

#Region " Val "

    ' LEAP Tab is default tab
    Public Property LEAPTabAsDefault As Boolean = True

    ' Lock embedded fields
    Public Property LockEmbeddedFields As Boolean = False

    ' Save templates on close
    Public Property SaveTemplatesOnClose As Boolean = False

    ' Screen updating on/off
    Public Property ScreenUpdating As Boolean = True

    ' Mailings tab visible
    Public Property ShowMailingsTab As Boolean = True

    ' Show print dialog
    Public Property ShowPrintDialog As Boolean = False

    ' Update fields on print
    Public Property UpdateFieldsAtPrint As Boolean = True

    ' Show conditional fields
    Public Property ShowConditionalFields As Boolean = False

    ' Prompt for reason on document save
    Public Property PromptForReasonOnDocumentSave As Boolean = False

    ' Apply fields shading on document open
    Public Property ApplyFieldShadingOnDocumentOpen As Boolean = True

    ''' <summary>
    ''' Configuration to auto populate shading on fields when opening
    ''' </summary>
    Public Property ApplyFieldShadingPrompt As Boolean = False

    ''' <summary>
    ''' Uses an integer to represent the max limit of content controls required before the shading prompt is shown
    ''' </summary>
    Public Property FieldHighlightContentControlLimit As Integer = 0

    ''' <summary>
    ''' Uses a string to represent the user's selected document saving behavior
    ''' </summary>
    Public Property PromptDocumentBehaviorSelection As String = SaveDocumentBehavior.promptToSave.ToString()
#End Region

#Region " Methods "

    ''' <summary>
    ''' Reads the "Word" section. Some XML names differ from the property names (AutoSaveTemplates,
    ''' MailingsTabVisible, PromptReasonOnDocumentSave), so a rename must change both this method
    ''' and SaveWordSettings.
    ''' </summary>
    Friend Sub ReadWordSettings(ByVal oSettingsXML As XElement)
        Dim oData As IEnumerable(Of XElement) = oSettingsXML.Elements("Word")

        ' The Value axis property gives the text of the first matching element, or Nothing when no
        ' element matches, and that Nothing is passed on to ToBoolean or ToInteger.
        SaveTemplatesOnClose = oData.Elements("AutoSaveTemplates").Value.ToBoolean
        LEAPTabAsDefault = oData.Elements("LEAPTabAsDefault").Value.ToBoolean
        ScreenUpdating = oData.Elements("ScreenUpdating").Value.ToBoolean
        ShowMailingsTab = oData.Elements("MailingsTabVisible").Value.ToBoolean
        ShowPrintDialog = oData.Elements("ShowPrintDialog").Value.ToBoolean
        UpdateFieldsAtPrint = oData.Elements("UpdateFieldsAtPrint").Value.ToBoolean
        ShowConditionalFields = oData.Elements("ShowConditionalFields").Value.ToBoolean
        PromptForReasonOnDocumentSave = oData.Elements("PromptReasonOnDocumentSave").Value.ToBoolean
        ApplyFieldShadingOnDocumentOpen = oData.Elements("ApplyFieldShadingOnDocumentOpen").Value.ToBoolean
        ApplyFieldShadingPrompt = oData.Elements("ApplyFieldShadingPrompt").Value.ToBoolean
        FieldHighlightContentControlLimit = oData.Elements("FieldHighlightContentControlLimit").Value.ToInteger

        ' Only this setting keeps its current value when the element is missing, because Value is
        ' Nothing when nothing matches.
        If oSettingsXML.Elements("Word").Elements("PromptDocumentSavingBehaviorSelection")?.Value IsNot Nothing Then
            PromptDocumentBehaviorSelection = oData.Elements("PromptDocumentSavingBehaviorSelection").Value
        End If

        oData = Nothing
    End Sub

    ''' <summary>
    ''' Rebuilds the "Word" section from the current property values. Any failure is rethrown as
    ''' BrilaTroException with the original as inner exception.
    ''' </summary>
    Friend Sub SaveWordSettings(ByRef oSettingsXML As XElement)
        Dim oNewElement As XElement = Nothing

        ' Every existing "Word" child is removed first, so repeated saves never leave duplicate
        ' sections. The new section is appended at the end of the document.
        Try
            ' Remove the current node
            oSettingsXML.Elements().Where(Function(oRecord) oRecord.Name = "Word").Remove()

            ' Add group settings
            Dim oDocumentElements As New XElement("Word")
            ' Booleans are written as "True" or "False". Element names here must match those read
            ' in ReadWordSettings.
            oDocumentElements.Add(New XElement("AutoSaveTemplates", SaveTemplatesOnClose.ToString))
            oDocumentElements.Add(New XElement("LEAPTabAsDefault", LEAPTabAsDefault.ToString))
            oDocumentElements.Add(New XElement("MailingsTabVisible", ShowMailingsTab.ToString))
            oDocumentElements.Add(New XElement("ScreenUpdating", ScreenUpdating.ToString))
            oDocumentElements.Add(New XElement("ShowPrintDialog", ShowPrintDialog.ToString))
            oDocumentElements.Add(New XElement("UpdateFieldsAtPrint", UpdateFieldsAtPrint.ToString))
            oDocumentElements.Add(New XElement("ShowConditionalFields", ShowConditionalFields.ToString))
            oDocumentElements.Add(New XElement("PromptReasonOnDocumentSave", PromptForReasonOnDocumentSave.ToString))
            oDocumentElements.Add(New XElement("ApplyFieldShadingOnDocumentOpen", ApplyFieldShadingOnDocumentOpen.ToString))
            oDocumentElements.Add(New XElement("ApplyFieldShadingPrompt", ApplyFieldShadingPrompt.ToString))
            oDocumentElements.Add(New XElement("FieldHighlightContentControlLimit", FieldHighlightContentControlLimit.ToString))
            oDocumentElements.Add(New XElement("PromptDocumentSavingBehaviorSelection", PromptDocumentBehaviorSelection))

            ' The copy constructor adds a copy of the built element, not the element itself.
            oNewElement = New XElement(oDocumentElements)
            oSettingsXML.Add(oNewElement)

        Catch ex As Exception

            Throw New BrilaTroException(ex.Message, ex)

        End Try
    End Sub

#End Region
End Module
End Namespace
