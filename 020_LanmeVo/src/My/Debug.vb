Namespace My.Debug
    ''' <summary>
    ''' Debug mode (only with a debugger attached): Word keeps redrawing during updates and the XML of
    ''' updated ranges is written to the temp folder.
    ''' </summary>
    Module Debug

        Private ReadOnly _logger As ElriZa.Services.Logging.ILogger = ElriZa.Services.Logging.LoggerFactory.Create("Debug")

        Property InDebugMode As Boolean = False

        ReadOnly Property ShowScreenUpdating As Boolean
            Get
                Return InDebugMode
            End Get
        End Property

        Public Sub DetermineDebugMode()
            InDebugMode = System.Diagnostics.Debugger.IsAttached()
        End Sub

        Public Sub SaveRangeXML(ByVal oRange As Microsoft.Office.Interop.Word.Range, ByVal sName As String)
            Try
                If Not InDebugMode OrElse IsNothing(oRange) Then Exit Sub
                Dim sDirectory As String = IO.Path.Combine(IO.Path.GetTempPath(), ApplicationName.LWB)
                IO.Directory.CreateDirectory(sDirectory)
                IO.File.WriteAllText(IO.Path.Combine(sDirectory, sName), oRange.WordOpenXML)
            Catch ex As Exception
                _logger.Error(ex, Nothing)
            End Try
        End Sub

    End Module
End Namespace
