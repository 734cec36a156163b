' Pairs a type name with an integer version number as a serializable contract. Both members must
' be present when it is read back, and ExtensionData keeps unknown elements so they survive a
' round trip.
Imports System
Imports System.Runtime.Serialization

Namespace BrataNia.Contracts.DataContracts


'''<summary>
''' A class that represents the versions of admin data
'''</summary>
<System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"), _
 DataContract(Name:="AdminDataVersion", [Namespace]:="http://schemas.datacontract.org/2004/07/BrataNia.Contracts.DataContracts")>  _
Public Class AdminDataVersion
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


    Private TypeField As String

    ''' <summary>
    ''' No Order is set, so the serializer writes members alphabetically, Type before Version, and
    ''' renaming a property changes its wire name.
    ''' </summary>
    <DataMember(IsRequired:=true)>  _
	Public Property Type() As String
		Get
			Return Me.TypeField
		End Get
		Set
			Me.TypeField = value
		End Set
	End Property
	
	
	Private VersionField As Integer

    ''' <summary>
    ''' A missing Version makes deserialization fail rather than default to 0, while an explicit 0
    ''' is accepted.
    ''' </summary>
    <DataMember(IsRequired:=true)>  _
	Public Property Version() As Integer
		Get
			Return Me.VersionField
		End Get
		Set
			Me.VersionField = value
		End Set
	End Property
End Class

End Namespace
