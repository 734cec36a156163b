/*
 * Keeps a remote calculation engine's copy of a document's functions in step with the functions
 * stored in the document. Each function's stored code is Base64-decoded and wrapped in a function
 * declaration with its parameter names. The text is then Base64-encoded and sent with the session
 * id, document id, token and a freshly generated one-time password. InitializeCalculations sends
 * every function at once as a name-to-text map, while UpdateCalculation and RemoveCalculation
 * change a single entry. The engine is chosen once, in the constructor.
 */
using ElriZa.Content;
using ElriZa.Content.Models;
using ElriZa.Content.Repository;
using ElriZa.Services.Contracts;
using ElriZa.Services.Contracts.Enums;
using ElriZa.Services.DI;
using ValbeLio.Api;

using ElriZa.Utilities.Extensions;
using Newtonsoft.Json;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

namespace ElriZa.Services
{
    /// <summary>
    /// Calculation Session Service
    /// </summary>
    public partial class DocumentCalculationSessionService : IDocumentCalculationSessionService
    {

        #region Properties

        private readonly ILeapFunctionService _leapFunctionService;

        /// <summary>
        /// Picked once per instance from UseRenraRiaServices; every engine call below goes through
        /// it.
        /// </summary>
        private readonly IEngineService _engineService;
        private readonly ITokenService _tokenService;

        #endregion

        /// <summary>
        /// Initializes a new instance of the <see cref="DocumentCalculationSessionService"/> class.
        /// </summary>
        public DocumentCalculationSessionService(ITalveRexumentInfo talveRexumentInfo, ILeapFunctionService leapFunctionService)
        {
            this._talveRexumentInfo = talveRexumentInfo;
            this._leapFunctionService = leapFunctionService;
            var factory = ServiceLocator.Resolve<LocalCalcEngineFactory>();
            // UseRenraRiaServices true selects WebServices; false selects OnlineWebServices.
            this._engineService = factory.Resolve(talveRexumentInfo.UseRenraRiaServices ? CommunicationServiceType.WebServices : CommunicationServiceType.OnlineWebServices);
            this._tokenService = ServiceLocator.Resolve<ITokenService>();
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="DocumentCalculationSessionService"/> class.
        /// </summary>
        public DocumentCalculationSessionService(ITalveRexumentInfo talveRexumentInfo)
        {
            this._talveRexumentInfo = talveRexumentInfo;
            var factory = ServiceLocator.Resolve<LocalCalcEngineFactory>();
            this._engineService = factory.Resolve(talveRexumentInfo.UseRenraRiaServices ? CommunicationServiceType.WebServices : CommunicationServiceType.OnlineWebServices);
            // Without an injected function service, one is built that reads functions straight
            // from the Word document through an XML-converting repository.
            var documentDataStore = new EntityRepository<LeapFunction, WordDocumentDataStore>(XmlConverterFactory.GetXmlConverter<LeapFunction>(), new WordDocumentDataStore(talveRexumentInfo.WordDocument));
            this._leapFunctionService = new LeapFunctionService(documentDataStore);
            this._tokenService = ServiceLocator.Resolve<ITokenService>();
        } 
       
        public async Task InitializeCalculations()
        {
            // ToDictionary throws on two functions with the same name. The name-to-text map is
            // serialized to JSON first and only then Base64-encoded as a whole.
            var fns = JsonConvert.SerializeObject(_leapFunctionService.getFunctions().ToDictionary(a => a.Name, a => GetFnText(a))).Base64Encode();
            // A new one-time password is generated for each engine call, here and in the other
            // methods, rather than reused.
            await this._engineService.InitDocumentCalculations(this._talveRexumentInfo.SessionId, this._talveRexumentInfo.DocumentId, fns, this._talveRexumentInfo.Token, this._tokenService.GenerateTOTP());
        }

        public async Task UpdateCalculation(LeapFunction calculation, string oldFnName)
        {
            // On a rename the entry under the old name is removed first, so the engine does not
            // keep it beside the new one.
            if (oldFnName != calculation.Name)
                await this.RemoveCalculation(oldFnName);
            var text = (GetFnText(calculation)).Base64Encode();
            await this._engineService.SetDocumentCalculation(this._talveRexumentInfo.SessionId, this._talveRexumentInfo.DocumentId, text, calculation.Name, this._talveRexumentInfo.Token, this._tokenService.GenerateTOTP());
        }

        public async Task RemoveCalculation(string fnName)
        {
            await this._engineService.RemoveDocumentCalculation(this._talveRexumentInfo.SessionId, this._talveRexumentInfo.DocumentId, fnName, this._talveRexumentInfo.Token, this._tokenService.GenerateTOTP());
        }

        public string GetFnText(LeapFunction func)
        {
            // Example: Name "total", parameters a and b, and Code the Base64 of "return a+b;" give
            // "function total(a, b) {", a newline, "return a+b;", a newline and "}". With no
            // parameters the join yields "()".
            string fnBody = func.Code.Base64Decode();
            List<string> fnParameters = func.Parameters.Select(p => p.Name).ToList();
            string fnParametersList = string.Join(", ", fnParameters);

            return "function " + func.Name + "(" + fnParametersList + ") {" +
                    System.Environment.NewLine + fnBody +
                    System.Environment.NewLine + "}";
        }
    }
}
