' Reads a JSON payload stored in a named MAPI string property on an Outlook item and returns its
' Properties part. It returns Nothing when the accessor, the property, the JSON or its Properties
' is missing, or when any step throws; such errors are only logged.
Imports ElriZa.Services.Logging
Imports ElriZa.Services.SuperDiary
Imports Microsoft.Office.Interop
Imports Newtonsoft.Json

Public Module OutlookOpenExtensions

    Private ReadOnly _logger As ILogger = LoggerFactory.Create("OutlookOpenExtensions")
    Public Function GetLeapTaskOpenExtensions(taskItem As Outlook.TaskItem) As LeapTodoOpenExtensionModelProperties
        Try
            ' A task with no property accessor returns Nothing without attempting a read.
            If taskItem.PropertyAccessor IsNot Nothing Then
                Return GetLeapPropertyAccessorOpenExtensions(taskItem.PropertyAccessor)
            End If
        Catch ex As Exception
            _logger.Error(ex, Nothing)
        End Try
        Return Nothing
    End Function

    Public Function GetLeapPropertyAccessorOpenExtensions(propertyAccessor As Outlook.PropertyAccessor) As LeapTodoOpenExtensionModelProperties
        Try
            ' The property tag names a string property in a GUID-identified property set, and the
            ' suffix 0x001F marks a Unicode string. If the property is absent, GetProperty throws,
            ' and the Catch makes the function return Nothing.
            Dim propertyModel As LeapTodoOpenExtensionModel = JsonConvert.DeserializeObject(Of LeapTodoOpenExtensionModel)(CType(propertyAccessor.GetProperty("http://schemas.microsoft.com/mapi/string/{E550B918-9859-47B9-8095-97E4E72F1926}/IOpenTypedFacet.Leap_Todo_ExtendedProperties/0x0000001F"), String))
            If propertyModel IsNot Nothing AndAlso propertyModel.Properties IsNot Nothing Then
                Return propertyModel.Properties
            End If
        Catch ex As Exception
            _logger.Error(ex, Nothing)
        End Try
        Return Nothing
    End Function
End Module
