' Base contract for sync transfers, holding an Id of any type and a SyncDataType tag. Its
' KnownType list tells the serializer which concrete types may appear where SyncData or Object is
' declared. That matters because Id is typed Object, so its runtime type must be one the
' serializer can resolve.
Imports System
Imports System.Runtime.Serialization

Imports BrilaTro.BrataNia.Contracts.DataContracts

Namespace BrataNia.jalvario.data

''' <summary>
''' Base class for all sync data transfers.
''' </summary>
<System.Diagnostics.DebuggerStepThroughAttribute()>  _
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0")>  _
<DataContract(Name:="SyncData", [Namespace]:="http://bratania.example/data")>  _
<KnownType(GetType(JsonSyncData))>  _
<KnownType(GetType(FileSyncData))>  _
<KnownType(GetType(XmlSyncData))>  _
<KnownType(GetType(AccessToken))>  _
<KnownType(GetType(AdminDataType))>  _
<KnownType(GetType(AdminDataVersionList))>  _
<KnownType(GetType(AdminDataVersion))>  _
<KnownType(GetType(DataFileList))>  _
<KnownType(GetType(DataFile))>  _
<KnownType(GetType(AsyncResponse))>  _
<KnownType(GetType(Object()))>  _
<KnownType(GetType(SyncDataType))>  _
Public Class SyncData
    Implements System.Runtime.Serialization.IExtensibleDataObject

    ''' <summary>
    ''' Keeps unrecognised elements so a SyncData read from a newer sender is written back with
    ''' them.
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


    ''' <summary>
    ''' Typed Object, so an Id whose runtime type is neither a primitive nor one of the listed known
    ''' types makes serialization fail; Object() is listed, so an array of such values is allowed.
    ''' </summary>
    Private IdField As Object

    ''' <summary>
    ''' An Id is required for all data sync.
    ''' </summary>
    <DataMember(IsRequired:=True)>  _
    Public Property Id() As Object
        Get
            Return Me.IdField
        End Get
        Set
            Me.IdField = value
        End Set
    End Property


    ''' <summary>
    ''' Required like Id, but only stored: nothing here checks that the tag matches the subclass
    ''' actually sent.
    ''' </summary>
    Private TypeField As SyncDataType

    ''' <summary>
    '''  The type of sync data transferred for each call.
    ''' </summary>
    <DataMember(IsRequired:=True)>  _
    Public Property Type() As SyncDataType
        Get
            Return Me.TypeField
        End Get
        Set
            Me.TypeField = value
        End Set
    End Property
End Class

End Namespace
