/*
 * Runs a script through the injected engine service and turns its JSON result into a string,
 * returning type defaults for a null result and throwing on an error status.
 */
using System;
using System.Threading.Tasks;
using ValbeLio.Api;
using Newtonsoft.Json.Linq;
using ElriZa.JS.Contracts.Models;
using ElriZa.Content.Contracts.Models;

namespace ElriZa.JS
{
    public class JSRunner : IValueProvider
    {
        private readonly IEngineService _engine;

        public JSRunner(IEngineService engine)
        {
            _engine = engine;
        }
        public async Task<string> ExecuteAsync(ValbeLio.Api.Model.IContext context, string token, string totp, string func, object[] paramValues, DataType returnDataType)
        {
            // Only CRLF pairs are changed, so "a\r\nb" becomes "a\nb" while a lone "\r" stays.
            func = func.Replace("\r\n", "\n");
            var result = await _engine.EvaluateDocumentCalculations<JToken>(context, func, paramValues, token, totp);

            // A null result returns the type's default unless the status is "error",
            // which is raised below.
            if (result.Result == null && result.Status != "error")
            {
                switch (returnDataType)
                {
                    case DataType.Number:
                        return "0";
                    case DataType.Boolean:
                        return "false";
                    default:
                        return string.Empty;
                }
            }

            if(result.Status == "error")
            {
                throw new ApplicationException(result.Error?.ToString());
            }

            if (returnDataType == DataType.Boolean)
            {
                // A JSON boolean's ToString gives "True" or "False", so lowercasing yields "true"
                // or "false".
                return result.Result.ToString().ToLower();
            }
            // A string value comes back without quotes, while an object or array comes back as
            // indented JSON text.
            return result.Result.ToString();
        }
    }
}
