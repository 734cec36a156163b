using Newtonsoft.Json;
using Newtonsoft.Json.Serialization;
using System;
using System.Linq;

namespace Leap.Common.AsyncRequest
{
    /// <summary>
    /// Admits the types that stored requests and results are made of: the application's own types, and the
    /// runtime's simple values and generic collections of them. Any other type named in the JSON is refused.
    /// </summary>
    internal class AsyncRequestSerializationBinder : DefaultSerializationBinder
    {
        public override Type BindToType(string assemblyName, string typeName)
        {
            var type = base.BindToType(assemblyName, typeName);
            if (IsExpected(type))
            {
                return type;
            }
            throw new JsonSerializationException($"Type '{typeName}, {assemblyName}' is not expected in an async request.");
        }

        private static bool IsExpected(Type type)
        {
            if (type.IsArray)
            {
                return IsExpected(type.GetElementType());
            }
            if (type.IsGenericType && !type.GetGenericArguments().All(IsExpected))
            {
                return false;
            }
            if (type.Assembly != typeof(object).Assembly && !type.Assembly.GlobalAssemblyCache)
            {
                return true;
            }
            return type.IsPrimitive || type.IsEnum || type == typeof(object) || type == typeof(string) || type == typeof(decimal)
                || type == typeof(DateTime) || type == typeof(DateTimeOffset) || type == typeof(TimeSpan) || type == typeof(Guid)
                || type.IsGenericType && (type.GetGenericTypeDefinition() == typeof(Nullable<>)
                    || type.Namespace == "System.Collections.Generic" || type.Namespace == "System.Collections.ObjectModel");
        }
    }
}
