using System.Runtime.Serialization;

namespace BrataNia.Contracts.DataContracts
{
    /// <summary>
    /// Kind of admin data (values as the desktop program's proxy holds them).
    /// </summary>
    [DataContract]
    public enum AdminDataType
    {
        [EnumMember] Undefined = 0,
        [EnumMember] Commentaries = 1,
        [EnumMember] Containers = 2,
        [EnumMember] CriticalDateSchemes = 3,
        [EnumMember] Providers = 4,
        [EnumMember] Precedents = 5,
        [EnumMember] FieldTranslations = 6,
        [EnumMember] Substitutions = 7,
        [EnumMember] Tables = 8,
        [EnumMember] SmokeballList = 9,
        [EnumMember] Containers2 = 10,
        [EnumMember] TableLayouts = 11,
        [EnumMember] SearchDefaultLocation = 12,
        [EnumMember] SearchMapping = 13,
        [EnumMember] InfoList = 14,
        [EnumMember] Lists = 15,
        [EnumMember] SearchMenu = 16,
        [EnumMember] WordBill = 17,
        [EnumMember] UpdatedMatterTypes = 18,
        [EnumMember] MatterCategories = 19,
        [EnumMember] BLFLMapping = 20
    }
}
