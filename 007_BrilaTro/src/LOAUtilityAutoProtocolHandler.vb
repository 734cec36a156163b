Imports ElriZa.Services.Logging


Public Module LOAUtilityAutoProtocolHandler


    Public Function GetCustomProtocolType(ByVal uri As String) As AutoCommandType
        If uri.StartsWith("auto://lc") Then
            Return AutoCommandType.OpenInvoiceCoverLetterPlaceHolderLink
        End If
        Return AutoCommandType.None
    End Function

    ''' <summary>
    ''' Checks whether CommandLineArgs contains a protocol command
    ''' </summary>
    ''' <param name="CommandLineArgs"></param>
    ''' <returns></returns>
    ''' <remarks>We don't need to check whether the arguments are Me.cLOAUtility.m_oArgs.Command = AutoCommand. When we start the LOA 
    ''' process, we send all the arguments to it regardless of the AutoCommand type</remarks>
    Function IsCustomProtocol(ByVal CommandLineArgs As System.Collections.ObjectModel.ReadOnlyCollection(Of String))
        If CommandLineArgs.Count = 0 Then Return False

        ' Only the first argument is checked; later arguments are never looked at.
        Dim AutoCommand = GetCustomProtocolType(CommandLineArgs.FirstOrDefault)

        Select Case (AutoCommand)
            Case AutoCommandType.OpenInvoiceCoverLetterPlaceHolderLink
                ' The link is not acted on; the user only sees a message. True reports that the
                ' arguments held a protocol command.
                MsgBox("This link can be opened from a shared invoice", , "LEAP")
                Return True
            Case Else
                Return False
        End Select

    End Function

End Module
