' Mapping kinds whose values are separate bits from 1 to 32, with None set to 1 rather than 0; the
' Descriptions give their display names.
Imports System.ComponentModel

Public Enum UIMappingTypes
    <Description("None")> None = 1
    <Description("Field")> LEAPJsPath = 2
    <Description("Question")> LEAPAsk = 4
    <Description("Calculation")> LEAPFunction = 8
    <Description("Word App Template")> LEAPTemplateData = 16
    <Description("Matter Table")> LEAPMatterTable = 32
End Enum
