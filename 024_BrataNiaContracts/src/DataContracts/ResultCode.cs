using System.Runtime.Serialization;

namespace BrataNia.Contracts.DataContracts
{
    /// <summary>
    /// Outcome code of RequestResult (subscriptions).
    /// </summary>
    [DataContract]
    public enum ResultCode { [EnumMember] Success, [EnumMember] NotFound, [EnumMember] Failed }
}
