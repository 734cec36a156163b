' Holds the current user's country, instance, identity and server in module-level properties. It
' also reads the instance GUID from the user XML and builds the user's server name as a lowercase
' string.
Namespace My.UserInformation

	Friend Module UserInformation
		Private ReadOnly _logger As ElriZa.Services.Logging.ILogger = ElriZa.Services.Logging.LoggerFactory.Create("UserInformation")
		Public Property CountryCode As ElriZa.Services.Contracts.Enums.CountryCode
		Public Property InstanceGUID As System.Guid
		Public Property UserGUID As System.Guid
		Public Property Username As String
		Public Property UserServer As LeapServer

		''' <summary>
		''' Returns Guid.Empty when no user XML is found. If that XML has no usable InstanceGUID,
		''' the Guid constructor throws, and the error is logged and then rethrown wrapped.
		''' </summary>
		Public Function ReturnInstanceFromUserXML() As Guid
			Dim oReturn As System.Guid = Guid.Empty
			Dim oUserXML As XElement = Nothing

			Try
				oUserXML = BrilaTro.Tools.XML.XML.ReturnUserXML(BrilaTro.Tools.XML.XML.GetUserListXml())
				If Not IsNothing(oUserXML) Then
					oReturn = New Guid(oUserXML.<InstanceGUID>.Value)
				End If
			Catch ex As Exception
				_logger.Error(ex, Nothing)
				Throw New BrilaTroException(ex.Message, ex)
			Finally
				oUserXML = Nothing
			End Try
			Return oReturn
		End Function

		''' <summary>
		''' Canada maps to one of two fixed names: CA with AWSTest gives "caalpha", and CA with any
		''' other server gives the CAServer name lowercased. Other countries use the UserServer
		''' member name, lowercased.
		''' </summary>
		Public Function GetUserServerString() As String
			Dim sServer As String = String.Empty
			If CountryCode = CountryCode.CA Then
				If UserServer = LeapServer.AWSTest Then
					sServer = CountryCode.CAAlpha.ToString()
				Else
					sServer = CountryCode.CAServer.ToString()
				End If
			Else
				sServer = UserServer.ToString()
			End If
			sServer = sServer.ToLower
			Return sServer
		End Function

	End Module

End Namespace
