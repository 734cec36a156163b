' Reports the state and result of an asynchronous request: request and instance Guids, an integer
' request type and process status, and the result as a JSON string. Every member is optional, so a
' partial reply still deserializes with default values.
Imports System
Imports System.Runtime.Serialization

Namespace BrataNia.Contracts.DataContracts

''' <summary>
''' Represents the async process Response/Result
''' </summary>
<System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"), _
 DataContract(Name:="AsyncResponse", [Namespace]:="http://schemas.datacontract.org/2004/07/BrataNia.Contracts.DataContracts")>  _
Public Class AsyncResponse
    Implements System.Runtime.Serialization.IExtensibleDataObject

    ''' <summary>
    ''' Round-trips elements unknown to this contract instead of dropping them.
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


    Private InstanceIdField As System.Guid

    <DataMember()>  _
	Public Property InstanceId() As System.Guid
		Get
			Return Me.InstanceIdField
		End Get
		Set
			Me.InstanceIdField = value
		End Set
	End Property
	
	
	Private JsonResultField As String

    ''' <summary>
    ''' Stored as raw text; nothing here parses or checks the JSON, so a consumer must handle
    ''' Nothing when the element was absent.
    ''' </summary>
    <DataMember()>  _
	Public Property JsonResult() As String
		Get
			Return Me.JsonResultField
		End Get
		Set
			Me.JsonResultField = value
		End Set
	End Property
	
	
	Private ProcessStatusField As Integer

    ''' <summary>
    ''' A plain Integer, so any value is accepted, and an absent element reads as 0, which cannot be
    ''' told apart from an explicit 0.
    ''' </summary>
    <DataMember()>  _
	Public Property ProcessStatus() As Integer
		Get
			Return Me.ProcessStatusField
		End Get
		Set
			Me.ProcessStatusField = value
		End Set
	End Property
	
	
	Private RequestIdField As System.Guid

    <DataMember()>  _
	Public Property RequestId() As System.Guid
		Get
			Return Me.RequestIdField
		End Get
		Set
			Me.RequestIdField = value
		End Set
	End Property
	
	
	Private RequestTypeField As Integer

    <DataMember()>  _
	Public Property RequestType() As Integer
		Get
			Return Me.RequestTypeField
		End Get
		Set
			Me.RequestTypeField = value
		End Set
	End Property
End Class

End Namespace
