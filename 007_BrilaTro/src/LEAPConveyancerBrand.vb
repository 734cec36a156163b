' Supplies a conveyancing brand's values through IBrand and follows the same constructor pattern
' as the default brand. The names come from field initialisers. The constructor then picks an
' icon, taking a product icon file on disk if present and otherwise an embedded resource, and
' fills in the config name, banner, images and Word add-in ids. The config file name and banner
' match the default brand's. Both save-to-matter images are the same resource, and the
' bring-to-front image is derived from the chosen icon.
Imports ElriZa.Services.Contracts.Enums
Imports BrilaTro.Branding
Public Class LEAPConveyancerBrand
	Implements IBrand 

	''' <inheritdoc/>
	Public ReadOnly Property Name As String Implements IBrand.Name
		Get 
			Return _Name
		End Get
	End Property 
	
	''' <inheritdoc/>
	Public ReadOnly Property CompanyName As String Implements IBrand.CompanyName
		Get 
			Return _CompanyName
		End Get
	End Property 
	
	''' <inheritdoc/>
	Public ReadOnly Property ApplicationIcon As Icon Implements IBrand.ApplicationIcon
		Get 
			Return _ApplicationIcon
		End Get
	End Property 
	
	''' <inheritdoc/>	
	Public ReadOnly Property OnlineEnvironmentConfigFileName As String Implements IBrand.OnlineEnvironmentConfigFileName
		Get 
			Return _OnlineEnvironmentConfigFileName
		End Get
	End Property 
	
	''' <inheritdoc/>
	Public ReadOnly Property OnlineLauncherBannerLogo As Bitmap Implements IBrand.OnlineLauncherBannerLogo
		Get 
			Return _OnlineLauncherBannerLogo
		End Get
	End Property 
	
	''' <inheritdoc/>
	Public ReadOnly Property BringToFrontImage As Bitmap Implements IBrand.BringToFrontImage
		Get
			Return _BringToFrontImage
		End Get
	End Property 
	
	''' <inheritdoc/>
	Public ReadOnly Property SaveToMatterImageLarge As Bitmap Implements IBrand.SaveToMatterImageLarge
		Get 
			Return _SaveToMatterImageLarge
		End Get 
	End Property 
	
	''' <inheritdoc/>
	Public ReadOnly Property SaveToMatterImageSmall As Bitmap Implements IBrand.SaveToMatterImageSmall
		Get
			Return _SaveToMatterImageSmall
		End Get 
	End Property 
	
	''' <inheritdoc/>
	Public ReadOnly Property WordAppId As String Implements IBrand.WordAppId
		Get
			Return _WordAppId
		End Get
	End Property 
	
	''' <inheritdoc/>
	Public ReadOnly Property WordAppReferenceId As String Implements IBrand.WordAppReferenceId
		get 
			Return _WordAppReferenceId
		End Get
	End Property 

	Private _Name As String = "Contoso Conveyancer"
	Private _CompanyName As String = "Contoso Corporation"
	Private _ApplicationIcon As Icon
	Private _OnlineEnvironmentConfigFileName As String
	Private _OnlineLauncherBannerLogo As Bitmap
	Private _BringToFrontImage As Bitmap
	Private _SaveToMatterImageLarge As Bitmap 
	Private _SaveToMatterImageSmall As Bitmap
	Private _WordAppId As String
	Private _WordAppReferenceId As String

	Public Sub New()
		' AndAlso keeps Exists() from being called when ProductIcon is Nothing. When no file is
		' present, the embedded conveyancer icon is used.
		If My.FilePaths.FilePaths.ProductIcon IsNot Nothing AndAlso My.FilePaths.FilePaths.ProductIcon.Exists() Then
			_ApplicationIcon = New Icon(My.FilePaths.FilePaths.ProductIcon.FullName, -1, -1)
		Else
			_ApplicationIcon = My.Resources.Resources.Conveyancer_icon
		End If
		_OnlineEnvironmentConfigFileName = "\Environment.config"
		_OnlineLauncherBannerLogo = My.Resources.Resources.leap_banner_new
		' The large and small save-to-matter images are set from the same resource, so both
		' properties return the same bitmap.
		_SaveToMatterImageLarge = My.Resources.Resources.save_to_conveyancer
		_SaveToMatterImageSmall = My.Resources.Resources.save_to_conveyancer
		' Goes through the ApplicationIcon property, so the icon must already be assigned. Placed
		' before that, .Handle would be read on Nothing and throw a NullReferenceException.
		_BringToFrontImage = Bitmap.FromHicon(ApplicationIcon.Handle)
		_WordAppId = My.Resources.Resources.WordAppId_Leap365
		_WordAppReferenceId = My.Resources.Resources.WordAppReferenceId_Leap365
	End Sub

	''' <inheritdoc/>
	Public Function GetWebAddress(ByVal countryCode As CountryCode) As String Implements IBrand.GetWebAddress
		' Only AU yields an address. Other codes, such as US, return String.Empty.
		Select Case countryCode
			Case CountryCode.AU
				Return "www.propertybrand-au.example"
			Case Else
				Return String.Empty
		End Select
	End Function
End Class
