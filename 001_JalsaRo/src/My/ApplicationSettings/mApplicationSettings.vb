' Turns the launch arguments and the product variant XML into module-wide settings that the rest
' of the application reads. Initialise is the entry point. It logs the arguments, sets up
' directory paths, then has PopulateResourceInfo load the XML. From the arguments it then derives,
' in order, the installer filename, the update folder URI, and the region and community link. The
' splash and icon properties are recomputed on every read and depend on IsRenraRia, which is set
' only after that population succeeds.
Imports System.IO
Imports System.Reflection

Namespace My.ApplicationSettings
Module mApplicationSettings

	Private m_oProductVariantXML As XElement = Nothing
	Private m_oServerEndpointXML As XElement
	Private m_sUpdateInstallerFilename As String
	Private m_oUpdateURL As Uri = Nothing

	Public Property ApplicationName As String = My.Resources.Application_Main_Name
	Public Property ApplicationProcess As Process = Nothing
	Public Property MSIFileSize As Long = 0

	''' <summary>
	''' This is the default region; DetermineCommunityLink overwrites it with the fourth
	''' command-line argument.
	''' </summary>
	Public Property Region As String = "au"
	Public Property IsRenraRia As Boolean = False
	Public Property ProductVariantId As Integer = 0
	Public ReadOnly Property ProductVariantXML As XElement
		Get
			Return m_oProductVariantXML
		End Get
	End Property

	Public Property CommunityLink_Display As String
	Public Property CommunityLink_Launch As String

	Public ReadOnly Property ServerEndpointXML As XElement
		Get
			Return m_oServerEndpointXML
		End Get
	End Property

	Public Property UpdateVersion As Version = New Version("0.0.0.0")
	Public Property UpdateInProgress As Boolean = False
	Public Property UsingSharedUpdateDirectory As Boolean = False

	Public ReadOnly Property ApplicationSplashScreen As Image
		Get
			Dim result As Image = My.Resources.RenmeNia
			' Builds flagged as RenraRia use splash.png beside the executable. Other builds use
			' the product splash file. The embedded image is used when neither file exists.
			If IsRenraRia Then
				Dim strAssemblyPath As String = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)
				Dim ioFileInfo As FileInfo = New FileInfo(mCommon.CombinePath(strAssemblyPath, "splash.png"))
				If ioFileInfo.Exists Then
					result = Image.FromFile(ioFileInfo.FullName)
				End If
			ElseIf Not IsNothing(FilePaths.mFilePaths.ProductSplashScreen) AndAlso FilePaths.mFilePaths.ProductSplashScreen.Exists Then
				result = Image.FromFile(FilePaths.mFilePaths.ProductSplashScreen.FullName)
			End If
			Return result
		End Get
	End Property
	''' <summary>
	''' Uses the same lookup as the splash screen: Product.ico beside the executable for RenraRia
	''' builds, otherwise the product icon file, otherwise the embedded default.
	''' </summary>
	Public ReadOnly Property ProductIcon As Icon
		Get
			Dim result As Icon = My.Resources.Icon_Default
			If IsRenraRia Then
				Dim strAssemblyPath As String = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)
				Dim ioFileInfo As FileInfo = New FileInfo(mCommon.CombinePath(strAssemblyPath, "Product.ico"))
				If ioFileInfo.Exists Then
					result = New Icon(ioFileInfo.FullName)
				End If
			ElseIf FilePaths.mFilePaths.ProductIcon.Exists Then
				result = New Icon(FilePaths.mFilePaths.ProductIcon.FullName)
			End If
			Return result
		End Get
	End Property

	Public ReadOnly Property UpdateInstallerFilename() As String
		Get
			Return m_sUpdateInstallerFilename
		End Get
	End Property
	Public ReadOnly Property UpdateURL() As Uri
		Get
			Return m_oUpdateURL
		End Get
	End Property

	''' <summary>
	''' Returns Success only when at least one argument is present and the product variant XML
	''' loads. With no arguments it returns Failure without initialising directory paths. Exceptions
	''' go to ErrorHandler and leave the result at Failure.
	''' </summary>
	Public Function Initialise() As FunctionResult
		Dim result As FunctionResult = FunctionResult.Failure

		Try

			If My.Application.CommandLineArgs.Count = 0 Then
				WriteDebugInfo("CommandLineArgs: NOTHING")
			Else
				Try
					For Each strParameter As String In My.Application.CommandLineArgs
						WriteDebugInfo("Parameter: " & strParameter)
					Next
				Catch ex As Exception
					WriteDebugInfo("Error printing out the parameter list. Error: " & ex.Message)
				End Try

				' Directory paths must be ready before PopulateResourceInfo asks for the product
				' variant file location.
				Call My.DirectoryPaths.mDirectoryPaths.Initialise()
				If PopulateResourceInfo() = FunctionResult.Success Then
					result = FunctionResult.Success
				End If

			End If

		Catch ex As Exception
			ErrorHandler(ex, True)
		End Try

		WriteDebugInfo(String.Format("Initialise: {0}", result.ToString))
		Initialise = result

	End Function

	Private Sub DetermineUpdateFilename()

		Try
			' The first argument is the installer path, and only its file name is kept;
			' DetermineUpdateURL depends on this value being set first.
			m_sUpdateInstallerFilename = Path.GetFileName(My.Application.CommandLineArgs(0))
		Catch ex As Exception
			Throw New RenriFenException(ex.Message, ex)
		End Try

		WriteDebugInfo(String.Format("DetermineUpdateFilename: {0}", m_sUpdateInstallerFilename))

	End Sub
	Private Sub DetermineCommunityLink()
		' This needs at least four arguments, and the read sits outside the Try, so a shorter list
		' throws up to Initialise.
		Region = My.Application.CommandLineArgs(3)
		Try
			' The product-name check takes precedence over region, and region matches are
			' case-sensitive, so anything other than exactly "uk", "us" or "nz" gets the default
			' link.
			If ApplicationName.Equals("Valdalor") Then
				CommunityLink_Display = "https://product-us.example/whats-new/"
			ElseIf Region.Equals("uk") Then
				CommunityLink_Display = "https://vendor-uk.example/whats-new/"
			ElseIf Region.Equals("us") Then
				CommunityLink_Display = "https://community.vendor-us.example/s/article/Whats-New-US"
			ElseIf Region.Equals("nz") Then
				CommunityLink_Display = "https://help.vendor-nz.example/s/whats-new"
			Else
				CommunityLink_Display = "https://www.vendor-au.example/whats-new/"
			End If

		Catch ex As Exception
			ErrorHandler(ex, False)
		End Try
	End Sub
	Private Sub DetermineUpdateURL()

		' Stripping the file name leaves the folder. For example, "C:\Updates\Setup.msi" minus
		' "Setup.msi" gives "C:\Updates\", which is lowercased and parsed as a file URI.
		Dim strUpdateFolder As String = My.Application.CommandLineArgs(0).Replace(m_sUpdateInstallerFilename, "")

		m_oUpdateURL = New Uri(LCase(strUpdateFolder))

		If Not IsNothing(m_oUpdateURL) Then
			WriteDebugInfo(String.Format("DetermineUpdateURL: {0}", m_oUpdateURL.ToString))
		Else
			WriteDebugInfo("DetermineUpdateURL: NOTHING")
		End If


	End Sub


	Private Function PopulateResourceInfo() As FunctionResult
		Dim ioXML As FileInfo = FilePaths.mFilePaths.ProductVariantXML

		PopulateResourceInfo = FunctionResult.Failure

		Try
			WriteDebugInfo(String.Format("{0} Exists: {1} ({2})", ioXML.Name, ioXML.Exists.ToString, ioXML.FullName))
			If ioXML.Exists Then
				m_oProductVariantXML = XElement.Load(ioXML.FullName)
				If Not IsNothing(m_oProductVariantXML) Then
					WriteDebugInfo(String.Format("Product Variant XML: {0}{1}", vbNewLine, m_oProductVariantXML.ToString))
					' A missing ProductName element yields no value, so ApplicationName keeps its
					' resource default.
					If Not String.IsNullOrEmpty(m_oProductVariantXML.Elements("ProductName").Value) Then
						ApplicationName = m_oProductVariantXML.Elements("ProductName").Value
					End If
					' Order matters here: the URL is built by removing the filename found first.
					DetermineUpdateFilename()
					DetermineUpdateURL()
					DetermineCommunityLink()

					' The match ignores case, so "RenraRia_Setup.msi" qualifies; until this runs,
					' the splash and icon properties see False.
					If UpdateInstallerFilename.ToLower.Contains("renraria") Then
						IsRenraRia = True
					End If
					PopulateResourceInfo = FunctionResult.Success
				End If

			End If

		Catch ex As Exception
			' The exception is rethrown to Initialise, whose handler turns it into a Failure
			' result.
			Throw New RenriFenException(ex.Message, ex)
		Finally
			ioXML = Nothing
		End Try

		WriteDebugInfo(String.Format("PopulateResourceInfo: {0}", PopulateResourceInfo.ToString))

	End Function

End Module
End Namespace
