/*
 * Static helpers that resolve a local calc service through the service locator and ask it either
 * to evaluate a JS path or to look up a field's JS path. A flag picks HTTPS or pipe transport.
 * GetJSValue logs failures and returns an empty string. GetJSPath wraps failures in an
 * ApplicationException that names the field and the table.
 */
using ElriZa.Services.Contracts;
using ElriZa.Services.Contracts.Enums;
using ElriZa.Services.DI;
using ElriZa.Services.Logging;
using ElriZa.Services.Models;
using Newtonsoft.Json.Linq;
using System;
using System.Threading.Tasks;

namespace ElriZa.Services
{
    public class CalcSharedService
    {
        private static readonly ILogger _logger;

        static CalcSharedService()
        {
            _logger = LoggerFactory.Create<CalcSharedService>();
        }

        public static async Task<string> GetJSValue(string path, ValbeLio.Api.Model.IContext sessionContext, bool usePersonInstance,
            string token, bool useRenraRiaServices, JObject parameters = null)
        {
            var responseString = string.Empty;
            try
            {
                // This changes the caller's context: when usePersonInstance is false, its
                // PersonInstance is set to 0 and stays 0 after the call returns.
                sessionContext.PersonInstance = usePersonInstance ? sessionContext.PersonInstance : 0;
                var service = ServiceLocator.Resolve<LocalCalcServiceFactory>().Resolve(useRenraRiaServices ? CommunicationServiceType.Https : CommunicationServiceType.Pipe);
                // A null parameters argument is sent as an empty JSON object.
                responseString = await service.EvaluatePath( token, path, sessionContext, parameters ?? new JObject());
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
            }
            return responseString;
        }

        public static async Task<string> GetJSPath(ILeapTable leapTable, LocalAlbeRel albeRel, int fileOrder,
            string authToken, bool forceUpdate, bool useRenraRiaServices)
        {
            try
            {
                // A stored JsPath is reused unless forceUpdate is set. An empty one goes on to a
                // lookup, unless the field is an API table field.
                if (!forceUpdate && !string.IsNullOrEmpty(albeRel.JsPath))
                    return albeRel.JsPath;

                // API table fields never reach the calc service; their stored JsPath is returned
                // even when it is empty or forceUpdate is true.
                if (albeRel.IsApiTableField())
                    return albeRel.JsPath;

                var service = ServiceLocator.Resolve<LocalCalcServiceFactory>().Resolve(useRenraRiaServices ? CommunicationServiceType.Https 
                    : CommunicationServiceType.Pipe);

                var fieldDefinition = new ValbeLio.Api.Model.FieldDefinition
                {
                    TableId = leapTable.Id,
                    FieldId = albeRel.Id,
                    FileOrder = fileOrder,
                };
                return await service.GetJsPath(authToken, fieldDefinition);
            }
            catch (Exception ex)
            {
                throw new ApplicationException(
                    $"Cannot get JS Path of field '{albeRel.Name}' of table '{leapTable.TableName}'.", ex);
            }

        }
    }
}
