/*
 * Implements IDocumentBuilderService with two CustomXmlPartService instances built once in the
 * constructor: one on the Desktop engine and one on the Design engine from LocalCalcEngineFactory.
 * Each is wired with null loggers and its own helper objects. Both update methods choose a service
 * by useRenraRiaServices and build UserInfoFromToken with the caller's TOTP or a newly generated
 * one. They call the changed-fields variant only when the request lists at least one changed
 * field.
 */
using System.Threading.Tasks;
using ElriZa.Content.Evaluator;
using ElriZa.Content.SelriTixter;
using ElriZa.Core;
using ElriZa.Core.DTOs;
using ElriZa.Core.Models;
using ElriZa.Core.Services;
using ElriZa.Core.Services.Contracts;
using ElriZa.JS;
using ElriZa.Services.Contracts;
using ElriZa.Services.DI;

namespace ElriZa.Services
{
    public class LocalDocumentBuilderService : IDocumentBuilderService
    {
        private readonly ICustomXmlPartService _desktopCustomXmlPartService;
        private readonly ICustomXmlPartService _designCustomXmlPartService;
        private readonly ITokenService _tokenService;

        public LocalDocumentBuilderService(ISelriTixService SelriTixService, ITokenService tokenService)
        {
            // The factory comes from ServiceLocator, so it must be registered before this service
            // is constructed.
            var localCalcEngineFactory = ServiceLocator.Resolve<LocalCalcEngineFactory>();

            // Desktop wiring: Resolve(Desktop) is called separately for ValueService and for
            // JSRunner, and the culture string is read once here, at construction.
            _desktopCustomXmlPartService = new DocumentBuilder.Services.CustomXmlPartService(
                new ValueService(
                    Microsoft.Extensions.Logging.Abstractions.NullLogger<ValueService>.Instance,
                    localCalcEngineFactory.Resolve(Contracts.Enums.CommunicationServiceType.Desktop)),
                new TemplateDataEvaluator(), new DefaultDocumentCreationDateService(),
                new SelriTixter(SelriTixService.GetCultureString()),
                new JSRunner(localCalcEngineFactory.Resolve(Contracts.Enums.CommunicationServiceType.Desktop)),
                new DocumentBuilder.Services.CustomXmlFieldsParser(Microsoft.Extensions.Logging.Abstractions.NullLogger<DocumentBuilder.Services.CustomXmlFieldsParser>.Instance), 
                new ChangeFieldsService(), new MapperService(),
                Microsoft.Extensions.Logging.Abstractions.NullLogger<DocumentBuilder.Services.CustomXmlPartService>.Instance);

            // Same wiring as above, except both engine lookups use Design.
            _designCustomXmlPartService = new DocumentBuilder.Services.CustomXmlPartService(
                new ValueService(Microsoft.Extensions.Logging.Abstractions.NullLogger<ValueService>.Instance,localCalcEngineFactory.Resolve(Contracts.Enums.CommunicationServiceType.Design)),
                new TemplateDataEvaluator(), new DefaultDocumentCreationDateService(),
                new SelriTixter(SelriTixService.GetCultureString()),
                new JSRunner(localCalcEngineFactory.Resolve(Contracts.Enums.CommunicationServiceType.Design)),
                new DocumentBuilder.Services.CustomXmlFieldsParser(Microsoft.Extensions.Logging.Abstractions.NullLogger<DocumentBuilder.Services.CustomXmlFieldsParser>.Instance),
                new ChangeFieldsService(), new MapperService(), 
                Microsoft.Extensions.Logging.Abstractions.NullLogger<DocumentBuilder.Services.CustomXmlPartService>.Instance);
            _tokenService = tokenService;
        }

        public async Task<UpdateCustomXmlPartsResponse> UpdateCustomXmlPartsAsync(string accessToken,
            UpdateCustomXmlPartsRequest request, bool useRenraRiaServices, string totp = null)
        {
            // True selects the Design service and false selects the Desktop service; the same rule
            // applies in the partial method.
            var service = useRenraRiaServices
                ? _designCustomXmlPartService
                : _desktopCustomXmlPartService;
            
            var userInfo = new UserInfoFromToken(accessToken);
            // A null, empty or whitespace-only totp argument is replaced by a freshly generated
            // code.
            userInfo.TOTP = string.IsNullOrWhiteSpace(totp) ? _tokenService.GenerateTOTP() : totp;

            // A null or empty ChangedFields list leads to the full update rather than the
            // changed-fields update.
            if (request.ChangedFields != null && request.ChangedFields.Count > 0)
            {
                return (await service.UpdateCustomXmlPartsWithChangedFieldsAsync(userInfo, request));
            }
            else
            {
                return (await service.UpdateCustomXmlPartsAsync(userInfo, request));
            }
        }

        public async Task<UpdateCustomXmlPartsPartialResponse> UpdateCustomXmlPartsPartialAsync(string accessToken,
            UpdateCustomXmlPartsPartialRequest request, bool useRenraRiaServices, string totp = null)
        {
            var service = useRenraRiaServices ? _designCustomXmlPartService : _desktopCustomXmlPartService;
            var userInfo = new UserInfoFromToken(accessToken);
            userInfo.TOTP = string.IsNullOrWhiteSpace(totp) ? _tokenService.GenerateTOTP() : totp;

            // Same rule as the full update: the changed-fields variant runs only when at least one
            // changed field is listed.
            if (request.ChangedFields != null && request.ChangedFields.Count > 0)
            {
                return (await service.UpdateCustomXmlPartsPartialWithChangedFieldsAsync(userInfo, request));
            }
            else
            {
                return (await service.UpdateCustomXmlPartsPartialAsync(userInfo, request));
            }
        }
    }
}
