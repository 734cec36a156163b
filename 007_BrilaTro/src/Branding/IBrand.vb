' Branding contract that lets the program take its display names, company name, icon and images,
' online config file name and Word app ids from one object, and look up a web address for each
' CountryCode.
Imports ElriZa.Services.Contracts.Enums

Namespace Branding
Public Interface IBrand
    ReadOnly Property Name As String
    ReadOnly Property CompanyName As String
    ReadOnly Property ApplicationIcon As Icon
    ReadOnly Property BringToFrontImage As Bitmap
    ReadOnly Property SaveToMatterImageLarge As Bitmap
    ReadOnly Property SaveToMatterImageSmall As Bitmap
    ReadOnly Property OnlineEnvironmentConfigFileName As String
    ReadOnly Property OnlineLauncherBannerLogo As Bitmap
    Function GetWebAddress(countryCode As CountryCode) As String
    ReadOnly Property WordAppId As String
    ReadOnly Property WordAppReferenceId As String
End Interface
End Namespace
