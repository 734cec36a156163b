' Supplies one brand's fixed values through IBrand: its names, icon, config file name, launcher
' and button images, Word add-in ids and a per-country web address. Every value is set by a field
' initialiser when the object is constructed. Each property getter only returns its field, so the
' values stay the same after that. The three bring-to-front and save-to-matter images are all
' converted from the icon on My.AutomationSettings.
Imports ElriZa.Services.Contracts.Enums
Imports BrilaTro.Branding
Namespace Branding
Friend Class GarsaRiaOnlineBrand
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

	Private _Name As String = "GarsaRia"
	Private _CompanyName As String = "GarsaRia Pty Ltd"
	''' <summary>
	''' Taken straight from embedded resources. Unlike the brands that set their icon in a
	''' constructor, this brand does not look for a product icon file on disk.
	''' </summary>
	Private _ApplicationIcon As Icon = My.Resources.Garsaria_icon
	''' <summary>
	''' Built from Name, which reads _Name. Initialisers run in declaration order, so _Name is
	''' already set and this gives "\GarsaRiaEnvironment.config". Moving the _Name field below this
	''' line would change the result.
	''' </summary>
	Private _OnlineEnvironmentConfigFileName As String = $"\{Name}Environment.config"
	Private _OnlineLauncherBannerLogo As Bitmap = My.Resources.garsaria_banner_logo
	''' <summary>
	''' Each of the three image fields calls Bitmap.FromHicon separately. That gives each field its
	''' own Bitmap object, although all three come from the same icon handle.
	''' </summary>
	Private _BringToFrontImage As Bitmap = Bitmap.FromHicon(My.AutomationSettings.ApplicationIcon.Handle)		
	Private _SaveToMatterImageLarge As Bitmap = Bitmap.FromHicon(My.AutomationSettings.ApplicationIcon.Handle)
	Private _SaveToMatterImageSmall As Bitmap = Bitmap.FromHicon(My.AutomationSettings.ApplicationIcon.Handle)
	''' <summary>
	''' Uses its own GarsaRia add-in ids instead of the shared Leap365 ones.
	''' </summary>
	Private _WordAppId As String = My.Resources.WordAppId_GarsaRia
	Private _WordAppReferenceId As String = My.Resources.WordAppReferenceId_GarsaRia

	''' <inheritdoc/>
	Public Function GetWebAddress(ByVal countryCode As CountryCode) As String Implements IBrand.GetWebAddress
		' Only AU has an address. Any other code, for example GB, falls through to String.Empty,
		' so callers get an empty string and never Nothing.
		Select Case countryCode
			Case CountryCode.AU
				Return "www.brandthree-au.example"
			Case Else
				Return String.Empty
		End Select
	End Function
End Class
End Namespace
