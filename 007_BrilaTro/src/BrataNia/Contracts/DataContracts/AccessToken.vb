' Carries a login identity (user, firm and instance Guids) with the client's AppVersion and
' optional XML meta information, as a serializable contract. Each member is a plain field-backed
' property, so the type holds no logic or validation. Which members must be present is enforced
' only by the serializer's IsRequired flags.
Imports System
Imports System.Runtime.Serialization

Namespace BrataNia.Contracts.DataContracts

''' <summary>
''' An access token contains the information about the current user's login (UserId + FirmId)
''' together with meta information such as AppVersion.
''' </summary>
<System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"), _
 DataContract(Name:="AccessToken", [Namespace]:="http://schemas.datacontract.org/2004/07/BrataNia.Contracts.DataContracts")>  _
Public Class AccessToken
    Implements System.Runtime.Serialization.IExtensibleDataObject

    ''' <summary>
    ''' Holds elements the serializer did not recognise, so a token received from a newer contract
    ''' is sent on with them intact.
    ''' </summary>
    Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject

    Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
        Get
            Return Me.extensionDataField
        End Get
        Set(ByVal Value As System.Runtime.Serialization.ExtensionDataObject)
            Me.extensionDataField = Value
        End Set
    End Property


    Private AppVersionField As String

    ''' <summary>
    ''' Required only means the element must appear when the token is read, so Nothing or an empty
    ''' string still passes.
    ''' </summary>
    <DataMember(IsRequired:=true)>  _
	Public Property AppVersion() As String
		Get
			Return Me.AppVersionField
		End Get
		Set
			Me.AppVersionField = value
		End Set
	End Property
	
	
	Private FirmIdField As System.Guid

    <DataMember(IsRequired:=true)>  _
	Public Property FirmId() As System.Guid
		Get
			Return Me.FirmIdField
		End Get
		Set
			Me.FirmIdField = value
		End Set
	End Property
	
	
	Private InstanceIdField As System.Guid

    ''' <summary>
    ''' Guid.Empty still satisfies IsRequired, because only the element's presence is checked.
    ''' </summary>
    <DataMember(IsRequired:=true)>  _
	Public Property InstanceId() As System.Guid
		Get
			Return Me.InstanceIdField
		End Get
		Set
			Me.InstanceIdField = value
		End Set
	End Property
	
	
	Private MetaInfoXmlField As String

    ''' <summary>
    ''' Optional: if the element is missing, MetaInfoXml stays Nothing, and the string is not parsed
    ''' here.
    ''' </summary>
    <DataMember()>  _
	Public Property MetaInfoXml() As String
		Get
			Return Me.MetaInfoXmlField
		End Get
		Set
			Me.MetaInfoXmlField = value
		End Set
	End Property
	
	
	Private UserIdField As System.Guid

    <DataMember(IsRequired:=true)>  _
	Public Property UserId() As System.Guid
		Get
			Return Me.UserIdField
		End Get
		Set
			Me.UserIdField = value
		End Set
	End Property
End Class
End Namespace
