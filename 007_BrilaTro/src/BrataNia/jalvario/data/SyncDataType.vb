Namespace BrataNia.jalvario.data

    ''' <summary>
    ''' Data contract shared with the sync service. DataContractSerializer writes each member's
    ''' name, not its number, so names must match the service spelling exactly, including case. A
    ''' value received or sent without a matching member here fails serialization. A member added on
    ''' the service must therefore be added here before this client can read it. Name and Namespace
    ''' must also stay identical to the service's contract.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"), _
     System.Runtime.Serialization.DataContractAttribute(Name:="SyncDataType", [Namespace]:="http://services.example/data")> _
    Public Enum SyncDataType As Integer

        ''' <summary>
        ''' Unknown = 0 is what an uninitialised value holds, so a value that was never set reads as
        ''' Unknown.
        ''' </summary>
        <System.Runtime.Serialization.EnumMemberAttribute()> _
        Unknown = 0

        ''' <summary>
        ''' With no Value set on EnumMemberAttribute, the serialized text is the member name. So
        ''' Matter travels as "Matter", while CInt(SyncDataType.Matter) gives 1 only inside this
        ''' process.
        ''' </summary>
        <System.Runtime.Serialization.EnumMemberAttribute()> _
        Matter = 1

        ''' <summary>
        ''' Each member carries its own EnumMemberAttribute. In a DataContract enum, a member
        ''' without it has no wire form, so a member added without the attribute still compiles but
        ''' cannot be sent or read.
        ''' </summary>
        <System.Runtime.Serialization.EnumMemberAttribute()> _
        MatterPackage = 2

        <System.Runtime.Serialization.EnumMemberAttribute()> _
        Card = 3

        <System.Runtime.Serialization.EnumMemberAttribute()> _
        CardPackage = 4

        ''' <summary>
        ''' Person = 5 and PersonPackage = 6 are unrelated values to the serializer. Each has its
        ''' own wire text, and neither is matched by prefix.
        ''' </summary>
        <System.Runtime.Serialization.EnumMemberAttribute()> _
        Person = 5

        <System.Runtime.Serialization.EnumMemberAttribute()> _
        PersonPackage = 6

        <System.Runtime.Serialization.EnumMemberAttribute()> _
        Document = 7

        <System.Runtime.Serialization.EnumMemberAttribute()> _
        Container = 8

        ''' <summary>
        ''' Container = 8 and Containers = 9 differ only by the trailing s. Code that names one
        ''' where the other was meant still compiles and sends the wrong value.
        ''' </summary>
        <System.Runtime.Serialization.EnumMemberAttribute()> _
        Containers = 9

        <System.Runtime.Serialization.EnumMemberAttribute()> _
        Precedent = 10

        <System.Runtime.Serialization.EnumMemberAttribute()> _
        Table = 11

        <System.Runtime.Serialization.EnumMemberAttribute()> _
        Field = 12

        <System.Runtime.Serialization.EnumMemberAttribute()> _
        Calculation = 13

        <System.Runtime.Serialization.EnumMemberAttribute()> _
        MatterType = 14

        ''' <summary>
        ''' The enum is not marked Flags, so values do not combine. For example, MatterTypes Or
        ''' MatterCategories is 15 Or 16 = 31, which reads back as TableLayoutListUpdate rather than
        ''' as both.
        ''' </summary>
        <System.Runtime.Serialization.EnumMemberAttribute()> _
        MatterTypes = 15

        <System.Runtime.Serialization.EnumMemberAttribute()> _
        MatterCategories = 16

        <System.Runtime.Serialization.EnumMemberAttribute()> _
        PrecedentProfile = 17

        <System.Runtime.Serialization.EnumMemberAttribute()> _
        PrecedentProfiles = 18

        <System.Runtime.Serialization.EnumMemberAttribute()> _
        CustomPrecedent = 19

        <System.Runtime.Serialization.EnumMemberAttribute()> _
        CustomPrecedents = 20

        <System.Runtime.Serialization.EnumMemberAttribute()> _
        CustomPrecedentList = 21

        <System.Runtime.Serialization.EnumMemberAttribute()> _
        Precedents = 22

        <System.Runtime.Serialization.EnumMemberAttribute()> _
        Search = 23

        <System.Runtime.Serialization.EnumMemberAttribute()> _
        Searches = 24

        <System.Runtime.Serialization.EnumMemberAttribute()> _
        DocumentHistory = 25

        ''' <summary>
        ''' Values run from 0 to 65 with no gaps, so [Enum].IsDefined on an Integer returns True
        ''' exactly for 0 through 65.
        ''' </summary>
        <System.Runtime.Serialization.EnumMemberAttribute()> _
        FirmPrecedentVersions = 26

        <System.Runtime.Serialization.EnumMemberAttribute()> _
        ListEntry = 27

        <System.Runtime.Serialization.EnumMemberAttribute()> _
        SuburbsUpdate = 28

        <System.Runtime.Serialization.EnumMemberAttribute()> _
        ListUpdate = 29

        <System.Runtime.Serialization.EnumMemberAttribute()> _
        MatterCategoryUpdate = 30

        <System.Runtime.Serialization.EnumMemberAttribute()> _
        TableLayoutListUpdate = 31

        <System.Runtime.Serialization.EnumMemberAttribute()> _
        MatterTypeUpdate = 32

        <System.Runtime.Serialization.EnumMemberAttribute()> _
        PrecedentListUpdate = 33

        <System.Runtime.Serialization.EnumMemberAttribute()> _
        PrecedentProfileUpdate = 34

        <System.Runtime.Serialization.EnumMemberAttribute()> _
        TableListUpdate = 35

        <System.Runtime.Serialization.EnumMemberAttribute()> _
        SearchMenuUpdate = 36

        <System.Runtime.Serialization.EnumMemberAttribute()> _
        SmokeballUpdate = 37

        <System.Runtime.Serialization.EnumMemberAttribute()> _
        FirmInfoUpdate = 38

        <System.Runtime.Serialization.EnumMemberAttribute()> _
        StaffInfoUpdate = 39

        <System.Runtime.Serialization.EnumMemberAttribute()> _
        SearchMappingUpdate = 40

        <System.Runtime.Serialization.EnumMemberAttribute()> _
        SearchDefaultLocationUpdate = 41

        ''' <summary>
        ''' CType(70, SyncDataType) compiles and runs, yielding a value with no member.
        ''' DataContractSerializer throws when asked to write such a value, so integers read from
        ''' storage need an [Enum].IsDefined check before being sent.
        ''' </summary>
        <System.Runtime.Serialization.EnumMemberAttribute()> _
        AppVersion = 42

        <System.Runtime.Serialization.EnumMemberAttribute()> _
        CustomPrecedentChangeHistory = 43

        <System.Runtime.Serialization.EnumMemberAttribute()> _
        PrecedentChangeHistoryList = 44

        <System.Runtime.Serialization.EnumMemberAttribute()> _
        MatterCardPersonLists = 45

        ''' <summary>
        ''' SyncDataType.BaseData.ToString() returns "BaseData", the same text the serializer
        ''' writes, and [Enum].Parse("BaseData") gives back 46.
        ''' </summary>
        <System.Runtime.Serialization.EnumMemberAttribute()> _
        BaseData = 46

        <System.Runtime.Serialization.EnumMemberAttribute()> _
        SystemData = 47

        <System.Runtime.Serialization.EnumMemberAttribute()> _
        UserData = 48

        <System.Runtime.Serialization.EnumMemberAttribute()> _
        UserDataList = 49

        <System.Runtime.Serialization.EnumMemberAttribute()> _
        AdminData = 50

        <System.Runtime.Serialization.EnumMemberAttribute()> _
        StandardContainers = 51

        <System.Runtime.Serialization.EnumMemberAttribute()> _
        StandardTables = 52

        <System.Runtime.Serialization.EnumMemberAttribute()> _
        Task = 53

        <System.Runtime.Serialization.EnumMemberAttribute()> _
        DefinedTaskList = 54

        ''' <summary>
        ''' Renaming a member such as Timesheet changes its ToString text and its wire text
        ''' together, while its number 55 stays the same. The service would then receive a name it
        ''' has no member for.
        ''' </summary>
        <System.Runtime.Serialization.EnumMemberAttribute()> _
        Timesheet = 55

        <System.Runtime.Serialization.EnumMemberAttribute()> _
        WordTemplate = 56

        <System.Runtime.Serialization.EnumMemberAttribute()> _
        WordTemplateVersionList = 57

        <System.Runtime.Serialization.EnumMemberAttribute()> _
        MatterFolder = 58

        <System.Runtime.Serialization.EnumMemberAttribute()> _
        LocalPrecedentChange = 59

        <System.Runtime.Serialization.EnumMemberAttribute()> _
        LocalPrecedentChanges = 60

        <System.Runtime.Serialization.EnumMemberAttribute()> _
        DocsConversion = 61

        <System.Runtime.Serialization.EnumMemberAttribute()> _
        Appointment = 62

        <System.Runtime.Serialization.EnumMemberAttribute()> _
        RecurringMatter = 63

        ''' <summary>
        ''' Mailing = 64 is directly followed by BillingDescription = 65. Inserting a member between
        ''' them means either renumbering BillingDescription, which breaks stored integers, or
        ''' reusing a number; VB allows two members with the same value, and ToString on that number
        ''' then returns only one of the names.
        ''' </summary>
        <System.Runtime.Serialization.EnumMemberAttribute()> _
        Mailing = 64

        ''' <summary>
        ''' Add new members after this one with the service's number. Numbers do not cross the wire,
        ''' but any integer stored or compared locally depends on them staying fixed.
        ''' </summary>
        <System.Runtime.Serialization.EnumMemberAttribute()> _
        BillingDescription = 65
    End Enum

End Namespace
