/*
 * Builds a new LocalCalcApiService on each Resolve call, pairing the engine that
 * LocalCalcEngineFactory returns for the requested CommunicationServiceType with the shared
 * ITokenService.
 */
using ElriZa.Services.Contracts;
using ElriZa.Services.Contracts.Enums;

namespace ElriZa.Services
{
    public class LocalCalcServiceFactory
    {
        private readonly LocalCalcEngineFactory _localCalcEngineFactory;
        private readonly ITokenService _tokenService;

        public LocalCalcServiceFactory(LocalCalcEngineFactory localCalcEngineFactory, ITokenService tokenService)
        {
            _localCalcEngineFactory = localCalcEngineFactory;
            _tokenService = tokenService;
        }

        public ICalcApiService Resolve(CommunicationServiceType serviceType)
        {
            return new LocalCalcApiService(_localCalcEngineFactory.Resolve(serviceType), _tokenService);
        }
    }
}
