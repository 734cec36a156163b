/*
 * Declares the write-back operations that change matter data for a user within a session. They
 * cover setting a value by path, creating, updating and removing objects and matter cards, and
 * creating or refreshing whole matters. Most methods carry a save-to-server flag that lets the
 * caller choose whether the change is also sent to the server. Values travel as Newtonsoft JSON
 * tokens, and results come back as response DTOs, JSON objects, id strings or success flags.
 */
using DocumentBuilder.Services;
using ElriZa.Content.Models;
using ElriZa.Core.DTOs;
using ElriZa.Core.Models;
using ElriZa.WriteBack.DTOs;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using RestSharp;
using System.Net.Http;
using System.Threading.Tasks;

namespace DocumentBuilder.Services.Contracts
{
	public interface IWriteBackService
	{
		/// <summary>
		/// Takes the same data that UpdateMatterValueRequest carries, but as separate arguments.
		/// </summary>
		Task<UpdateMatterValueResponse> SetValue(IUserInfo userInfo, string matterId, string sessionId, string path, string definableTablePath, string className, JToken value, string rootObjectId, bool SaveToServer);

		Task<UpdateMatterValueResponse> SetValueByRootObject(IUserInfo userInfo, UpdateMatterValueRequest updateMatterValueRequest);

		Task<JObject> NewObject(IUserInfo userInfo, string matterId, string sessionId, string className, JObject value, bool saveToServer);

		Task<bool> UpdateObject(IUserInfo userInfo, string matterId, string sessionId, string objectId, JObject value, bool saveToServer);

		Task<bool> UpdateObjects(IUserInfo userInfo, string matterId, string sessionId, JObject[] value, bool saveToServer);

		/// <summary>
		/// Unlike the other mutators here, the save flag is named saveToMatter and is optional with
		/// a default of true, so callers may omit it.
		/// </summary>
		Task RemoveObject(IUserInfo userInfo, string matterId, string sessionId, string objectId, bool saveToMatter = true);

		Task<ZalraRo> NewMatterCardObject(IUserInfo userInfo, string matterId, string sessionId, string className, string cardId, JObject matterCard, bool saveToServer);

		Task<ZalraRo> UpdateMatterCardObject(IUserInfo userInfo, string matterId, string sessionId, string className, string cardId, JObject matterCard, bool saveToServer);

		Task<bool> RemoveMatterCardObject(IUserInfo userInfo, string matterId, string sessionId, string objectId, bool saveToServer);

		/// <summary>
		/// Takes the card, the basic matter data, a matter type and a default file id, and returns
		/// a string result.
		/// </summary>
		Task<string> NewMatterObject(IUserInfo userInfo, string sessionId, JObject card, JObject matterBasic, string matterTypeId, string defaultFileId);

		Task<string> UpdateMatterObject(IUserInfo userInfo, string sessionId, JObject value, string defaultFileId);

		Task<string> UpdateMatterObjectById(IUserInfo userInfo, string sessionId, string matterId, string defaultFileId);

		Task<string> UpdateMatterJson(IUserInfo userInfo, string sessionId);

		/// <summary>
		/// The only synchronous member; it reads an already loaded matter object and returns an
		/// int.
		/// </summary>
		int GetMaxDisplayOrderFromMatter(JObject matterObject);
	}
}
