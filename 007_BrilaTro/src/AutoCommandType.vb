''' <summary>
''' Kinds of automatic command. None is 1, so an unset value reads as
''' OpenInvoiceCoverLetterPlaceHolderLink.
''' </summary>
Public Enum AutoCommandType
    OpenInvoiceCoverLetterPlaceHolderLink
    None
End Enum
