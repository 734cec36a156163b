' Turns a request into a PDF file request, runs it and writes the produced file paths back into
' the request's response XML. Progress display, combining, bookmarks and security options are read
' from child elements of the request XML, and the listed items become input records. Any exception
' is routed to the common error handler, so its text lands in the request's error message.
Imports System.Xml.Linq
Imports BrilaTro
Imports BrilaTro.Tools.StatusForm
Imports ElriZa.Services.Logging

Friend Module mPDFDocuments
    Private ReadOnly _logger As ILogger = LoggerFactory.Create("mPDFDocuments")

    Public Sub PDFDocuments(ByRef oRequest As LOAUtilityRequest)
        Dim oFileRequest As New FileRequest(True, oRequest.RequestMatterGUID)
        oFileRequest.OutputFormat = FileRequest.FileRequestFormat.PDF
        Dim oNames As New List(Of String)
        Try
            Dim sShowProgress As String = oRequest.RequestXML.Element("ShowProgress")?.Value
            ' A missing or blank ShowProgress element means progress is shown. Otherwise the text
            ' is read through ToBoolean, so "No" or "0" hides it.
            Dim bShowProgress As Boolean = (String.IsNullOrWhiteSpace(sShowProgress)) OrElse ToBoolean(sShowProgress)
            If bShowProgress Then
                StatusFormShow("Creating PDF. Please Wait ..." & vbTab)
            End If
            ' Missing Combine, ContentsPage or Secure elements read as False, because ToBoolean
            ' returns False for null text.
            If ToBoolean(oRequest.RequestXML.Element("Combine")?.Value) Then
                Dim sCombinedName As String = oRequest.RequestXML.Element("CombinedName")?.Value
                ' This exception is caught below, so its message reaches the request's
                ' ErrorMessage through ErrorHandler.
                If String.IsNullOrWhiteSpace(sCombinedName) Then Throw New LOAUtilityException("Combined PDF Name can not be blank.")
                oFileRequest.CombinedPDF = True
                oFileRequest.CombinePDFName = sCombinedName
                oFileRequest.AddBookmarks = ToBoolean(oRequest.RequestXML.Element("ContentsPage")?.Value)
            End If
            ' When the request names a matter but the file request has no matter ID, the routine
            ' leaves without a response or an error message. Finally still disposes the file
            ' request.
            If Not oRequest.RequestMatterGUID.Equals(Guid.Empty) AndAlso String.IsNullOrEmpty(oFileRequest.MatterID) Then
                ' do nothing
                Exit Sub
            End If

            oFileRequest.AddSecurity = ToBoolean(oRequest.RequestXML.Element("Secure")?.Value)
            oFileRequest.SecurePassword = oRequest.RequestXML.Element("SecurePassword")?.Value


            ' Get any docs required by name only.
            oFileRequest.InputRecords.AddRange(oRequest.RequestXML.<Items>.Elements().Select(
                Function(x)
                    If oFileRequest.CombinedPDF = False Then oNames.Add(x.@Name)
                    Return x
                End Function))

            Dim ResultGetFiles As LEAPFunctionResult = oFileRequest.GetFiles(bShowProgress, False)
            If ResultGetFiles <> LEAPFunctionResult.Success Then
                ' The file request's own message is preferred; the generic text is used only when
                ' that message is empty.
                oRequest.ErrorMessage = If(String.IsNullOrEmpty(oFileRequest.ErrorMessage), "An error occured during the PDF Process.", oFileRequest.ErrorMessage)
            Else
                Dim oResults As New XElement(<Items></Items>)
                Dim oElement As XElement
                Dim iItem As Integer = 0
                ' Returned files are paired with names by position. Items A and B returning f1 and
                ' f2 give Item Name="A" holding f1 and Item Name="B" holding f2.
                For Each sFile As String In oFileRequest.ReturnedFiles
                    If oNames.Any Then
                        Dim oAttribute As New XAttribute("Name", oNames.Item(iItem))
                        oElement = New XElement("Item", oAttribute)
                        oElement.Value = sFile
                        iItem += 1
                    ElseIf oFileRequest.CombinedPDF AndAlso Not String.IsNullOrEmpty(oFileRequest.CombinePDFName) Then
                        Dim oAttribute As New XAttribute("Name", oFileRequest.CombinePDFName)
                        oElement = New XElement("Item", oAttribute)
                        oElement.Value = sFile
                    Else
                        oElement = <Item><%= sFile %></Item>
                    End If


                    oResults.Add(oElement)
                Next
                oRequest.ResponseXML.Add(oResults)
                ' The first CallBack element is stored on the file request and echoed into the
                ' response.
                If oRequest.RequestXML.Elements("CallBack").Any Then
                    oFileRequest.CallBack = oRequest.RequestXML.<CallBack>.FirstOrDefault
                    oRequest.ResponseXML.Add(oFileRequest.CallBack)
                End If
            End If

        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandler(ex, oRequest)
        Finally
            oFileRequest.Dispose()
            oFileRequest = Nothing

        End Try
    End Sub

End Module
