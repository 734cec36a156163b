Imports System.Globalization
Imports System.Resources
Imports ElriZa.Services
Imports ElriZa.Services.DI


Namespace Modules.Misc

Public Module LanguageUtils

    Private ReadOnly _logger As Logging.ILogger = Logging.LoggerFactory.Create("LanguageUtils")

    ''' <summary>
    ''' Uses the host's UI language. Unsupported hosts and any failure return en-US instead of
    ''' throwing.
    ''' </summary>
    Public Function GetCurrentCultureInfo(appType As HostApplicationTypes) As CultureInfo
        Try
            Dim lcid As Integer
            Select Case appType
                Case HostApplicationTypes.MicrosoftWord
                    lcid = OfficeApplications.Word.Word.WordApplication.LanguageSettings.LanguageID(Microsoft.Office.Core.MsoAppLanguageID.msoLanguageIDUI)
                Case HostApplicationTypes.MicrosoftExcel
                    lcid = OfficeApplications.Excel.Excel.ExcelApplication.LanguageSettings.LanguageID(Microsoft.Office.Core.MsoAppLanguageID.msoLanguageIDUI)
                Case HostApplicationTypes.MicrosoftOutlook
                    lcid = OfficeApplications.Outlook.Outlook.OutlookApplication.LanguageSettings.LanguageID(Microsoft.Office.Core.MsoAppLanguageID.msoLanguageIDUI)
                Case Else
                    Throw New ArgumentException("Unsupported application")
            End Select

            ' An LCID with no matching culture throws here and falls back to en-US.
            Return New CultureInfo(lcid)

        Catch ex As Exception
            _logger.Error(ex, Nothing)
            Return New CultureInfo("en-US")
        End Try
    End Function

    Public Function GetResourceSet(resourceManager As ResourceManager, cultureInfo As CultureInfo) As ResourceSet
        ' The final True lets lookup fall back through parent cultures, e.g. en-AU to en to the
        ' neutral resources.
        Return resourceManager.GetResourceSet(cultureInfo, True, True)
    End Function

    Public Function GetDefaultResourceSet(resourceManager As ResourceManager) As ResourceSet
        Return resourceManager.GetResourceSet(New CultureInfo("en-US"), True, True)
    End Function

    ''' <summary>
    ''' A whitespace-only value counts as missing and is retried in the default set. If neither set
    ''' has it, the default set's result is returned, which may be Nothing.
    ''' </summary>
    Public Function GetResourceString(resourceName As String, resourceSet As ResourceSet, defaultResourceSet As ResourceSet) As String
        GetResourceString = String.Empty

        Try
            GetResourceString = resourceSet.GetString(resourceName)

            If String.IsNullOrWhiteSpace(GetResourceString) Then
                GetResourceString = defaultResourceSet.GetString(resourceName)
                If String.IsNullOrWhiteSpace(GetResourceString) Then
                    _logger.Error($"Unable to get '${resourceName}' from selected or default resourceSets.")
                Else
                    _logger.Warning($"Unable to get '${resourceName}' from selected resourceSet. Set from default resourceSet.")
                End If
            End If

        Catch ex As Exception
            _logger.Error(ex, Nothing)
        End Try

    End Function

End Module
End Namespace
