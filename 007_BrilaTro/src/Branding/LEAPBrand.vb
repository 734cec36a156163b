' Supplies the default brand's values through IBrand, and the factory also falls back to it for
' any brand name it does not recognise. The names come from field initialisers. The constructor
' fills in the icon, config file name, banner and Word add-in ids, so they are set before any
' getter can be read. For the icon, a product icon file found on disk wins over the embedded
' resource. The bring-to-front and save-to-matter images have no fields and are read from
' PublicImages instead.
Imports ElriZa.Services.Contracts.Enums
Imports BrilaTro.Images
Namespace Branding
Friend Class LEAPBrand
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
			' Read from the shared PublicImages set on every call. Neither this getter nor the two
			' save-to-matter getters stores anything in the object.
			Return PublicImages.Image_LEAPBringToFront
		End Get
	End Property 

	''' <inheritdoc/>
	Public ReadOnly Property SaveToMatterImageLarge As Bitmap Implements IBrand.SaveToMatterImageLarge
		Get 
			Return PublicImages.Image_SaveToLEAP
		End Get 
	End Property 
	
	''' <inheritdoc/>
	Public ReadOnly Property SaveToMatterImageSmall As Bitmap Implements IBrand.SaveToMatterImageSmall
		Get
			Return PublicImages.Image_SaveToLEAPSmall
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

	Private _Name As String = "Contoso"
	Private _CompanyName As String = "Contoso Corporation"
	Private _ApplicationIcon As Icon
	Private _OnlineEnvironmentConfigFileName As String
	Private _OnlineLauncherBannerLogo As Bitmap
	Private _WordAppId As String
	Private _WordAppReferenceId As String

	Public Sub New()
		' AndAlso short-circuits, so Exists() is only called when ProductIcon is not Nothing. If
		' either check fails, the embedded icon resource is used instead.
		If My.FilePaths.FilePaths.ProductIcon IsNot Nothing AndAlso My.FilePaths.FilePaths.ProductIcon.Exists() Then
			_ApplicationIcon = New Icon(My.FilePaths.FilePaths.ProductIcon.FullName, -1, -1)
		Else
			_ApplicationIcon = My.Resources.Resources.leap_new_icon
		End If
		' A fixed name, unlike the brand whose config file name is built from its own Name
		' property.
		_OnlineEnvironmentConfigFileName = "\Environment.config"
		_OnlineLauncherBannerLogo = My.Resources.Resources.leap_banner_new
		' Uses the Leap365 add-in ids, shared with the Valdalor and conveyancer brands.
		_WordAppId = My.Resources.Resources.WordAppId_Leap365
		_WordAppReferenceId = My.Resources.Resources.WordAppReferenceId_Leap365
	End Sub

	''' <inheritdoc/>
	Public Function GetWebAddress(ByVal countryCode As CountryCode) As String Implements IBrand.GetWebAddress
		' Six countries map to one address each. Any code not listed here returns String.Empty
		' rather than Nothing, so callers should test for an empty string.
		Select Case countryCode
			Case CountryCode.AU
				Return "https://community.practice-au.example/s/"
			Case CountryCode.GB
				Return "https://community.practice-uk.example/s/"
			Case CountryCode.US
				Return "https://community.practice-us.example/s/"
			Case CountryCode.CA
				Return "https://help.practice-ca.example/s/"
			Case CountryCode.NZ
				Return "https://help.practice-nz.example/s/"
			Case CountryCode.IE
				Return "https://community.practice-ie.example/s/"
			Case Else
				Return String.Empty
		End Select
	End Function
End Class
End Namespace
