/*
 * Forwards matter value writes and definable table writes to IMatterValueService, adding user info
 * and a session id on each call. Each method builds a UserInfoFromToken from the caller's token
 * with a fresh TOTP, copies sessionId into the request and overrides the save-to-server choice.
 * Because _disableSaveToServer is true, every forwarded call carries a save-to-server value of
 * false, whatever the caller asked.
 */
using System.Threading.Tasks;
using ElriZa.Core.Models;
using ElriZa.Services.Contracts;
using ElriZa.Services.Interfaces;
using ElriZa.WriteBack.DTOs;
using ElriZa.WriteBack.Services.Contracts;
using DocumentBuilder.Services.Contracts;
using Newtonsoft.Json.Linq;

namespace ElriZa.Services
{
    public class MatterWriteBackService : IMatterWriteBackService
    {
        private readonly IMatterValueService _matterValueService;
        private readonly ITokenService _tokenService;
        /// <summary>
        /// With this set to true, !_disableSaveToServer is false, so every saveToServer value
        /// passed on below is false. Only if this were false would the caller's request value
        /// decide.
        /// </summary>
        private readonly bool _disableSaveToServer = true; // Disable saving to server

        public MatterWriteBackService(IMatterValueService matterValueService, ITokenService tokenService)
        {
            _matterValueService = matterValueService;
            _tokenService = tokenService;
        }

        public async Task DeleteDefinableTable(string token, string sessionId, string matterId, string objectId)
        {
            // Each call generates its own TOTP for the user info.
            var userInfo = new UserInfoFromToken(token) { TOTP = _tokenService.GenerateTOTP() };

            var saveToServer = !_disableSaveToServer;
            await _matterValueService.DeleteDefinableTable(userInfo, matterId, sessionId, objectId, saveToServer);
        }

        public async Task<JObject> NewDefinableTable(string token, string sessionId, NewDefinableTableRequest request)
        {
            var userInfo = new UserInfoFromToken(token) { TOTP = _tokenService.GenerateTOTP() };
            request.SessionId = sessionId;
            // The result is true only when saving is enabled here and the caller also asked for
            // it. With the current flag, true from the caller still becomes false.
            request.SaveToServer = !_disableSaveToServer && request.SaveToServer;
            return await _matterValueService.NewDefinableTable(userInfo, request);
        }

        public async Task SetValue(string token, string sessionId, UpdateMatterValueRequest request)
        {
            var userInfo = new UserInfoFromToken(token) { TOTP = _tokenService.GenerateTOTP() };
            request.SessionId = sessionId;
            request.SaveToServer = !_disableSaveToServer && request.SaveToServer;
            await _matterValueService.SetValue(userInfo, request);
        }

        public async Task UpdateDefinableTable(string token, string sessionId, UpdateDefinableTableRequest request)
        {
            var userInfo = new UserInfoFromToken(token) { TOTP = _tokenService.GenerateTOTP() };
            request.SessionId = sessionId;
            request.SaveToServer = !_disableSaveToServer && request.SaveToServer;
            await _matterValueService.UpdateDefinableTable(userInfo, request);
        }

        public async Task UpdateDefinableTableBatch(string token, string sessionId, UpdateDefinableTableBatchRequest request)
        {
            var userInfo = new UserInfoFromToken(token) { TOTP = _tokenService.GenerateTOTP() };
            request.SessionId = sessionId;
            request.SaveToServer = !_disableSaveToServer && request.SaveToServer;
            await _matterValueService.UpdateDefinableTableBatch(userInfo, request);
        }
    }
}
