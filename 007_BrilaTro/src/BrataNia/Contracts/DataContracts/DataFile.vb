' Describes a file by its location string, byte length and SyncDataType, as a serializable
' contract. SyncData lists it as a known type, so it can travel where SyncData or Object is
' declared.
Imports System
Imports System.Runtime.Serialization

Namespace BrataNia.Contracts.DataContracts


<System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"), _
 DataContract(Name:="DataFile", [Namespace]:="http://schemas.datacontract.org/2004/07/BrataNia.Contracts.DataContracts")>  _
Public Class DataFile
    Implements System.Runtime.Serialization.IExtensibleDataObject

    Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject

    Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
        Get
            Return Me.extensionDataField
        End Get
        Set(ByVal Value As System.Runtime.Serialization.ExtensionDataObject)
            Me.extensionDataField = Value
        End Set
    End Property


    Private DataTypeField As BrilaTro.BrataNia.jalvario.data.SyncDataType

    ''' <summary>
    ''' Optional, unlike Length and Location: a missing element leaves the type's default value.
    ''' </summary>
    <DataMember()>  _
	Public Property DataType() As BrilaTro.BrataNia.jalvario.data.SyncDataType
		Get
			Return Me.DataTypeField
		End Get
		Set
			Me.DataTypeField = value
		End Set
	End Property
	
	
	Private LengthField As Long

    ''' <summary>
    ''' Required: deserialization fails if Length is missing, though 0 or a negative number passes
    ''' unchecked.
    ''' </summary>
    <DataMember(IsRequired:=true)>  _
	Public Property Length() As Long
		Get
			Return Me.LengthField
		End Get
		Set
			Me.LengthField = value
		End Set
	End Property
	
	
	Private LocationField As String

    ''' <summary>
    ''' Required, but the string is passed through as is, with no path or format check.
    ''' </summary>
    <DataMember(IsRequired:=true)>  _
	Public Property Location() As String
		Get
			Return Me.LocationField
		End Get
		Set
			Me.LocationField = value
		End Set
	End Property
End Class

End Namespace
