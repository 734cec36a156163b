' Supplies another brand's values through IBrand. The name and company name are field
' initialisers, while the constructor sets the icon, the bring-to-front image and the Word add-in
' ids. The Word ids reuse the same resources as the default brand. The large and small
' save-to-matter getters both return the same PublicImages bitmap, so the two are identical.
Imports ElriZa.Services.Contracts.Enums
Imports BrilaTro.Images
Namespace Branding
Public Class ValdalorBrand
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
	Public ReadOnly Property BringToFrontImage As Bitmap Implements IBrand.BringToFrontImage
		Get
			Return _BringToFrontImage
		End Get
	End Property 
	
	''' <inheritdoc/>
	Public ReadOnly Property SaveToMatterImageLarge As Bitmap Implements IBrand.SaveToMatterImageLarge
		Get 
			Return PublicImages.Image_SaveToValdalor
		End Get 
	End Property 
	
	''' <inheritdoc/>
	Public ReadOnly Property SaveToMatterImageSmall As Bitmap Implements IBrand.SaveToMatterImageSmall
		Get
			Return PublicImages.Image_SaveToValdalor
		End Get 
	End Property 

	''' <inheritdoc/>	
	Public ReadOnly Property OnlineEnvironmentConfigFileName As String Implements IBrand.OnlineEnvironmentConfigFileName
		Get 
			Throw New NotImplementedException()
		End Get
	End Property 
	
	''' <inheritdoc/>
	Public ReadOnly Property OnlineLauncherBannerLogo As Bitmap Implements IBrand.OnlineLauncherBannerLogo
		Get 
			Throw New NotImplementedException()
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

	Private _Name As String = "Valdalor"
	Private _CompanyName As String = "Valdalor, Inc"
	Private _ApplicationIcon As Icon
	Private _BringToFrontImage As Bitmap
	Private _WordAppId As String
	Private _WordAppReferenceId As String 

	Public Sub New()
		' Because of AndAlso, Exists() runs only when ProductIcon is set. Otherwise the embedded
		' icon resource is used.
		If My.FilePaths.FilePaths.ProductIcon IsNot Nothing AndAlso My.FilePaths.FilePaths.ProductIcon.Exists() Then
			_ApplicationIcon = New Icon(My.FilePaths.FilePaths.ProductIcon.FullName, -1, -1)
		Else
			_ApplicationIcon = My.Resources.Resources.Valdalor_icon
		End If
		' Reads the ApplicationIcon property, which returns _ApplicationIcon, so this line must
		' stay after the icon is assigned above. If it were moved earlier, .Handle would be read
		' on Nothing and throw a NullReferenceException.
		_BringToFrontImage = Bitmap.FromHicon(ApplicationIcon.Handle)
		_WordAppId = My.Resources.Resources.WordAppId_Leap365
		_WordAppReferenceId = My.Resources.Resources.WordAppReferenceId_Leap365
	End Sub

	''' <inheritdoc/>
	Public Function GetWebAddress(ByVal countryCode As CountryCode) As String Implements IBrand.GetWebAddress
		' Only US has an address. Every other code, such as AU, returns String.Empty.
		Select Case countryCode
			Case CountryCode.US
				Return "www.brandtwo-usa.example"
			Case Else
				Return String.Empty
		End Select
	End Function
End Class
End Namespace
