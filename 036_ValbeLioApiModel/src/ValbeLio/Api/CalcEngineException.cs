/*
 * Exception for engine call failures that can carry a numeric status code and a string code
 * alongside the message.
 */
using ValbeLio.Api.Model;
using Newtonsoft.Json;

namespace ValbeLio.Api
{
    public class CalcEngineException : System.Exception
    {
        public CalcEngineException( string message, System.Exception exception)
            :base( message, exception)
        {
        }

        public CalcEngineException(string message)
            :base(message)
        { 
        }

        /// <summary>
        /// Private and marked as the Json.NET constructor, so a serialized exception can be read
        /// back, after which the settable properties are filled.
        /// </summary>
        [JsonConstructor]
        private CalcEngineException ()
        {
        }

        public int StatusCode { get; set; }

        public string Code { get; set; }
    }
}
