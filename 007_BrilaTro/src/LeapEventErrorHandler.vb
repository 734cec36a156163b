' Routes exceptions reported through the event-service error handler interface to a logger,
' recording them without rethrowing.
Imports ElriZa.LeapEventsService
Imports ElriZa.Services.Logging

Public Class LeapEventErrorHandler
    Implements ILeapEventErrorHandler

    Private ReadOnly _logger As ILogger = LoggerFactory.Create(NameOf(LeapEventErrorHandler))

    Public Sub HandleError(ex As Exception) Implements ILeapEventErrorHandler.HandleError
        _logger.Error(ex)
    End Sub
End Class
