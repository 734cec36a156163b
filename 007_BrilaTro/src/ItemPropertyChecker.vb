' Reads custom properties from Outlook items to classify them and to extract document, matter and
' billing values. Each value read tries the SuperDiary schema first and falls back to the email
' schema when the result is empty. The classification checks only test whether a marker property
' exists. All property access goes through a LEAPMAPIPropertyAccessor built per call over the
' item's own PropertyAccessor and disposed by a Using block. Public methods catch and log
' exceptions and return a neutral value, so failures surface in the log.
Imports ElriZa.Services.Logging
Imports Microsoft.Office.Interop

Public Class ItemPropertyChecker

    Private ReadOnly _logger As ILogger = LoggerFactory.Create(Of ItemPropertyChecker)
    Private _itemType As OutlookItemType

    ''' <summary>
    ''' SuperDiary is tested before legacy, so an item carrying both markers reports SuperDiary;
    ''' None covers neither marker and any failure.
    ''' </summary>
    Public Function GetItemCreateType(item As Object) As ItemCreateType
        Try
            If IsSuperdiary(item) Then
                Return ItemCreateType.SuperDiary
            ElseIf IsLegacy(item) Then
                Return ItemCreateType.Legacy
            Else
                Return ItemCreateType.None
            End If
        Catch ex As Exception
            _logger.Error(ex)
            Return ItemCreateType.None
        End Try
    End Function

    ''' <summary>
    ''' A blank SuperDiary value, whether missing or empty, triggers the email-schema lookup; if
    ''' both are blank the result is empty.
    ''' </summary>
    Public Function GetItemDocumentId(item As Object) As String
        Try
            Dim id As String = String.Empty

            'check sd first
            id = GetPropertyValue(My.Resources.SuperDiaryOutlookSchema, item, "LEAP Document GUID")
            If String.IsNullOrEmpty(id) Then
                id = GetPropertyValue(My.Resources.OutlookPropertySchemaEmails, item, "LEAP Document GUID")
            End If

            Return id
        Catch ex As Exception
            _logger.Error(ex)
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Three outcomes: Nothing when neither schema holds a value, True only for text equal to
    ''' "true" in any letter case, and False for any other text. For example, "TRUE" gives True and
    ''' "yes" gives False. An exception returns False rather than Nothing.
    ''' </summary>
    Public Function IsItemBillable(item As Object) As Boolean?
        Try
            Dim id As String = String.Empty

            'check sd first
            id = GetPropertyValue(My.Resources.SuperDiaryOutlookSchema, item, "LEAPIsBillable")
            If String.IsNullOrEmpty(id) Then
                id = GetPropertyValue(My.Resources.OutlookPropertySchemaEmails, item, "LEAPIsBillable")
            End If

            If String.IsNullOrEmpty(id) Then
                Return Nothing
            Else
                Return id.ToLower = "true"
            End If
        Catch ex As Exception
            _logger.Error(ex)
            Return False
        End Try
    End Function

    Public Function GetItemMatterId(item As Object) As String
        Try
            Dim id As String = String.Empty

            'check sd first
            id = GetPropertyValue(My.Resources.SuperDiaryOutlookSchema, item, "LEAP Matter GUID")
            If String.IsNullOrEmpty(id) Then
                id = GetPropertyValue(My.Resources.OutlookPropertySchemaEmails, item, "LEAP Matter GUID")
            End If

            Return id
        Catch ex As Exception
            _logger.Error(ex)
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Errors from reading the value are logged and swallowed, leaving the empty default. Creating
    ''' the accessor sits outside that Try, though, so a failure there reaches the calling method's
    ''' handler. Because item is late-bound, any object exposing PropertyAccessor is accepted.
    ''' </summary>
    Private Function GetPropertyValue(leapNameSpace As String, item As Object, propertyName As String) As String
        Dim result As String = String.Empty
        If item IsNot Nothing Then
            Using propertyAccessor As New LEAPMAPIPropertyAccessor(leapNameSpace, item.PropertyAccessor)
                Try
                    If propertyAccessor Is Nothing Then Return String.Empty
                    result = propertyAccessor.GetCustomPropertyValue(propertyName)
                Catch ex As Exception
                    _logger.Error(ex)

                End Try
            End Using
        End If
        Return result
    End Function

    ''' <summary>
    ''' No handler here: exceptions go to the public caller, which logs them and returns False.
    ''' </summary>
    Private Function IsPropertyExisting(leapNameSpace As String, item As Object, propertyName As String) As Boolean
        If item IsNot Nothing Then
            Using propertyAccessor As New LEAPMAPIPropertyAccessor(leapNameSpace, item.PropertyAccessor)
                If propertyAccessor Is Nothing Then Return False
                Return propertyAccessor.PropertyExists(propertyName)
            End Using
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Presence of SD_MatterId alone marks a SuperDiary item; its value is not read.
    ''' </summary>
    Public Function IsSuperdiary(item As Object) As Boolean
        Try
            Return IsPropertyExisting(My.Resources.SuperDiaryOutlookSchema, item, "SD_MatterId")
        Catch ex As Exception
            _logger.Error(ex)
            Return False
        End Try
    End Function

    Public Function IsSuperdiaryTask(item As Object) As Boolean
        Try
            Return IsPropertyExisting(My.Resources.SuperDiaryOutlookSchema, item, "LEAPTaskGUID")
        Catch ex As Exception
            _logger.Error(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Task items keep the matter marker under the task schema as LEAPMatterGlobalID; every other
    ''' item is checked for LEAP Matter GUID in the email schema.
    ''' </summary>
    Public Function IsLegacy(item As Object) As Boolean
        Try
            If TypeOf item Is Outlook.TaskItem Then
                Return IsPropertyExisting(My.Resources.OutlookPropertySchemaTasks, item, "LEAPMatterGlobalID")
            Else
                Return IsPropertyExisting(My.Resources.OutlookPropertySchemaEmails, item, "LEAP Matter GUID")
            End If
        Catch ex As Exception
            _logger.Error(ex)
            Return False
        End Try
    End Function

    Private Enum OutlookItemType As Integer
        Todo = 0
        Appointment = 1
    End Enum
End Class
