''' <summary>
''' LEAP_WORD_CUSTOMXMLPART must keep the same value as the namespace literal tested in
''' GetLEAPWordCustomPart. Changing only one breaks the part lookup.
''' </summary>
Module mDeclaration

    ' public constants
    Friend Const FEE_SUMMARY As String = "Fee Summary"
    Friend Const FIELD_PREFIX As String = "LOWBF_"
    Friend Const TABLE_ID_PREFIX As String = "LOWBT_"

    Friend Const VARIABLE_NAME_LEAP_DOCUMENT_GUID As String = "LEAPUniqueCode"
    Friend Const BOOKMARK_NAME_WORDBILL_DATA As String = "LEAPWordbillData"
    Friend Const BOOKMARK_NAME_FEE_SUMMARY As String = "LEAPWordbillFeeSummary"
    Friend Const BOOKMARK_NAME_SECTION_SUMMARY As String = "LEAPWordbillSectionSummary"
    Friend Const SECTION_SUMMARY As String = "Section Summary"

    ''' <summary>
    ''' Allows LEAPWordbill to identify a table is a LEAPWordbill table or not.
    ''' </summary>
    ''' <remarks></remarks>
    Friend Const LEAP_TABLE_STYLE As String = "LEAPWordbill Table Style"

    ''' <summary>
    ''' Namespace used by the LEAPWordCustomPart-UUID.xml
    ''' </summary>
    ''' <remarks>
    ''' Important:
    ''' This code is shared with LEAPWord. It must be exactly the same there and in LEAPWordbill.
    ''' </remarks>
    Friend Const LEAP_WORD_CUSTOMXMLPART As String = "http://LEAPWordCustomPart.com"

End Module
