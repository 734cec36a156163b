/*
 * Handles Authenticate requests by getting a token pair and storing it through the session
 * tracker. The pair comes straight from the request or from a PKCE code exchange. It decodes the
 * JWT to read user and firm ids, fetches user metadata from the sync auth service, and sends a
 * response whose ExtensionData carries those values. After sending, it deletes any stored session
 * that belongs to a different user, raises LicenseRenewedEvent and starts a background app schema
 * download. Any constructor dependency passed as null is replaced by a default implementation.
 */
using System;
using System.Threading.Tasks;
using log4net;
using BrataNia.Client.Sync.Events;
using BrataNia.Client.Sync.Helper;
using BrataNia.Client.Sync.Messaging;
using BrataNia.Client.Sync.Responses;
using BrataNia.Client.Sync.Services;
using BrataNia.Common;
using BrataNia.Contracts.DataContracts;
using BrataNia.Common.Xml;
using RenteFen.Client.Common.AuthClient;
using RenteFen.Client.Common.Models;
using RenteFen.Client.Common.Session;
using RenteFen.Client.Common.Utils;
using System.IdentityModel.Tokens.Jwt;

namespace BrataNia.Client.Sync.Requests
{
    internal class AuthenticationRequestHandler
        : RequestHandler
    {
        /// <summary>
        /// Passes nulls so that every dependency, including the auth client, takes its default.
        /// </summary>
        public AuthenticationRequestHandler()
            : this(null, null, null)
        {
        }

        private readonly ILog _log = LogManager.GetLogger("AuthenticationRequestHandler");

        /// <summary>
        /// A null authClient is resolved from the ObjectBuilderFactory container. The session
        /// tracker is rooted at the client data path read by RegistryHelper.
        /// </summary>
        public AuthenticationRequestHandler(ISyncAuthService syncAuthService, ISessionTracker sessionTracker, IResponseManager responseManager, IAuthClient authClient = null)
        {
            _syncAuthService = syncAuthService ?? new SyncAuthService();
            _responseManager = responseManager ?? new FileResponseManager();
            _sessionTracker = sessionTracker ?? new SessionTracker(RegistryHelper.ReadClientDataPath());
            _authClient = authClient ?? ObjectBuilderFactory.Instance().GetBuilder().Get<IAuthClient>();
            SuppressResponseOnSuccess = true;
        }

        public override bool CanHandle(Request request)
        {
            BrataNia.Common.Arguments.EnsureNotNull(request, "request");
            // Matches on the header action rather than the runtime type, unlike the other handlers
            // in this document, which compare GetType.
            return request.Header.Action == RequestAction.Authenticate;
        }

        protected override void HandleRequest(Request request)
        {
            // Requests with any other action are rejected before anything is saved or sent.
            if (!this.CanHandle(request))
            {
                throw new InvalidOperationException("the request {" + request.GetType().Name + "} can not be handled by AuthenticationRequestHandler");
            }

            _log.Debug("handling authentication request...");

            // The response starts as Success and echoes the request's action and id. ResponseDate
            // is local time.
            Response response = new Response
            {
                Action = request.Header.Action,
                RequestId = request.Header.RequestId,
                ResponseDate = DateTime.Now,
                Result = RequestActionResult.Success
            };

            var authRequest = (AuthenticationRequest)request;
            // Validate returns null for a valid request. Otherwise its message becomes the
            // exception text.
            string msg = authRequest.Validate();
            if (msg != null)
                throw new InvalidOperationException(msg);

            var authinfo = CreateAuthInfo(authRequest);
            // The auth info is persisted before the token is decoded. If JWT parsing or claim
            // reading fails below, the new tokens are already saved.
            _sessionTracker.SaveAuthInfo(authinfo);

            // This constructor only decodes the token and does not check its signature. A missing
            // userId, firmId or staffId claim, or a value that is not a GUID string, makes the
            // handler throw.
            var jwt = new JwtSecurityToken(authinfo.Token);
            var accessToken = new AccessToken
            {
                UserId = Guid.Parse((string)jwt.Payload["userId"]),
                FirmId = Guid.Parse((string)jwt.Payload["firmId"]),
                Token = authinfo.Token
            };
            UserMetaData _userMetaData = _syncAuthService.GetUserMetaData(accessToken);
            // FirmType is written as its integer value. StaffId is read from the JWT, while
            // UserType and CountryCode come from the fetched metadata.
            response.ExtensionData = new System.Xml.Linq.XElement("Debug",
                new System.Xml.Linq.XElement("UserId", accessToken.UserId),
                new System.Xml.Linq.XElement("FirmId", accessToken.FirmId),
                new System.Xml.Linq.XElement("StaffId", Guid.Parse((string)jwt.Payload["staffId"])),
                new System.Xml.Linq.XElement("UserType", _userMetaData.UserType),
                new System.Xml.Linq.XElement("CountryCode", _userMetaData.CountryCode),
                new System.Xml.Linq.XElement("FirmType", (int)_userMetaData.FirmType));

            _log.Debug("writing response authentication request");
            _log.Debug(response.ExtensionData.ToString());

            _responseManager.Send(response);

            // A stored session is deleted only when its UserId differs from the new one. The same
            // user keeps the session, and when there is no session nothing happens.
            var sessionTemp = _sessionTracker.GetSession();
            if (sessionTemp != null && sessionTemp.UserId != authinfo.UserId)
                _sessionTracker.DeleteSession();

            _log.Info("Authentication OK for user " + authinfo.UserId);

            // Fire event when authentication successful
            DomainEvents.RaiseEvent(new LicenseRenewedEvent());

            // Fire-and-forget: the handler does not wait for the schema download and does not
            // observe its exceptions.
            Task.Factory.StartNew(() =>
            {
                new BrataNia.Client.Sync.Messaging.LeapAppsSchemaMessageHandler().DownloadAppSchema(false);
            });
        }

        /// <summary>
        /// Uses Token and RefreshToken as given, with a null verifier, only when both are
        /// non-blank. For example, a request with a Token but a blank RefreshToken falls through to
        /// the code exchange.
        /// </summary>
        private AuthInfo CreateAuthInfo(AuthenticationRequest authRequest)
        {
            if (!string.IsNullOrWhiteSpace(authRequest.Token) && !string.IsNullOrWhiteSpace(authRequest.RefreshToken))
                return new AuthInfo(authRequest.Token, authRequest.RefreshToken, null);

            // Blocks on the async PKCE exchange. GetAwaiter().GetResult() rethrows the original
            // exception rather than an AggregateException.
            var authResp = _authClient.GetUserTokenPKCE(authRequest.AuthCode, authRequest.AuthCodeVerifier, UserAgentHelper.FileVersion)
                .GetAwaiter().GetResult();

            // The code verifier is kept in the auth info only on the code-exchange path.
            return new AuthInfo(authResp.AccessToken, authResp.RefreshToken, authRequest.AuthCodeVerifier);
        }

        protected override IResponseManager ResponseManager
        {
            get { return this._responseManager; }
        }

        private readonly ISyncAuthService _syncAuthService;
        private readonly ISessionTracker _sessionTracker;
        private readonly IResponseManager _responseManager;
        private readonly IAuthClient _authClient;
    }
}
