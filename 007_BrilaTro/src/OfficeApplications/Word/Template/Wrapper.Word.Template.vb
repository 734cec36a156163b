' Resolves a template name to a local Word template file, downloading missing pieces on demand.
' GetTemplateFile drives the chain: GetTemplateXML finds the template's Id in the version list and
' loads that template's XML, GetTemplateVersionXML picks one Versions child from it, and
' GetAppropateFile picks a .dotm or .dot file from that version's Files. Each step rethrows any
' failure as a new BrilaTroException with the same message, so callers see one exception type. The
' file choice depends on AutomationSettings.HostApplication already being set.
Imports BrilaTro.Tools.XML

Namespace OfficeApplications.Word.Template
Module WordTemplate

    ''' <summary>
    ''' Chooses among the Files children of one version element. Every failure comes out as
    ''' BrilaTroException.
    ''' </summary>
    Private Function GetAppropateFile(oVersionXML As XElement) As IO.FileInfo
        Dim oTemplateFile As IO.FileInfo = Nothing
        Dim oDotFile As XElement = Nothing
        Dim oDotmFile As XElement = Nothing

        Try
            If IsNothing(oVersionXML) Then
                Throw New BrilaTroException("Version XML is Nothing")
            End If

            ' EndsWith is case-sensitive, so "a.DOT" matches neither query, and "a.dotm" does not
            ' match this one because it ends in "m".
            oDotFile = oVersionXML.<Files>.Elements.Where(Function(oRecord) oRecord.Value.EndsWith(".dot")).FirstOrDefault
            oDotmFile = oVersionXML.<Files>.Elements.Where(Function(oRecord) oRecord.Value.EndsWith(".dotm")).FirstOrDefault

            ' Only fails when both are missing; a version with just one kind still goes on to the
            ' Office-version check.
            If IsNothing(oDotFile) And IsNothing(oDotmFile) Then
                Throw New BrilaTroException(String.Format("Unable to find a .Dot or .Dotm for this template version: {0}", oVersionXML.@Value))
            End If

            'Use the .DOTM file if the client has a version 2007 or higher. Otherwise use the .DOT file.
            If Not IsNothing(oDotmFile) And AutomationSettings.HostApplication.OfficeVersion >= MicrosoftOfficeVersions.Office2007 Then

                ' The .dotm wins only when one exists and the host Office is 2007 or later.
                oTemplateFile = FilePaths.Template(oDotmFile.Value)
            Else

                ' This branch is reached with no .dotm, or with Office older than 2007, so an old
                ' Office with only a .dotm fails here.
                If IsNothing(oDotFile) Then
                    Throw New BrilaTroException(String.Format("Unable to find a .Dot for this template version: {0}", oVersionXML.@Value))
                End If
                oTemplateFile = FilePaths.Template(oDotFile.Value)
            End If

            'Need to re-download the template if the client has a different version of Office 2007 to 2010.
            If Not oTemplateFile.Exists Then

                Using oLEAPWrapper As New LEAPRequest

                    ' The server key is the file's base name turned into a GUID, so template file
                    ' names must be GUID strings without extension.
                    If oLEAPWrapper.DownloadFile(oTemplateFile.Extension,
                            Extension.ToGUID(IO.Path.GetFileNameWithoutExtension(oTemplateFile.Name)),
                            "Downloading template ...",
                            LEAPRequestDownloadFileEntityTypes.WordTemplate) <> LEAPFunctionResult.Success Then

                        Throw New BrilaTroException("Unable to download template for this document")

                    End If
                End Using

            End If

        Catch ex As Exception
            ' BrilaTroExceptions thrown above are caught here too and wrapped again, keeping their
            ' message.
            Throw New BrilaTroException(ex.Message, ex)
        End Try

        GetAppropateFile = oTemplateFile
    End Function

    ''' <summary>
    ''' Defaults to version 0, which GetTemplateVersionXML treats as the latest version.
    ''' </summary>
    Friend Function GetTemplateFile(sTemplateName As String,
                           Optional iVersion As Integer = 0) As IO.FileInfo

        'Returns the FileInfo object of the requested template file and version
        Dim oTemplateFile As IO.FileInfo = Nothing

        Try
            If String.IsNullOrEmpty(sTemplateName) Then
                Throw New BrilaTroException("The template name can not be empty")
            End If

            ' Order matters: template XML, then version element, then file, each feeding the next.
            oTemplateFile = GetAppropateFile(GetTemplateVersionXML(GetTemplateXML(sTemplateName), iVersion))

        Catch ex As Exception
            Throw New BrilaTroException(ex.Message, ex)
        End Try

        GetTemplateFile = oTemplateFile
    End Function

    Private Function GetTemplateVersionXML(oTemplateXML As XElement,
                                           iVersion As Integer) As XElement

        Dim oVersionXML As XElement = Nothing
        Try

            If IsNothing(oTemplateXML) Then
                Throw New BrilaTroException("The Template XML can not be empty")
            End If

            'Returns the XElement of a particular version or the latest version
            If iVersion = 0 Then
                ' Ordering uses CInt, so values 3, 10, 7 give 10 rather than the text order's 7.
                oVersionXML = oTemplateXML.<Versions>.Elements.OrderByDescending(Function(oRecord) CInt(oRecord.@Value)).FirstOrDefault

            Else

                ' Only the first element whose Value matches is used if duplicates exist.
                oVersionXML = oTemplateXML.<Versions>.Elements.Where(Function(oRecord) oRecord.@Value = iVersion).FirstOrDefault

            End If

            If IsNothing(oVersionXML) Then
                ' When iVersion is 0 this message reports version 0, meaning no Versions children
                ' were found.
                Throw New BrilaTroException(String.Format("Unable to find version {0} in the Word Template XML", iVersion))
            End If

        Catch ex As Exception
            Throw New BrilaTroException(ex.Message, ex)

        End Try

        GetTemplateVersionXML = oVersionXML
    End Function

    Private Function GetTemplateXML(sTemplateName As String) As XElement

        Dim oTemplateXML As XElement = Nothing
        Dim oVersionList As XElement = Nothing
        Try

            If XML.LoadXMLFile(oVersionList, _
                               FilePaths.WordTemplateVersionListXML.FullName, _
                               True, _
                               5, _
                               True) <> LEAPFunctionResult.Success Then

                Throw New BrilaTroException("Word Template version list doesn't exist")

            End If

            ' UCase on both sides makes the Code match case-insensitive; the first matching
            ' element wins.
            Dim oTemplateVersionInfoXML As XElement = oVersionList.Elements.Where(Function(oRecord) UCase(oRecord.@Code) = UCase(sTemplateName)).FirstOrDefault
            If IsNothing(oTemplateVersionInfoXML) Then
                Throw New BrilaTroException("Unable to find the template in the version list")
            End If

            ' The Id attribute names the per-template XML file and is also the key used to
            ' download it.
            Dim oTemplateXMLFile As IO.FileInfo = FilePaths.WordTemplateXML(oTemplateVersionInfoXML.@Id)

            If Not oTemplateXMLFile.Exists Then

                Using LEAPDownloadRecord As New LEAPRequest
                    If LEAPDownloadRecord.DownloadRecord(LEAPRequestDownloadRecordTypes.WordTemplate,
                                                     oTemplateVersionInfoXML.@Id,
                                                     "Downloading template data ...") _
                        <> LEAPFunctionResult.Success Then

                        ' A failed download returns Nothing instead of throwing;
                        ' GetTemplateVersionXML then throws its empty-XML error.
                        Return Nothing

                    End If
                End Using
            End If


            ' Loads either the cached file or the one just downloaded to the same path.
            If XML.LoadXMLFile(oTemplateXML, oTemplateXMLFile.FullName, False, 5, True) <> LEAPFunctionResult.Success Then
                Throw New BrilaTroException(String.Format("Unable to load Word Template XML: {0}.xml", oTemplateVersionInfoXML.@Id))
            End If

        Catch ex As Exception
            Throw New BrilaTroException(ex.Message, ex)

        End Try

        GetTemplateXML = oTemplateXML
    End Function

End Module
End Namespace
