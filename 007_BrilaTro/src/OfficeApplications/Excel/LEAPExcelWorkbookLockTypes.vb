Namespace OfficeApplications.Excel
''' <summary>
''' Some names echo ElriZaActions members, but the numbers differ, so don't cast between the
''' two.
''' </summary>
Public Enum LEAPExcelWorkbookLockTypes
    None
    LockedForEditing
    ViewDocument
    DeletedDocument
End Enum
End Namespace
