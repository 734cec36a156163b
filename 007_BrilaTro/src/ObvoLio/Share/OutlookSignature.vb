Namespace ObvoLio.Share

    ''' <summary>The signature Outlook put in an item being written, as Word XML for InsertXML.</summary>
    Friend Module OutlookSignature

        ''' <summary>
        ''' Outlook marks the signature in the item's Word editor with the bookmark _MailAutoSig;
        ''' "" when the item has none.
        ''' </summary>
        Friend Function GetSignature(ByVal oItem As Object) As String
            Dim oDocument As Object = oItem.GetInspector.WordEditor
            If oDocument Is Nothing OrElse Not CBool(oDocument.Bookmarks.Exists("_MailAutoSig")) Then Return String.Empty
            Return CStr(oDocument.Bookmarks("_MailAutoSig").Range.WordOpenXML)
        End Function

    End Module

End Namespace
