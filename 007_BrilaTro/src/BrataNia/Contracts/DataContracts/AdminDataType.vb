' Defines the administration data categories exchanged through WCF data contracts, as an
' Integer-backed enumeration with no logic. The DataContract attribute fixes the contract name and
' XML namespace that both ends must share. The EnumMember attribute on each member lets the data
' contract serializer write that value.
Namespace BrataNia.Contracts.DataContracts

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"), _
     System.Runtime.Serialization.DataContractAttribute(Name:="AdminDataType", [Namespace]:="http://schemas.datacontract.org/2004/07/BrataNia.Contracts.DataContracts")> _
    Public Enum AdminDataType As Integer

        ''' <summary>
        ''' Undefined is 0, the default of any unassigned field of this type, so a category that was
        ''' never set arrives as Undefined.
        ''' </summary>
        <System.Runtime.Serialization.EnumMemberAttribute()> _
        Undefined = 0

        <System.Runtime.Serialization.EnumMemberAttribute()> _
        Commentaries = 1

        <System.Runtime.Serialization.EnumMemberAttribute()> _
        Containers = 2

        <System.Runtime.Serialization.EnumMemberAttribute()> _
        CriticalDateSchemes = 3

        <System.Runtime.Serialization.EnumMemberAttribute()> _
        Providers = 4

        <System.Runtime.Serialization.EnumMemberAttribute()> _
        Precedents = 5

        <System.Runtime.Serialization.EnumMemberAttribute()> _
        FieldTranslations = 6

        <System.Runtime.Serialization.EnumMemberAttribute()> _
        Substitutions = 7

        <System.Runtime.Serialization.EnumMemberAttribute()> _
        Tables = 8

        <System.Runtime.Serialization.EnumMemberAttribute()> _
        SmokeballList = 9

        ''' <summary>
        ''' The data contract serializer writes enum members by name rather than number, so renaming
        ''' one, even Containers2 with its value 10 kept, changes the wire form. Any member added
        ''' later needs its own EnumMember attribute.
        ''' </summary>
        <System.Runtime.Serialization.EnumMemberAttribute()> _
        Containers2 = 10

        <System.Runtime.Serialization.EnumMemberAttribute()> _
        TableLayouts = 11

        <System.Runtime.Serialization.EnumMemberAttribute()> _
        SearchDefaultLocation = 12

        <System.Runtime.Serialization.EnumMemberAttribute()> _
        SearchMapping = 13

        <System.Runtime.Serialization.EnumMemberAttribute()> _
        InfoList = 14

        <System.Runtime.Serialization.EnumMemberAttribute()> _
        Lists = 15

        <System.Runtime.Serialization.EnumMemberAttribute()> _
        SearchMenu = 16

        <System.Runtime.Serialization.EnumMemberAttribute()> _
        WordBill = 17

        <System.Runtime.Serialization.EnumMemberAttribute()> _
        UpdatedMatterTypes = 18

        <System.Runtime.Serialization.EnumMemberAttribute()> _
        MatterCategories = 19

        <System.Runtime.Serialization.EnumMemberAttribute()> _
        BLFLMapping = 20
    End Enum

End Namespace
