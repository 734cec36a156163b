/*
 * HTTP content holding an object serialized with JsonConvert defaults, sent as UTF-8 with an
 * application/json content type.
 */
using Newtonsoft.Json;
using System.Net.Http;
using System.Text;

namespace Leap.Common.ApiClient
{
    public class JsonContent : StringContent
    {
        public JsonContent(object content)
            : base(JsonConvert.SerializeObject(content), Encoding.UTF8, "application/json")
        {
        }
    }
}
