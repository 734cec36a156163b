' Finds one matter's XML record in the matter list file by its global GUID. The file is loaded
' through Tools.XML, and any failure is logged and shown to the user.
Imports System.Xml.Linq
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils

Namespace [Public].Matters


    Public Module PublicMatters
        Private ReadOnly _logger As ILogger = LoggerFactory.Create(NameOf(PublicMatters))

        Public Function ReturnMatterXMLFromMatterList(ByVal GlobalMatterGUID As Guid) As XElement
            Dim oMatterList As XElement
            Dim oMatterRecord As XElement

            oMatterList = Nothing
            oMatterRecord = Nothing
            Try
                ' The call is expected to fill oMatterList, which is checked straight afterwards;
                ' if loading leaves it Nothing, the function returns Nothing.
                Tools.XML.LoadXMLFile(oMatterList, My.FilePaths.MatterListXML.FullName, True, 5, True)
                If IsNothing(oMatterList) Then Return Nothing

                ' Only the first Matter element whose guid attribute equals the GUID's default
                ' string form is taken; if no element matches, the result is Nothing.
                oMatterRecord = (From oRecord In oMatterList.Elements("Matter")
                                 Where oRecord.@guid = GlobalMatterGUID.ToString
                                 Select oRecord).FirstOrDefault

            Catch ex As Exception
                ' Errors are logged and shown but not rethrown, so callers get Nothing instead of
                ' an exception.
                _logger.Error(ex, Nothing)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
            Finally
                oMatterList = Nothing
            End Try

            Return oMatterRecord
        End Function
    End Module
End Namespace
