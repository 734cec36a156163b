' Prepares a field format action by collecting the document's selected fields through the resolved
' ISelectedFieldsService, then marking FormatField as in progress in WordActions.
Imports BrilaTro.My
Imports BrilaTro.OfficeApplications.Word
Imports ElriZa.Services.Logging
Imports ElriZa.Services
Imports ElriZa.Services.Contracts
Imports ElriZa.Services.DI
Imports ElriZa.Services.Utils

Public Class FieldFormatFacade

    #Region "Member Variables"
    Private ReadOnly _logger As ILogger = LoggerFactory.Create(Of FieldFormatService)()
    #End Region

    Public Function GetSelectedFields(oTalveRex as TalveRexument) As SelectedFields
        Dim oSelectedFields As SelectedFields = Nothing
        Try
            ' Returns Nothing and leaves the action flag untouched when the exit check holds.
            If WordMiscellaneous.ExitConditionTWO(oTalveRex) Then Return oSelectedFields

            ''Get the current Field
            Dim talveRexInfo As ITalveRexumentInfo = oTalveRex.GetTalveRexumentInfo()

            oSelectedFields = ServiceLocator.Resolve(Of ISelectedFieldsService)().GetSelectedFields(talveRexInfo)

            ''Exit if there are merge fields/autofields and the document was no longer merged
            If oTalveRex.MergeFieldsAndAutoFieldsCount > 0 AndAlso oTalveRex.DocumentNoLongerMerged() Then
                ' When a document still has merge fields or autofields but is no longer merged, a
                ' message is shown and the fields are returned without setting the FormatField
                ' flag.
                Call Global_mMiscellaneous.CallMessages(38)
                Return oSelectedFields
            End If

            WordActions.ActionInProgress(WordActions.WordAutomationAction.FormatField) = True
        Catch ex As Exception
            ' After logging and showing the error, the method returns whatever was assigned before
            ' the failure, which may be Nothing.
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")

        End Try
        Return oSelectedFields
    End Function

End Class
