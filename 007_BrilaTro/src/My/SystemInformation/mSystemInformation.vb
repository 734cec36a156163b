' Reports whether the operating system is 32-bit or 64-bit by reading the OSArchitecture property
' of the WMI Win32_OperatingSystem instances. Every read of OSArchitecture runs a new WMI query
' and disposes of its WMI objects afterwards.
Namespace My.SystemInformation
	Friend Module mSystemInformation
		Private Const WMI_CLASS_WIN32_OPERATINGSYSTEM As String = "Win32_OperatingSystem"

		Public Enum OSArchitectureTypes
			Unknown = -1
			x86 = 0
			x64 = 1
		End Enum

		Private ReadOnly _logger As ElriZa.Services.Logging.ILogger = ElriZa.Services.Logging.LoggerFactory.Create("mSystemInformation")

		Friend ReadOnly Property OSArchitecture As OSArchitectureTypes
			Get
				Dim oManagement = New Management.ManagementClass(WMI_CLASS_WIN32_OPERATINGSYSTEM)
				Dim iSystem As OSArchitectureTypes = OSArchitectureTypes.Unknown
				Dim oInstances As Management.ManagementObjectCollection = Nothing
				Try
					oInstances = oManagement.GetInstances()
					For Each oManagementObject As Management.ManagementObject In oInstances
						' The comparison ignores case because both sides are uppercased. The first
						' instance whose value is "32-bit" or "64-bit" decides the result. Any
						' other text leaves Unknown and moves on to the next instance.
						Select Case oManagementObject.Properties("OSArchitecture").Value.ToString.ToUpper
							Case "32-Bit".ToUpper
								iSystem = OSArchitectureTypes.x86
								Exit For
							Case "64-Bit".ToUpper
								iSystem = OSArchitectureTypes.x64
								Exit For
						End Select
					Next
				Catch ex As Exception
					' A failed query is logged, not thrown, so callers get Unknown unless a match
					' was found first.
					_logger.Error(ex, Nothing)
				Finally
					If oInstances IsNot Nothing Then oInstances.Dispose()
					oManagement.Dispose()
				End Try
				oManagement = Nothing
				Return iSystem
			End Get
		End Property

	End Module
End Namespace
