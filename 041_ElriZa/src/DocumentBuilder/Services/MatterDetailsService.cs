/*
 * Saves and loads matters, matter cards and cards for a user session. Persistence goes to the
 * write-back service, and session reads and writes go to the engine service. SaveMatterCard first
 * puts any attached card into the session through SaveCard, then creates or updates the matter
 * card object under that card's id. GetCard reads from the session first and falls back to the
 * docs API, copying the fetched card into the session. SaveCard adds a card or updates it,
 * depending on whether evaluating its id in the session reports an error.
 */
using System;
using System.Threading.Tasks;
using ElriZa.WriteBack.Services.Contracts;
using Microsoft.Extensions.Options;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using ElriZa.WriteBack.DTOs;
using ElriZa.Content.Models;
using ValbeLio.Api;
using ValbeLio.Api.Model;
using ElriZa.Core.Services.Contracts;
using ElriZa.WriteBack;
using ElriZa.Core.Config;
using DocumentBuilder.Services.Contracts;
using ElriZa.WriteBack.Services;
using ElriZa.Core.Models;

namespace DocumentBuilder.Services
{
    public class MatterDetailsService : IMatterDetailsService
    {
        IOptions<ApiSettings> _apiSettings;
        private readonly IWriteBackService _writebackService;
        private readonly IEngineService _engineService;
        private readonly IValueService _valueService;
        private readonly IDocsApiService _docsApiService;
        public MatterDetailsService(IOptions<ApiSettings> apiSettings, IWriteBackService writebackService, 
            IEngineService engineService, IValueService valueService, IDocsApiService docsApiService)
        {
            _apiSettings = apiSettings;
            _writebackService = writebackService;
            _engineService = engineService;
            _valueService = valueService;
            _docsApiService = docsApiService;
        }

        public async Task<ZalraRo> SaveMatterCard(IUserInfo userInfo, SaveMatterCardRequest saveRequest)
        {
            var sessionId = saveRequest.SessionId;
            var matterId = saveRequest.MatterId;
            var saveToServer = saveRequest.SaveToServer;
            var card = saveRequest.Card;
            var accessToken = userInfo.AccessToken;
            var matterCard = saveRequest.MatterCard;

            // When a Card is supplied its Id is used; otherwise MatterCard must be non-null, or
            // this dereference throws.
            var cardId = card != null ? card.ToObject<CardDTO>().Id : matterCard.CardId;

            if (card != null)
            {
                // The card must exist in the session before the matter card refers to it by id.
                // SaveCard returns the same JObject it was given, so the Id read back matches the
                // one read above.
                var savedCard = await SaveCard(userInfo, sessionId, card, cardId, saveToServer);
                cardId = savedCard.ToObject<CardDTO>().Id;
            }

            var matterCardObject = JObject.FromObject(matterCard);
            // New matter cards are sent without an "__id". Existing ones get one merged in below,
            // so the write-back service can find the object to update.
            if (saveRequest.IsNewMatterCard)
            {
                return await _writebackService.NewMatterCardObject(userInfo, matterId, sessionId, matterCard.ClassName, cardId, matterCardObject, saveToServer);
            }

            // Merge adds or overwrites "__id" with ObjectId rendered as a string; a null ObjectId
            // interpolates to an empty string.
            matterCardObject.Merge(new JObject { ["__id"] = $"{matterCard.ObjectId}" });
            return await _writebackService.UpdateMatterCardObject(userInfo, matterId, sessionId, matterCard.ClassName, cardId, matterCardObject, saveToServer);
        }

        public async Task<bool> RemoveMatterCard(IUserInfo userInfo, RemoveMatterCardRequest saveRequest)
        {
            var sessionId = saveRequest.SessionId;
            var matterId = saveRequest.MatterId;
            var saveToServer = saveRequest.SaveToServer;
            var accessToken = userInfo.AccessToken;
            var cardId = saveRequest.MatterCardId;
            return await _writebackService.RemoveMatterCardObject(userInfo, matterId, sessionId, cardId, saveToServer);
        }

        public async Task<string> SaveMatter(IUserInfo userInfo, SaveMatterContextRequest request)
        {
            var sessionId = request.SessionId;
            var matterObj = request.Matter;
            var matterId = request.MatterId;
            var card = request.Card;
            var accessToken = userInfo.AccessToken;
            var matterType = request.MatterTypeId;
            // The default file id is computed once and passed to every branch below.
            var fileId = _valueService.GetDefaultFileId(request.DefaultTableId, request.DefaultTableOrder);

            // Precedence is IsNewMatter first, then a non-null MatterId, then the full Matter
            // object. A request with IsNewMatter set and a MatterId creates a new matter.
            if (request.IsNewMatter)
            {
                return await _writebackService.NewMatterObject(userInfo, sessionId, JObject.FromObject(card), JObject.FromObject(matterObj), matterType, fileId);
            }

            if (matterId != null)
            {
                // Only the id is sent here; the Matter body in the request is not passed on.
                return await _writebackService.UpdateMatterObjectById(userInfo, sessionId, matterId, fileId);
            }

            return await _writebackService.UpdateMatterObject(userInfo, sessionId, JObject.FromObject(matterObj), fileId);
        }

        public async Task<JObject> GetCard(IUserInfo userInfo, string sessionId, string cardId)
        {
            // Starts as an error result so that, if the engine call throws, Status stays "error"
            // and the saved-card fallback below runs. Newtonsoft accepts the single-quoted JSON.
            ObjectResult<JObject> calcResult = JObject.Parse("{'Status' : 'error'}").ToObject<ObjectResult<JObject>>();
            try
            {
                var sessionContext = new JObject { ["sessionId"] = sessionId }.ToObject<SessionContext>();
                calcResult = await _engineService.EvaluateObjectById<JObject>(sessionContext, cardId, false, false, false, userInfo.AccessToken, userInfo.TOTP);
            }
            catch (Exception)
            {
            }

            if (calcResult.Status == "error")
            {
                //card not found in session, get saved one.
                try
                {
                    var card = await _docsApiService.GetCard(userInfo.AccessToken, cardId);
                    var cardObject = JObject.FromObject(card);
                    // The fetched card is written into the session only, with saveToServer false.
                    // Its id is read from the "cardId" property of the fetched object rather than
                    // from a CardDTO Id.
                    await SaveCard(userInfo, sessionId, cardObject, (string)cardObject["cardId"], false);
                    return cardObject;
                }
                catch (Exception)
                {
                    throw;
                }
            }
            else
            {
                return calcResult.Result;
            }
        }

        /// <summary>
        /// Writes a card into the session as an upsert: a failed or throwing lookup by cardId leads
        /// to AddObject, and a successful one leads to UpdateObject.
        /// </summary>
        private async Task<JObject> SaveCard(IUserInfo userInfo, string sessionId, JObject card, string cardId, bool saveToServer)
        {
            // The same error default as in GetCard, so an exception in the lookup leads to
            // AddObject.
            ObjectResult<JObject> calcResult = JObject.Parse("{'Status' : 'error'}").ToObject<ObjectResult<JObject>>();
            try
            {
                var sessionContext = new JObject { ["sessionId"] = sessionId }.ToObject<SessionContext>();
                calcResult = await _engineService.EvaluateObjectById<JObject>(sessionContext, cardId, false, false, true, userInfo.AccessToken, userInfo.TOTP);
            }
            catch (Exception)
            {
            }

            if (calcResult.Status == "error")
            {
                await _engineService.AddObject(sessionId, card, userInfo.AccessToken, userInfo.TOTP);
            }
            else
            {
                await _engineService.UpdateObject<JObject>(sessionId, card, userInfo.AccessToken, userInfo.TOTP);
            }

            // The input card is returned unchanged, not any object produced by the engine.
            return card;
        }
    }
}
