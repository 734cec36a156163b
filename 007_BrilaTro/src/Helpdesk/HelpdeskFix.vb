' Checks whether the Redemption COM class can be created and, if creation fails with a COM error,
' repairs it by unregistering and then re-registering the Redemption DLL. Any other failure is
' wrapped in BrilaTroException and passed to the caller.
Imports System.Runtime.InteropServices
Imports ElriZa.Services.Logging

Namespace Helpdesk
Module HelpdeskFix
    Private ReadOnly _logger As ILogger = LoggerFactory.Create("HelpdeskFix")

    Public Sub TestAndFixRedemption()
        Try
            ' The created object is discarded; the call only tests that the COM registration
            ' works.
            CreateObject("LEAPRedemption.LEAPMAPIUtils")
        Catch oException As COMException
            _logger.Error(oException)
            PerformRedemptionFix()
        Catch oException As Exception
            Throw New BrilaTroException(oException.Message, oException)
        Finally
        End Try
    End Sub

    Private Function PerformRedemptionFix() As LEAPFunctionResult
        Dim eResult As LEAPFunctionResult = LEAPFunctionResult.Failure

        Try
            ' Registration is attempted only after unregistering succeeds. A failure at either
            ' step leaves the result as Failure without throwing.
            If Tools.FileSystem.FileSystem.UnRegisterFile(My.FilePaths.FilePaths.RedemptionDLL) <> LEAPFunctionResult.Success Then
                Exit Try
            End If

            If Tools.FileSystem.FileSystem.RegisterFile(My.FilePaths.FilePaths.RedemptionDLL) <> LEAPFunctionResult.Success Then
                Exit Try
            End If
            eResult = LEAPFunctionResult.Success
        Catch oException As Exception
            Throw New BrilaTroException(oException.Message, oException)
        End Try

        _logger.Info($"Redemption Fix: {eResult}")
        Return eResult
    End Function
End Module
End Namespace
