' Server environments, each one except Unknown carrying a Description with its display name.
' Values are implicit and start at 0 with Unknown, so inserting a member before the end renumbers
' all later ones, which matters if these numbers are saved anywhere.
Imports System.ComponentModel

Public Enum LeapServer
    Unknown
    <Description("US AWS Live")> USAWSLive
    <Description("US AWS Test")> USAWSTest
    <Description("UK AWS Live")> UKAWSLive
    <Description("UK AWS Test")> UKAWSTest
    <Description("Development")> Development
    <Description("Development Test")> DevelopmentTest
    <Description("AWS Test")> AWSTest
    <Description("AWS RenraRia Test")> AWSRenraRiaTest
    <Description("AWS LiveB")> AWSLiveB
    <Description("Live")> Live
    <Description("Canada Test")> CanadaTest
    <Description("GarsaRia Test")> GarsaRiaTest
    <Description("GarsaRia Live")> GarsaRiaLive
    <Description("Canada Live")> CanadaLive
    <Description("NZ Test")> NZTest
    <Description("NZ Live")> NZLive
End Enum
