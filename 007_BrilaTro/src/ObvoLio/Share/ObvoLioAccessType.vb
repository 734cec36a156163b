' Access levels; NotApplicable is 0 and the default, while None is a separate value, 1.
Namespace ObvoLio.Share
Public Enum ObvoLioAccessType
    NotApplicable
    None
    View
    AddComment
    Sign
    Modify
    Owner
    PublicView
End Enum
End Namespace
