' Reads SuperDiary custom properties through an Outlook item's property accessor to answer three
' questions. Is the item a SuperDiary entry for this firm that has not been removed? Is it a
' SuperDiary task? Does it have a precedent attached? The accessor is taken once in the
' constructor. When no item is given, every check returns False. Each check catches, logs and
' shows unexpected errors instead of throwing them to the caller.
Imports ElriZa.Services
Imports ElriZa.Services.SuperDiary
Imports ElriZa.Services.Logging

Public Class SuperDiaryChecker : Implements ISuperDiaryChecker

    ''' <summary>
    ''' Stays Nothing when the constructor receives no item.
    ''' </summary>
    Private PropertyAccessor As LEAPMAPIPropertyAccessor 
    Private ReadOnly _logger As ILogger

    Public Sub New(outlookItem As IOutlookItem)

        _logger = LoggerFactory.Create("SuperDiaryChecker")

        If Not outlookItem Is Nothing Then
            PropertyAccessor = outlookItem.GetPropertyAccessor()
        End If

    End Sub

    ''' <summary>
    ''' Returns True when a precedent ID is found, which is the meaning of isPrecNotSet as used
    ''' here.
    ''' </summary>
    Public Function IsPrecedentAttached() As Boolean Implements ISuperDiaryChecker.IsPrecedentAttached

        Dim isPrecNotSet As Boolean = False

        Dim precedentID As String = String.Empty

        Try

            If Not PropertyAccessor Is Nothing Then

                ' Open-extension properties take priority. SD_PrecedentId is read only when no
                ' extension exists, so an extension with an empty PrecedentId gives False without
                ' a fallback.
                Dim todoOpenExtProps As LeapTodoOpenExtensionModelProperties = PropertyAccessor.GetPropertyExtensions()
                If Not todoOpenExtProps Is Nothing Then
                    precedentID = todoOpenExtProps.PrecedentId
                Else
                    precedentID = PropertyAccessor.GetCustomPropertyValue("SD_PrecedentId")
                End If

                If Not String.IsNullOrEmpty(precedentID) Then
                    isPrecNotSet = True
                End If
            End If

        Catch ex As Exception

            _logger.Error(ex, Nothing)
            Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")

        End Try

        Return isPrecNotSet

    End Function

    ''' <summary>
    ''' A task is recognised only by a non-empty SD_TodoGuid custom property.
    ''' </summary>
    Public Function IsSuperDiaryTask() As Boolean Implements ISuperDiaryChecker.IsSuperDiaryTask

        Dim isSDTask As Boolean = False

        Dim todoGuid As String = String.Empty

        Try

            If Not PropertyAccessor Is Nothing Then

                todoGuid = PropertyAccessor.GetCustomPropertyValue("SD_TodoGuid")
                If Not String.IsNullOrEmpty(todoGuid) Then
                    isSDTask = True
                End If
            End If

        Catch ex As Exception

            _logger.Error(ex, Nothing)
            Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")

        End Try

        Return isSDTask

    End Function

    ''' <summary>
    ''' The checks short-circuit in order: feature enabled, SD_MatterId present, firm GUID matches,
    ''' and not marked removed.
    ''' </summary>
    Public Function IsSuperDiary() As Boolean Implements ISuperDiaryChecker.IsSuperDiary

        If Not My.AutomationSettings.IsSuperDiaryEnabled Then
            Return False
        End If

        Dim isSD As Boolean = False

        Try

            If Not PropertyAccessor Is Nothing Then

                If PropertyAccessor.PropertyExists("SD_MatterId") Then
                    If IsThisOurFirm() Then

                        If Not IsRemoved() Then
                            isSD = True
                        End If
                    End If
                End If

                _logger.Debug($"SuperDiaryChecker: IsSuperDiary = {isSD}")
            End If

        Catch ex As Exception

            _logger.Error(ex, Nothing)
            Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")

        End Try

        Return isSD

    End Function

    Private Function IsRemoved() As Boolean

        Dim isRemovedAccordingToOL As Boolean = False

        Dim olItemId As String = String.Empty

        Try

            ' Only the text "true", in any letter case, counts as removed. If this read fails, the
            ' error is shown and the item counts as not removed.
            Dim isRemovedOL As String = PropertyAccessor.GetCustomPropertyValue("SD_IsRemoved").ToString.ToLower
            If isRemovedOL = "true" Then
                isRemovedAccordingToOL = True
            End If

        Catch ex As Exception

            _logger.Error(ex, Nothing)
            Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")

        End Try

        Return isRemovedAccordingToOL

    End Function

    Private Function IsThisOurFirm() As Boolean

        Dim id As String = String.Empty
        Dim superDiaryFirmId As String = String.Empty
        Dim isOurFirm As Boolean = False

        Try

            superDiaryFirmId = PropertyAccessor.GetCustomPropertyValue("SD_FirmGuid")

            ' This is an ordinal, case-sensitive string comparison against Guid.ToString, which
            ' gives lowercase hyphenated text, so the stored SD_FirmGuid must match that exact
            ' form.
            If My.AutomationSettings.FirmGUID.ToString.Equals(superDiaryFirmId) Then
                isOurFirm = True
            End If

        Catch ex As Exception

            _logger.Error(ex, Nothing)
            Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")

        End Try

        Return isOurFirm

    End Function

End Class
