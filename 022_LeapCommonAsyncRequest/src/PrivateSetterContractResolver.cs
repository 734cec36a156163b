/*
 * Lets Json.NET fill properties whose setter is not public. Properties the base resolver already
 * marks writable stay as they are. For the others, any setter, private included, makes them
 * writable, while get-only properties and fields keep what the base resolver set.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Serialization;
using System.Reflection;

namespace Leap.Common.AsyncRequest
{
    internal class PrivateSetterContractResolver : DefaultContractResolver
    {
        protected override JsonProperty CreateProperty(MemberInfo member, MemberSerialization memberSerialization)
        {
            var jp = base.CreateProperty(member, memberSerialization);
            if (!jp.Writable)
            {
                var pi = member as PropertyInfo;
                if (pi != null)
                {
                    var writable = pi.GetSetMethod(true) != null;
                    jp.Writable = writable;
                }
            }

            return jp;
        }
    }
}
