' Office releases valued by their major version numbers, so the values 13 and 1 to 11 match no
' member.
Imports System.ComponentModel

Public Enum MicrosoftOfficeVersions
    Unknown = 0
    <Description("2007")> Office2007 = 12
    <Description("2010")> Office2010 = 14
    <Description("2013")> Office2013 = 15
    <Description("2016")> Office2016 = 16
End Enum
