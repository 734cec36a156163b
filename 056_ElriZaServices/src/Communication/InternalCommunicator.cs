/*
 * Passes objects between processes through files. Each object is serialized to JSON, its UTF-8
 * bytes are Base64-encoded, and the result is written as text; reading reverses these steps. Files
 * go either to a caller-given name or to a fresh Internal_<guid> name in a per-user Temp folder
 * under LocalAppData, created on first use. Every public method logs and swallows errors, so
 * callers get null or default(T) rather than exceptions.
 */
using System;
using System.IO;
using System.Text;
using Newtonsoft.Json;
using ElriZa.Services.Logging;

namespace ElriZa.Services.Communication
{
    public static class InternalCommunicator
    {
        private static readonly ILogger _logger;

        static InternalCommunicator()
        {
            _logger = LoggerFactory.Create("InternalCommunicator");
        }

        public static void WriteResponseWithFileName(object response, string responseFileName)
        {
            try
            {
                var data = EncodeResponse(response);
                File.WriteAllText(responseFileName, data, Encoding.UTF8);
            }
            catch(Exception ex)
            {
                _logger.Error(ex, null);
            }
        }

        public static string WriteResponse(object response, string userGUID = null)
        {
            try
            {
                var data = EncodeResponse(response);
                var responseFileName = GenerateFileName();
                var responseFilePath = Path.Combine(GetResponseFilePath(userGUID), responseFileName);
                File.WriteAllText(responseFilePath, data, Encoding.UTF8);

                // The full path is the handle a reader later passes to ReadResponse.
                return responseFilePath;
            }
            catch (Exception ex)
            {
                _logger.Error(ex, null);
                return null;
            }
        }

        public static string GetResponseFilePath(string userGUID = null)
        {
            return GetPath(userGUID);
        }

        public static T ReadResponse<T>(string responseFileName)
        {
            try
            {
                var data = File.ReadAllText(responseFileName, Encoding.UTF8);
                // The file is deleted right after reading and before decoding, so a response can
                // be read only once; a failed read leaves the file in place.
                File.Delete(responseFileName);

                return DecodeResponse<T>(data);
            }
            catch (Exception ex)
            {
                _logger.Error(ex, null);
                return default(T);
            }
        }

        private static string GenerateFileName()
        {
            var id = Guid.NewGuid().ToString();
            return $"Internal_{id}";
        }

        private static string GetPath(string userGUID = null)
        {
            // A null or empty user GUID shares the Anonymous folder.
            var identifier = string.IsNullOrEmpty(userGUID) ? "Anonymous" : userGUID;
            var responseFilePath = Path.Combine(Environment.GetEnvironmentVariable("LocalAppData"), $"NordeDor",
                $"CDE", identifier, "Temp");

            if (!Directory.Exists(responseFilePath))
            {
                Directory.CreateDirectory(responseFilePath);
            }

            return responseFilePath;
        }

        private static string EncodeResponse(object response)
        {
            try
            {
                string jsonString = JsonConvert.SerializeObject(response);
                return Convert.ToBase64String(Encoding.UTF8.GetBytes(jsonString));
            }
            catch (Exception ex)
            {
                _logger.Error(ex, null);
                // On failure the caller still writes a file, holding an empty string.
                return string.Empty;
            }
        }

        private static T DecodeResponse<T>(string responseAsBase64)
        {
            // Invalid Base64 throws here, outside the try, and reaches ReadResponse's catch, which
            // returns default(T).
            var data = Convert.FromBase64String(responseAsBase64);
            var jsonString = Encoding.UTF8.GetString(data);

            try
            {
                return JsonConvert.DeserializeObject<T>(jsonString);
            }
            catch (Exception ex)
            {
                _logger.Error(ex, null);
                // When the JSON does not deserialize to T, the raw JSON text is cast to T at run
                // time. That only succeeds for T such as string or object; otherwise the cast
                // throws and ReadResponse returns default(T).
                return (T)(dynamic)jsonString;
            }
        }
    }
}
