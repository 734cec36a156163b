Imports ElriZa.Services.Contracts.Enums
Imports ElriZa.Services.DI
Imports ElriZa.Services.Logging
Imports Newtonsoft.Json.Linq
Imports ElriZa.Services.Utils
Imports ElriZa.Services.Utils.Exceptions
Imports System.Threading.Tasks
Public Class CalcService
    Private Shared ReadOnly _logger As ILogger = LoggerFactory.Create(Of CalcService)()


    ''' <summary>
    ''' Returns the tables sorted by tableName. On any failure it logs, shows an error and returns
    ''' Nothing rather than an empty list, so callers must check for Nothing.
    ''' </summary>
    Public Shared Async Function GetTablesAsync(ByVal MatterGUID As Guid, AuthToken As String) As Task(Of List(Of LEAPTable))
        Dim tableList As List(Of LEAPTable) = Nothing
        Try

            Dim tables = Await ServiceLocator.Resolve(Of ElriZa.Services.LocalCalcServiceFactory).Resolve(CommunicationServiceType.LocalCalc).GetMatterTables(AuthToken, MatterGUID.ToString, False)
            ' The result must be a JArray. Any other shape throws here and goes through the catch,
            ' which returns Nothing.
            Dim lTables As List(Of LEAPTable) = CType(tables, JArray).ToObject(Of List(Of LEAPTable))()
            ' Important to set the list here. It seems that the JSON conversion is not preserving the order of our list
            Return lTables.OrderBy(Function(a) a.tableName).ToList()
        Catch ex As Exception

            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try
        Return tableList


    End Function

    ''' <summary>
    ''' Returns String.Empty when evaluation fails. A ElriZaException is swallowed without
    ''' logging or showing an error.
    ''' </summary>
    Public Shared Async Function GetJSValue(talverexumentInfo As ElriZa.Services.TalveRexumentInfo, path As String) As Threading.Tasks.Task(Of String)

        Dim value As String = String.Empty
        Try
            ' An empty parameters object means the path is evaluated with no extra arguments.
            Dim oParameters = New JObject()
            value = Await ServiceLocator.Resolve(Of ElriZa.Services.LocalCalcServiceFactory).Resolve(CommunicationServiceType.LocalCalc).EvaluatePath(talverexumentInfo.Token, path, talverexumentInfo.GetSessionContext(), oParameters)

        Catch ex As ElriZaException
            'handled by the API call
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")

        End Try
        Return value

    End Function

End Class
