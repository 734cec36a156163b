using System.Runtime.Serialization;
using RenteFen.Client.Common.Utils;

namespace BrataNia.Contracts.DataContracts
{
    /// <summary>
    /// A message contract that carries the caller's access token.
    /// </summary>
    public interface IAuthenticatedRequest
    {
        AccessToken Token { get; set; }
    }

    [DataContract]
    public enum QueryCombinationOperator { [EnumMember] And, [EnumMember] Or }

    [DataContract]
    public enum QueryComparisonOperator { [EnumMember] Equal, [EnumMember] NotEqual, [EnumMember] LessThan, [EnumMember] GreaterThan, [EnumMember] Like }

    [DataContract]
    public enum QueryResultType { [EnumMember] Xml, [EnumMember] File }

    [DataContract]
    public enum UserType { [EnumMember] Staff, [EnumMember] Administrator }

    [DataContract]
    public enum ActionCommandType { [EnumMember] Save, [EnumMember] Delete }

    /// <summary>
    /// What the server tells about the signed-in user: written into the session XML by the client.
    /// </summary>
    [DataContract]
    public class UserMetaData
    {
        [DataMember] public UserType UserType { get; set; }
        [DataMember] public string CountryCode { get; set; }
        [DataMember] public FirmType FirmType { get; set; }
    }

    /// <summary>
    /// The row versions of the matter, card and person lists the client holds; the server sends the
    /// changes after them.
    /// </summary>
    [DataContract]
    public class UserDataListVersion
    {
        [DataMember] public long MatterRowVersion { get; set; }
        [DataMember] public long CardRowVersion { get; set; }
        [DataMember] public long PersonRowVersion { get; set; }
    }

    [DataContract]
    public class Usage { }

    [DataContract]
    public class DocumentUsage { }

    [DataContract]
    public class UKPostcode { }
}
