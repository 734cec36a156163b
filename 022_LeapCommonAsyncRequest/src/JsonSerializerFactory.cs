/*
 * Builds one Json.NET serializer in the static constructor and hands the same instance to every
 * caller. It embeds and reads type names, resolves types through AsyncRequestSerializationBinder,
 * and can set non-public setters.
 */
using Newtonsoft.Json;

namespace Leap.Common.AsyncRequest
{
    internal class JsonSerializerFactory
    {
        private static readonly JsonSerializer _serializer;
        static JsonSerializerFactory()
        {
                      
            _serializer = JsonSerializer.Create(new JsonSerializerSettings
            {
                TypeNameHandling = TypeNameHandling.All,
                SerializationBinder = new AsyncRequestSerializationBinder(),
                ContractResolver = new PrivateSetterContractResolver()
            });

        }
        public static JsonSerializer GetSerializer()
        {
            return _serializer;
        }
    }
}
