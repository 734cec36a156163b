''' <summary>
''' Icon sizes: LargeIcons is 0 and the default, SmallIcons is 1.
''' </summary>
Friend Enum ReturnIconSize
    LargeIcons = 0
    SmallIcons = 1
End Enum
