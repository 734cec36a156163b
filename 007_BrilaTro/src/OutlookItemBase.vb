''' <summary>
''' Contracts for Outlook item wrappers: one exposes a property accessor and a validity flag, one
''' answers three yes/no diary and precedent checks, and one carries matter and contact data.
''' </summary>
Public Interface IOutlookItem
    Function GetPropertyAccessor() As LEAPMAPIPropertyAccessor
    Property IsValidItem() As Boolean

End Interface

Public Interface ISuperDiaryChecker
    Function IsSuperDiary() As Boolean
    Function IsPrecedentAttached() As Boolean
    Function IsSuperDiaryTask() As Boolean
End Interface

''' <summary>
''' None is 0, so an unset ItemCreateType reads as None.
''' </summary>
Public Enum ItemCreateType
    None
    SuperDiary
    Legacy
End Enum

Public Interface IMatterContactsOutlookItem
    Property Source() As LEAPSource
    Property LEAPContacts() As LEAPAddressBook
    ReadOnly Property IsMatterBased() As Boolean
    Property MatterFileNumber() As String
    Property MatterGUID() As Guid
End Interface
