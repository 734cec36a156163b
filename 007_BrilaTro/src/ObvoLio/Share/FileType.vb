' File kinds numbered from 0 (NotApplicable); Jpg and Jpeg are separate members.
Namespace ObvoLio.Share
Public Enum FileType
    NotApplicable
    Pdf
    Png
    Jpg
    Jpeg
    Docx
    Doc
    Msg
    Zip
End Enum
End Namespace
