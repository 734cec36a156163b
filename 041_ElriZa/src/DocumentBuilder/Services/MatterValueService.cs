/*
 * Maps request objects for matter values, definable tables and the matter JSON onto write-back
 * service calls. Each method makes one call and adds no logic of its own.
 */
using System;
using System.Threading.Tasks;
using ElriZa.Core.Models;
using ElriZa.WriteBack;
using ElriZa.WriteBack.DTOs;
using ElriZa.WriteBack.Services.Contracts;
using Newtonsoft.Json.Linq;
using DocumentBuilder.Services.Contracts;

namespace DocumentBuilder.Services
{
    public class MatterValueService : IMatterValueService
    {
        private readonly IWriteBackService _writebackService;
        public MatterValueService(IWriteBackService writebackService)
        {
            _writebackService = writebackService;
        }

        /// <summary>
        /// Unpacks the request into positional arguments, so this order must match the SetValue
        /// signature on the write-back service.
        /// </summary>
        public async Task<UpdateMatterValueResponse> SetValue(IUserInfo userInfo, UpdateMatterValueRequest updateRequest)
        {
            return await _writebackService.SetValue(userInfo, updateRequest.MatterId, updateRequest.SessionId, updateRequest.MatterValuePath, updateRequest.DefinableTablePath, updateRequest.DefinableTableClassName, updateRequest.Value, updateRequest.RootObjectId, updateRequest.SaveToServer);
        }

        public async Task<UpdateMatterValueResponse> SetValueByRootObject(IUserInfo userInfo, UpdateMatterValueRequest updateRequest)
        {
            // Unlike SetValue, the whole request is forwarded, and the write-back service reads
            // the fields it needs.
            return await _writebackService.SetValueByRootObject(userInfo, updateRequest);
        }

        public async Task<JObject> NewDefinableTable(IUserInfo userInfo, NewDefinableTableRequest newRequest)
        {
            // A definable table is created as a new object of the given class name, seeded with
            // Value. The created object is returned as JSON.
            return await _writebackService.NewObject(userInfo, newRequest.MatterId, newRequest.SessionId, newRequest.DefinableTableClassName, newRequest.Value, newRequest.SaveToServer);
        }

        /// <summary>
        /// saveToMatter defaults to true and is forwarded as the last argument of RemoveObject.
        /// </summary>
        public async Task DeleteDefinableTable(IUserInfo userInfo, string matterId, string sessionId, string objectId, bool saveToMatter = true)
        {
            await _writebackService.RemoveObject(userInfo, matterId, sessionId, objectId, saveToMatter);
        }

        public async Task UpdateDefinableTable(IUserInfo userInfo, UpdateDefinableTableRequest updateRequest)
        {
            await _writebackService.UpdateObject(userInfo, updateRequest.MatterId, updateRequest.SessionId, updateRequest.ObjectId, updateRequest.Value, updateRequest.SaveToServer);
        }

        public async Task UpdateDefinableTableBatch(IUserInfo userInfo, UpdateDefinableTableBatchRequest updateDisplayBacthRequest)
        {
            // All Values go to the write-back service in a single UpdateObjects call rather than
            // one call per object.
            await _writebackService.UpdateObjects(userInfo, updateDisplayBacthRequest.MatterId, updateDisplayBacthRequest.SessionId, updateDisplayBacthRequest.Values, updateDisplayBacthRequest.SaveToServer);
        }

        public async Task UpdateMatter(IUserInfo userInfo, string sessionId)
        {
            // Only the session id is passed; the write-back service updates the matter JSON for
            // that session.
            await _writebackService.UpdateMatterJson(userInfo, sessionId);
        }
    }
}
