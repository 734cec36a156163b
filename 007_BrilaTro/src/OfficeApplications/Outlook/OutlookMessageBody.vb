Namespace OfficeApplications.Outlook

    ''' <summary>Fills a new mail item's body from what LEAP hands over: the clipboard or an HTML file.</summary>
    Friend Module OutlookMessageBody

        ''' <summary>True when the clipboard held HTML or text and it became the body.</summary>
        Friend Function SetBodyFromClipboard(ByRef oMailItem As Object) As Boolean
            If Clipboard.ContainsText(TextDataFormat.Html) Then
                Dim sFragment As String = Clipboard.GetText(TextDataFormat.Html)
                Dim iStart As Integer = sFragment.IndexOf("<html", StringComparison.OrdinalIgnoreCase)
                oMailItem.HTMLBody = If(iStart >= 0, sFragment.Substring(iStart), sFragment)
                Return True
            End If
            If Clipboard.ContainsText() Then
                oMailItem.Body = Clipboard.GetText()
                Return True
            End If
            Return False
        End Function

        ''' <summary>The HTML file LEAP wrote becomes the body.</summary>
        Friend Sub SetHTMLBody(ByRef oMailItem As Object, ByVal oXML As System.Xml.Linq.XElement, ByVal sHTMLBodyFullPath As String)
            If IO.File.Exists(sHTMLBodyFullPath) Then oMailItem.HTMLBody = IO.File.ReadAllText(sHTMLBodyFullPath)
        End Sub

    End Module

End Namespace
