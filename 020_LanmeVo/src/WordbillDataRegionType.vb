''' <summary>
''' Region kinds inside a Wordbill document; Unkown is the zero default value.
''' </summary>
Friend Enum WordbillDataRegionType
    Unkown
    InvoiceDisplayItems
    FeeSummary
    SectionSummary
End Enum
