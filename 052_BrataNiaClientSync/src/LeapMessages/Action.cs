/*
 * Message actions whose EnumMember values set the serialized strings, so data-contract
 * serialization reads and writes "filechange" and "requestRefreshToken" instead of the member
 * names.
 */
using System.Runtime.Serialization;

namespace BrataNia.Client.Sync.LeapMessages
{
    public enum Action
    {
        [EnumMember(Value = "filechange")] FileChange,
        [EnumMember(Value = "requestRefreshToken")] RequestRefreshToken
    }
}
