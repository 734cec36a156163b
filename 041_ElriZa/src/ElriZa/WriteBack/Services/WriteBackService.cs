using ElriZa.Core.Config;
using ElriZa.Core.Models;
using ElriZa.Utilities.Extensions;
using ValbeLio.Api;
using ValbeLio.Api.Model;
using Microsoft.Extensions.Options;
using Newtonsoft.Json.Linq;
using DocumentBuilder.Services.Contracts;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using Newtonsoft.Json;
using System.Threading.Tasks;
using ElriZa.Content.Models;
using ElriZa.WriteBack.DTOs;
using ElriZa.WriteBack.Services.Contracts;

namespace ElriZa.WriteBack.Services
{
    public class WriteBackService : IWriteBackService
    {
        private IOptions<ApiSettings> _apiSettings;
        private const string DEFAULT_FILE_ID_CLIENT = "7;1";
        private const int SAME_CLASS_DISPLAY_ORDER_OFFSET = 1000;
        private const int NEW_CLASS_DISPLAY_ORDER_OFFSET = 1000000;
        private const string ISO_DATE_FORMAT = "yyyy-MM-ddTHH:mm:ss";
        private const int EVALUATE_OBJECTBYID_RETRY_THRESHOLD = 5;
        private const int EVALUATE_OBJECTBYID_RETRY_INTERVAL = 400; //in Milliseconds
        private IEngineService _engineService;
        private ISuperDiaryApiService _superDiaryApiService;
        private IMatterBuilderService _matterBuilderService;
        private readonly IRenraRiaApiService _renraRiaApiService;
        private readonly IDocsApiService _docsApiService;

        public WriteBackService(IOptions<ApiSettings> apiSettings, IEngineService engineService, ISuperDiaryApiService superDiaryApiService,
                                IMatterBuilderService matterBuilderService,
                                IRenraRiaApiService renraRiaApiService,
                                IDocsApiService docsApiService)
        {
            _apiSettings = apiSettings;
            _engineService = engineService;
            _superDiaryApiService = superDiaryApiService;
            _matterBuilderService = matterBuilderService;
            _renraRiaApiService = renraRiaApiService;
            _docsApiService = docsApiService;
        }

        public async Task<UpdateMatterValueResponse> SetValue(IUserInfo userInfo, string matterId, string sessionId,
                                                              string path, string definableTablePath, string className, JToken value,
                                                              string rootObjectId, bool SaveToServer)
        {
            var response = new UpdateMatterValueResponse();

            // Matching is case-insensitive and by substring, so any path that contains
            // "matter.criticaldates" takes the critical date route. For any other path, an empty
            // definableTablePath means nothing is written.
            if (IsPathCriticalDate(path))
            {
                await SetCriticalDateValue(userInfo, matterId, sessionId, path, value, SaveToServer);
            }
            else
            {
                response.RootObjectId = await SetDefinableTableValue(userInfo, matterId, sessionId, path, definableTablePath, className, value, rootObjectId, SaveToServer);
            }
            return response;
        }

        //second step towards simplifying SetValue method.
        public async Task<UpdateMatterValueResponse> SetValueByRootObject(IUserInfo userInfo, UpdateMatterValueRequest updateMatterValueRequest)
        {
            var response = new UpdateMatterValueResponse();
            if (IsPathCriticalDate(updateMatterValueRequest.MatterValuePath))
            {
                await SetCriticalDateValue(userInfo, updateMatterValueRequest.MatterId, updateMatterValueRequest.SessionId, updateMatterValueRequest.MatterValuePath, updateMatterValueRequest.Value, updateMatterValueRequest.SaveToServer);
            }
            else
            {
                response = await SetTableValueByRootObject(userInfo, updateMatterValueRequest);
            }
            return response;
        }

        private bool IsPathCriticalDate(string path)
        {
            if (path.ToLower().Contains("matter.criticaldates"))
                return true;
            return false;
        }

        //e.g. 'matter.criticalDates.940B88E1-86E8-4951-B6E7-A8D9BBC48785.date' to 'matter.criticalDates.940B88E1-86E8-4951-B6E7-A8D9BBC48785'
        private string GetCriticalDateObjectPath(string path)
        {
            // This assumes the path contains ".date". If it does not, LastIndexOf returns -1 and
            // Substring throws.
            return path.Substring(0, path.LastIndexOf(".date"));
        }

        //method to reduce code duplications. When provided a string, it will initialise a new PathDefinition object and return it.
        private PathDefinition GetPathDefinition(string path, string rootObjectId)
        {
            PathDefinition pathDef = new PathDefinition { Path = path };
            if (!string.IsNullOrWhiteSpace(rootObjectId))
            {
                pathDef.RootObjectId = rootObjectId;
            }

            return pathDef;
        }

        //method to get result from calc v3.
        private async Task<JToken> GetCalcResult(IUserInfo userInfo, string sessionId, string definableTablePath, string rootObjectId)
        {
            PathResult<JToken> result = null;
            ObjectResult<JToken> result2 = null;
            // If rootObjectId is given, the object is looked up by id and definableTablePath is
            // ignored. If not, the path is evaluated. The result is null when the evaluation
            // status is not "ok".
            if (string.IsNullOrWhiteSpace(rootObjectId))
            {//no need to use rootobjectid, use path.
                result = await _engineService.EvaluatePath<JToken>(new SessionContext { SessionId = sessionId }, definableTablePath, rootObjectId, true, null, userInfo.AccessToken, userInfo.TOTP);
            }
            else
            {
                result2 = await _engineService.EvaluateObjectById<JToken>(new SessionContext { SessionId = sessionId }, rootObjectId, null, null, true, userInfo.AccessToken, userInfo.TOTP);
            }

            JToken definableTableObj = null;
            if (result != null && result.Status == "ok")
                definableTableObj = result.Result;
            else if (result2 != null && result2.Status == "ok")
                definableTableObj = result2.Result;
            return definableTableObj;
        }

        /// <summary>
        /// Writes into Calc and updates the Definable Table object and path definition. Saves this to the server via API calls.
        /// </summary>
        /// <param name="userInfo"></param>
        /// <param name="matterId"></param>
        /// <param name="sessionId"></param>
        /// <param name="path"></param>
        /// <param name="definableTablePath"></param>
        /// <param name="className"></param>
        /// <param name="value"></param>
        /// <param name="rootObjectId"></param>
        /// <param name="saveToServer"></param>
        /// <returns></returns>
        /// <exception cref="ApplicationException"></exception>
        private async Task<string> SetDefinableTableValue(IUserInfo userInfo, string matterId, string sessionId, string path,
                                                      string definableTablePath, string className, JToken value,
                                                      string rootObjectId, bool SaveToServer)
        {
            //get the pathDef for write back.
            PathDefinition pathDef = GetPathDefinition(path, rootObjectId);

            if (!string.IsNullOrWhiteSpace(definableTablePath))//tag is bound to definabletable.
            {
                //get the calculation result for the rootobjectid or path in general.
                JToken definableTableObj = await GetCalcResult(userInfo, sessionId, definableTablePath, rootObjectId);
                // A null result means no table object exists yet, so a new object is created
                // instead of setting the value on an existing one.
                if (definableTableObj != null)
                {
                    //when fields are not empty, then write the value to calc and recaclculate calc result.
                    await _engineService.SetValue(sessionId, pathDef, value, userInfo.AccessToken, userInfo.TOTP);

                    //recalculate (get latest) definable table object/result.

                    definableTableObj = await GetCalcResult(userInfo, sessionId, definableTablePath, rootObjectId);
                    if (definableTableObj != null)
                    {
                        //save to the server.
                        if (SaveToServer)
                        {
                            await SaveDefinableTable(userInfo, matterId, sessionId, definableTableObj.ToString());
                        }
                    }
                }
                else
                {
                    //when fields are empty just a bunch of "" or null values
                    //construct the definable table object json, create a new object.
                    rootObjectId = await CreateObjectAndSetValue(userInfo, matterId, sessionId, path, definableTablePath,
                                                                 className, value, rootObjectId, SaveToServer);
                }
            }
            // This returns the id of a newly created object when one was made. Otherwise it
            // returns the rootObjectId that was passed in, which may be null or empty.
            return rootObjectId;
        }

        //second step towards simplifying SetValue method.
        private async Task<UpdateMatterValueResponse> SetTableValueByRootObject(IUserInfo userInfo, UpdateMatterValueRequest updateMatterValueRequest)
        {
            var response = new UpdateMatterValueResponse();
            string newRootObjectId = null;
            bool createNewRootObject = false;

            //get the calculation result for the rootobjectid or path in general.
            //Converting the value according to its data type when needed
            dynamic formattedValue = PreprocessValueBeforeUpdate(updateMatterValueRequest.Value, updateMatterValueRequest.DataType);
            if (!(string.IsNullOrWhiteSpace(updateMatterValueRequest.RootObjectId)))//when rootobject is present.
            {
                ObjectResult<JToken> definableTableObj = null;
                var pathDef = GetPathDefinition(updateMatterValueRequest.MatterValuePath, updateMatterValueRequest.RootObjectId);
                if (updateMatterValueRequest.RootObjectExpectedToExist)
                {
                    //we are expecting that the root object already exists, and we should not create a new one 

                    //retry evaluating the rootObject as it is possible that it might take time for the RootObject to reflect in calc server, even after creating the rootobject successfully.
                    definableTableObj = await EvaluateObjectByIdWithRetry(userInfo, updateMatterValueRequest);
                    response.ExpectedObjectExists = (definableTableObj != null);
                }
                else
                {
                    //the rootObject will only be created if it doesn't already exist.

                    //Evaluating with retry isn't required here, we are attempting to create a new object so we cannot retry if it doesnt exist.
                    definableTableObj = await _engineService.EvaluateObjectById<JToken>(new SessionContext { SessionId = updateMatterValueRequest.SessionId }, updateMatterValueRequest.RootObjectId, null, null, true, userInfo.AccessToken, userInfo.TOTP);
                }

                // The object counts as existing only if its result has child values. An "ok"
                // result with an empty object leads to creating a new one.
                if (definableTableObj?.Result != null && definableTableObj.Result.HasValues)
                {
                    //update 
                    newRootObjectId = updateMatterValueRequest.RootObjectId;
                    //when fields are not empty, then write the value to calc and recaclculate calc result.
                    await _engineService.SetValue(updateMatterValueRequest.SessionId, pathDef, formattedValue, userInfo.AccessToken, userInfo.TOTP);

                    //recalculate (get latest) definable table object/result.
                    definableTableObj = await _engineService.EvaluateObjectById<JToken>(new SessionContext { SessionId = updateMatterValueRequest.SessionId }, updateMatterValueRequest.RootObjectId, null, null, true, userInfo.AccessToken, userInfo.TOTP);
                    //save to the server.
                    if (updateMatterValueRequest.SaveToServer)
                    {
                        await SaveDefinableTable(userInfo, updateMatterValueRequest.MatterId, updateMatterValueRequest.SessionId, definableTableObj.Result.ToString());
                    }
                }
                else
                {
                    // When the object was expected to exist but could not be found, nothing is
                    // created. RootObjectId in the response then stays null, and
                    // ExpectedObjectExists tells the caller why.
                    createNewRootObject = !updateMatterValueRequest.RootObjectExpectedToExist;
                }
            }
            else
            {
                createNewRootObject = true;
            }


            if (createNewRootObject)
            {
                //when fields are empty just a bunch of "" or null values
                //construct the definable table object json, create a new object.
                newRootObjectId = await CreateObjectAndSetValue(userInfo, updateMatterValueRequest.MatterId, updateMatterValueRequest.SessionId,
                                                                updateMatterValueRequest.MatterValuePath, updateMatterValueRequest.DefinableTablePath,
                                                                updateMatterValueRequest.DefinableTableClassName, formattedValue,
                                                                updateMatterValueRequest.RootObjectId, updateMatterValueRequest.SaveToServer,
                                                                updateMatterValueRequest.DisplayOrder);
            }

            // To make sure that there is a valid Root Object Id
            response.RootObjectId = newRootObjectId;

            return response;
        }

        private async Task<ObjectResult<JToken>> EvaluateObjectByIdWithRetry(IUserInfo userInfo, UpdateMatterValueRequest updateMatterValueRequest)
        {
            ObjectResult<JToken> result = null;
            int iteration = 0;
            // Retries up to 5 times with a 400 ms pause between tries, so a missing object blocks
            // for about 2 seconds in total. Thread.Sleep blocks the calling thread rather than
            // awaiting. If every try fails, the result is null and the caller reports
            // ExpectedObjectExists as false.
            while (iteration < EVALUATE_OBJECTBYID_RETRY_THRESHOLD)
            {
                var definableTableObj = await _engineService.EvaluateObjectById<JToken>(new SessionContext { SessionId = updateMatterValueRequest.SessionId }, updateMatterValueRequest.RootObjectId, null, null, true, userInfo.AccessToken, userInfo.TOTP);
                // A status of "ok" with an empty result still counts as not found, because a newly
                // created object may not show its fields yet.
                if (definableTableObj.Status == "ok" && definableTableObj.Result.HasValues)
                {
                    result = definableTableObj;
                    break;
                }

                //iteration not successful, need to retry
                System.Threading.Thread.Sleep(EVALUATE_OBJECTBYID_RETRY_INTERVAL);
                iteration++;
            }

            return result;
        }

        /// <summary>
        /// Updates Description value of the default field id as per output from CalcV3 before saving DT to the server
        /// </summary>
        /// <param name="userInfo"></param>
        /// <param name="sessionId"></param>
        /// <param name="definableTable"></param>
        /// <returns></returns>
        /// <exception cref="ApplicationException"></exception>
        private async Task SaveDefinableTable(IUserInfo userInfo, string matterId, string sessionId, string definableTable)
        {
            // The description must be filled in before saving, so the stored table carries the
            // label that calc worked out from its layout.
            var definableTableObject = JObject.Parse(definableTable);
            //get description of the default field from Design server if present and set it.
            definableTableObject = await SetDescription(userInfo, sessionId, definableTableObject);

            await SaveDefinableTableToServer(userInfo, matterId, definableTableObject.ToString());
        }

        private async Task<bool> SetCriticalDateValue(IUserInfo userInfo, string matterId, string sessionId, string path, JToken value, bool SaveToServer)
        {
            try
            {
                //convert date from input date format (corresponding to the culture) to ISO date string
                string dateValueString = ConvertDateToISODateString(value.ConvertToString());
                // The date is written to calc in ISO form before the parent object is read back.
                // The object sent to the diary therefore holds the new date.
                await _engineService.SetValue(sessionId, new PathDefinition { Path = path }, new JValue(dateValueString), userInfo.AccessToken, userInfo.TOTP);
                JObject options = new JObject();

                //get critical date object
                string criticalDateObjectPath = GetCriticalDateObjectPath(path);
                PathResult<JToken> result2 = await _engineService.EvaluatePath<JToken>(new SessionContext { SessionId = sessionId }, criticalDateObjectPath, null, isoDateFormat: true, options, userInfo.AccessToken, userInfo.TOTP);
                if (result2.Status == "ok")
                {
                    if (SaveToServer)
                    {
                        JObject criticalDateObject = JObject.Parse(result2.Result.ToString());
                        // This assumes the evaluated critical date object has an "id" property.
                        // Without it, ToString on null throws.
                        string criticalDateId = criticalDateObject.GetValue("id").ToString();
                        SaveCriticalDateRequest saveCriticalDateRequest = new SaveCriticalDateRequest
                        {
                            MatterId = matterId,
                            CriticalDateObject = criticalDateObject,
                            CriticalDateId = criticalDateId
                        };

                        await _superDiaryApiService.SaveCriticalDate(userInfo, saveCriticalDateRequest);
                    }
                }
                else
                {
                    throw new ApplicationException(string.Format("Failed to save Critical Date. Call to CalcV3 EvaluatePath failed. Error:{0}", result2.Error));
                }
            }
            catch (Exception)
            {
                throw;
            }
            return true;
        }

        private async Task<JObject> SetDescription(IUserInfo userInfo, string sessionId, JObject definableTableObject)
        {
            JObject matterObject = await _engineService.GetExecutionContextObject<JObject>(sessionId, ObjectType.Matter, userInfo.AccessToken, userInfo.TOTP, false, false);
            //get the needed passed-in parameters from definable table object.
            string matterTypeId = matterObject.SelectToken("matter.matterTypeId").ToString();
            string matterState = matterObject.SelectToken("matter.state").ToString();
            string tableId = definableTableObject.SelectToken(".__tableId").ToString();
            int fileOrder = 0;
            Int32.TryParse(definableTableObject.SelectToken(".__fileOrder").ToString(), out fileOrder);

            //evaluate the actual description String
            string description = String.Empty;

            var layout = await _renraRiaApiService.GetLayout(userInfo.AccessToken, tableId, matterTypeId, matterState);
            if (layout != null && !string.IsNullOrWhiteSpace(layout.DescriptionFieldId))
            {
                FieldResult<JToken> descriptionFieldValue = await _engineService.EvaluateField<JToken>(new SessionContext { SessionId = sessionId }
                    , new FieldDefinition { FieldId = layout.DescriptionFieldId, TableId = tableId, FileOrder = fileOrder }
                    , false, null, userInfo.AccessToken, userInfo.TOTP);

                if (descriptionFieldValue.Status == "ok")
                {
                    description = descriptionFieldValue.Result.ToString();
                }
            }

            //set it in the object before returning.
            definableTableObject[@"__description"] = description;
            return definableTableObject;
        }

        //Set value on server
        private async Task<string> CreateObjectAndSetValue(IUserInfo userInfo, string matterId, string sessionId, string path, string definableTablePath, string className, dynamic value, string rootObjectId, bool SaveToServer, int displayOrder = 0)
        {
            //construct the definable table object
            JObject definableTableObject = null;
            if (!string.IsNullOrWhiteSpace(rootObjectId))
            {
                // A preset id makes calc create the object under the given rootObjectId instead of
                // generating one. The id is put into the JSON text as it is.
                definableTableObject = JObject.Parse("{ \"id\":\"" + rootObjectId + "\" }");
            }
            else
            {
                definableTableObject = JObject.Parse("{}");
            }

            //create a new object of type definable table.
            var definableTable = await CreateObject(userInfo, sessionId, className, ObjectType.DefinableTable, definableTableObject, displayOrder);

            // The id used from here on is the __id that calc assigned, which is what gets returned
            // to the caller.
            rootObjectId = definableTable.SelectToken(".__id").ToString();

            //get the pathDef for write back.
            PathDefinition pathDef = GetPathDefinition(path, rootObjectId);

            //write back using calc v3 for this tag as we know the path.
            await _engineService.SetValue(sessionId, pathDef, value, userInfo.AccessToken, userInfo.TOTP);

            //recalculate for this definabletable path.
            PathResult<JToken> result = await _engineService.EvaluatePath<JToken>(new SessionContext { SessionId = sessionId }, definableTablePath, null, true, null, userInfo.AccessToken, userInfo.TOTP);

            if (result.Status == "ok")
            {
                if (SaveToServer)
                {
                    await SaveDefinableTable(userInfo, matterId, sessionId, result.Result.ToString());
                }
            }
            else
            {
                throw new ApplicationException(string.Format("Failed to save definable table. Call to  CalcV3 EvaluatePath failed. Error:{0}", result.Error));
            }
            return rootObjectId;
        }

        private async Task<JObject> CreateObject(IUserInfo userInfo, string sessionId, string className, ObjectType objType, JObject presetOptions, int displayOrder = 0)
        {
            int realDisplayOrder = 0;
            // Zero or a negative value means "not supplied", and the order is worked out from
            // existing objects. Any positive value is used as given.
            if (displayOrder <= 0)
            {
                realDisplayOrder = await GetDisplayOrder(userInfo, sessionId, className);
            }
            else
            {
                realDisplayOrder = displayOrder;
            }

            JObject options = new JObject
            {
                ["class"] = className,
                ["displayOrder"] = realDisplayOrder
            };

            //merge configParam with defaultParam to get the final finalParam.
            options.Merge(presetOptions);

            return await _engineService.NewObject<JObject>(sessionId, objType, options, userInfo.AccessToken, userInfo.TOTP);
        }

        public async Task<JObject> NewObject(IUserInfo userInfo, string matterId, string sessionId, string className, JObject value, bool saveToServer)
        {
            JObject definableTableObject = JObject.Parse("{}");
            JObject newObject = await CreateObject(userInfo, sessionId, className, ObjectType.DefinableTable, definableTableObject);
            // Caller values are merged over the object calc created. The object's __id therefore
            // stays unless the caller's value has its own __id.
            newObject.Merge(value);
            await _engineService.UpdateObject(sessionId, newObject, userInfo.AccessToken, userInfo.TOTP);
            if (saveToServer)
            {
                await SaveDefinableTable(userInfo, matterId, sessionId, newObject.ToString());
            }
            return newObject;
        }

        //this method creates a new matter card object in calc V3 from the provided JObject
        //and returns the card group with the values calculated by calc.
        public async Task<ZalraRo> NewMatterCardObject(IUserInfo userInfo, string matterId, string sessionId, string className, string cardId, JObject matterCard, bool saveToServer)
        {
            ZalraRo relevantCardGroup = matterCard.ToObject<ZalraRo>();

            //creates a matterCard object in calc.
            JObject preCalcOptions = JObject.Parse($"{{ 'cardId': '{cardId}', 'displayOrder': {relevantCardGroup.DisplayOrder}, 'class': '{className}' }}");
            JObject newObject = await _engineService.NewObject<JObject>(sessionId, ObjectType.MatterCard, preCalcOptions, userInfo.AccessToken, userInfo.TOTP);
            // The new card is linked to its source card through __inherited, in a second update
            // after creation, because calc assigns __id in NewObject.
            JObject preCalcObject = JObject.Parse("{'__inherited' : '" + cardId + "'}");
            newObject.Merge(preCalcObject);
            await _engineService.UpdateObject(sessionId, newObject, userInfo.AccessToken, userInfo.TOTP);

            // set the Json object Id
            relevantCardGroup.ObjectId = newObject.Property("__id").Value.ToString();

            return await GetCalculatedZalraRo(userInfo, sessionId, relevantCardGroup);
        }

        public async Task<ZalraRo> UpdateMatterCardObject(IUserInfo userInfo, string matterId, string sessionId, string className, string cardId, JObject matterCard, bool saveToServer)
        {
            ZalraRo relevantCardGroup = matterCard.ToObject<ZalraRo>();

            //updates a matterCard object in calc.
            string objectId = matterCard.Property("objectId").Value.ToString();
            var displayOrder = matterCard.Property("displayOrder").Value;
            var cardIdPassedIn = matterCard.Property("cardId").Value.ToString();
            // __inherited is taken from the cardId argument, not the cardId property of the card
            // JSON. The card JSON must contain objectId and displayOrder, or Property(...).Value
            // throws.
            JObject updateObject = JObject.Parse($"{{'__id' : '{objectId}', '__inherited': '{cardId}', '__displayOrder': {displayOrder}}}");
            await _engineService.UpdateObject(sessionId, updateObject, userInfo.AccessToken, userInfo.TOTP);

            return await GetCalculatedZalraRo(userInfo, sessionId, relevantCardGroup);
        }

        public async Task<bool> RemoveMatterCardObject(IUserInfo userInfo, string matterId, string sessionId, string objectId, bool saveToServer)
        {
            try
            {
                //first get the matter card object.
                ObjectResult<JToken> result = await _engineService.EvaluateObjectById<JToken>(new SessionContext { SessionId = sessionId }, objectId, false, true, false, userInfo.AccessToken, userInfo.TOTP);

                if (result.Status == "ok")
                {
                    var dtObject = result.Result;
                    JObject matterCardObject = JObject.Parse(dtObject.ToString());
                    //now remove the matter card.
                    await _engineService.RemoveObject(sessionId, objectId, userInfo.AccessToken, userInfo.TOTP);

                    return true;
                }
                else
                {
                    //when we fail to evaluate the object, it has no value or is empty.
                    //so it is the same as a missing matter card.
                    return false;
                }
            }
            catch (Exception)
            {
                return false;
            }
        }

        private async Task<ZalraRo> GetCalculatedZalraRo(IUserInfo userInfo, string sessionId, ZalraRo preCalcGroup)
        {
            // The session id is put into JSON text and bound to SessionContext through
            // Newtonsoft's case-insensitive property matching.
            SessionContext context = JObject.Parse("{'sessionId' : '" + sessionId + "'}").ToObject<SessionContext>();
            string[] paths = new string[] { "__description", "__displayOrder", "__inherited", "addressStreet.across" };
            // All four paths are evaluated against the new object's id. Values on the card group
            // are overwritten only for paths that come back. Path names not listed here are
            // ignored.
            PathResult<JToken>[] results = await _engineService.EvaluatePaths<JToken>(context, paths.ToArray(), preCalcGroup.ObjectId, false, null, userInfo.AccessToken, userInfo.TOTP);

            foreach (var result in results)
            {
                switch (result.Path)
                {
                    case "__description":
                        preCalcGroup.Description = result.Result.ToObject<string>();
                        break;
                    case "__displayOrder":
                        preCalcGroup.DisplayOrder = result.Result.ToObject<int>();
                        break;
                    case "__inherited":
                        preCalcGroup.CardId = result.Result.ToObject<string>();
                        break;
                    case "addressStreet.across":
                        preCalcGroup.AdditionalDescription = result.Result.ToObject<string>();
                        break;
                    default:
                        break;
                }
            }

            return preCalcGroup;
        }

        public async Task<string> NewMatterObject(IUserInfo userInfo, string sessionId, JObject card, JObject matterBasic, string matterTypeId, string defaultFileId)
        {
            //Eagerly generate matter GUID:
            string matterGUID = Guid.NewGuid().ToString();
            var matterGUIDObj = new
            {
                id = matterGUID
            };

            matterBasic.Merge(JObject.FromObject(matterGUIDObj));

            //Call internal method to create IM from initialising matter method
            string result = await _matterBuilderService.InitialisingMatter(userInfo, sessionId, card, matterBasic, matterTypeId);

            // An empty result from the builder stops the process before anything is saved.
            if (string.IsNullOrWhiteSpace(result))
                throw new Exception("Matter could not be created.");

            //Save new Matter (IM to M):
            try
            {
                await UpdateMatterObjectById(userInfo, sessionId, matterGUID, defaultFileId);
                return matterGUID;
            }
            catch (Exception ex)
            {
                // The original exception is wrapped as text, so callers see a plain Exception with
                // the full details in its message.
                throw new Exception(ex.ToString());
            }


        }

        public async Task<string> UpdateMatterObjectById(IUserInfo userInfo, string sessionId, string matterId, string defaultFileId)
        {
            // The save call sends the firm as clientId and the access token as apiKey, along with
            // the matter id and default file id.
            var saveMObject = new
            {
                id = matterId,
                clientId = userInfo.FirmId,
                apiKey = userInfo.AccessToken,
                defaultFileId = defaultFileId
            };

            try
            {
                await _engineService.UpdateExecutionContext<string>(sessionId, saveMObject, userInfo.AccessToken, userInfo.TOTP);
                return matterId;
            }
            catch (Exception ex)
            {
                throw new Exception(ex.ToString());
            }
        }


        public async Task<string> UpdateMatterObject(IUserInfo userInfo, string sessionId, JObject value, string defaultFileId)
        {
            //1) get the matter json. (so that you can add the incoming json to it (matter) and save matter back)

            //could be heavy for calc machine. the bigger the matter the heavier the payload of the request. We need another method to get the matter that is a little lighter on the server (calc cpu)
            //Or (necessity implies) we need to use cache more often than we currently are.
            JObject execCtxObj = await _engineService.GetExecutionContextObject<JObject>(sessionId, ObjectType.Matter, userInfo.AccessToken, userInfo.TOTP, false, false);
            // The incoming values are merged over the current matter, so keys not in the value are
            // kept. Newtonsoft's default merge concatenates arrays rather than replacing them.
            execCtxObj.Merge(value);
            // The matter JSON is inserted as raw text, and defaultFileId is placed inside single
            // quotes. A quote in defaultFileId breaks the parse.
            JObject merged = JObject.Parse($"{{'matterJSON': {execCtxObj}, 'defaultFileId': '{defaultFileId}'}}");
            return await _engineService.UpdateExecutionContext<string>(sessionId, merged, userInfo.AccessToken, userInfo.TOTP);
        }


        public async Task<string> UpdateMatterJson(IUserInfo userInfo, string sessionId)
        {
            JObject updatedMatterJsonObj = await _engineService.GetExecutionContextObject<JObject>(sessionId, ObjectType.Matter, userInfo.AccessToken, userInfo.TOTP, true, true);

            updatedMatterJsonObj = ValidateMatterJson(updatedMatterJsonObj);

            await SaveMatterPackage(userInfo, updatedMatterJsonObj);
            return String.Empty;
        }

        private JObject ValidateMatterJson(JObject matterJson)
        {
            // Builds the list of card ids that at least one matter card inherits from. A matter
            // card without __inherited throws when ToString is called on null.
            List<string> inheritedFromCardIds = matterJson["matterCards"].GroupBy(mc => mc["__inherited"]).Select(g => g.First()["__inherited"].ToString()).ToList();

            // The loop walks backwards so that Remove does not shift the indexes still to be
            // visited. Cards that no matter card inherits from are dropped.
            for (int i = matterJson["cards"].Count() - 1; i >= 0; i--)
            {
                var card = matterJson["cards"][i];
                if (!inheritedFromCardIds.Contains(card["__id"].ToString()))
                {
                    card.Remove();
                }
            }

            // Keeps the first table for each __id. Contains compares by reference, so later
            // duplicates with the same __id are removed.
            List<JToken> listOfDefinableTables = matterJson["definableTables"].GroupBy(dt => dt["__id"]).Select(g => g.First()).ToList();

            for (int i = matterJson["definableTables"].Count() - 1; i >= 0; i--)
            {
                var dt = matterJson["definableTables"][i];
                if (!listOfDefinableTables.Contains(dt))
                {
                    dt.Remove();
                }
            }

            return matterJson;
        }

        //as per calc v3 (calc side code), we should increment display order by 1000, so that no other displayorder matches it.
        //of all classes with the given, find the highest displayorder. then increment by 1000, then assign this to the newly created object.
        //if the object with the maximum displayorder is not present, increment by 1000 and return.
        private async Task<int> GetDisplayOrder(IUserInfo userInfo, string sessionId, string className)
        {
            //design engine to extract the Table with the name matching the class
            TableQueryDTO table = await _renraRiaApiService.GetTableByClassName(userInfo.AccessToken, className);

            // A class name such as "Party" gives "matter.partyList". Only the first letter is
            // lowercased.
            string path = getListPath(className);

            //to calculate, we need read access. don't create excess data or big data in order to get the new display order. use the path for class instead.
            //get all objects with className, sort by displayorder, get the last object's displayorder increment (default) by 1.

            PathResult<object> result = await _engineService.EvaluatePath<object>(new SessionContext { SessionId = sessionId }, path, "", false, null, userInfo.AccessToken, userInfo.TOTP);

            if (result.Status == "ok")
            {
                var jo = JToken.Parse(result.Result.ToString());
                List<JObject> objects = new List<JObject>();
                // A single object result is treated as a list of one. Any other token type counts
                // as no objects and falls through to the new-class or zero case.
                if (jo.Type == JTokenType.Array)
                {
                    objects = jo.ToObject<List<JObject>>();
                }
                else if (jo.Type == JTokenType.Object)
                {
                    objects.Add(jo.ToObject<JObject>());
                }
                

                // Check any object exist with matching tableId or className
                if (objects.Any())
                {
                    int displayOrder = 0;
                    foreach (JObject obj in objects)
                    {
                        JToken dValue;
                        int dVal;
                        if (obj.TryGetValue("__displayOrder", out dValue))
                        {
                            if (int.TryParse(dValue.ToString(), out dVal) && dVal > displayOrder)
                            {
                                displayOrder = dVal;
                            }
                        }
                    }
                    // The new object goes 1000 past the highest order found for this class. If no
                    // object has a parseable __displayOrder, the result is 1000. E.g. orders 1000
                    // and 3000 give 4000.
                    displayOrder += SAME_CLASS_DISPLAY_ORDER_OFFSET;
                    return displayOrder;
                }
            }
            if (table != null)
            {
                //if there are no items with the given tableId, increment by 1000 relative to the objects within the matter, according to the columns for the class
                return await GetDisplayOrderForNewClass(userInfo, sessionId, className, table.Id);
            }
            else
            {
                // With no existing objects and no design table for the class, the order is 0.
                return 0;
            }
        }

        private async Task<int> GetDisplayOrderForNewClass(IUserInfo userInfo, string sessionId, string className, string tableId)
        {
            //there are no objects with the provided className, and a new class is being added.
            JObject matterObject = await _engineService.GetExecutionContextObject<JObject>(sessionId, ObjectType.Matter, userInfo.AccessToken, userInfo.TOTP, false, false);

            //1. Check whether any emtpy definable tables exist in the matter with the `tableId`
            int displayOrder = GetDisplayOrderFromEmptyDefinables(matterObject, tableId);
            // A placeholder order already reserved for this table in the matter is reused as is,
            // with no offset added.
            if (displayOrder != -1)
            {
                return displayOrder;
            }

            //2. Default to current behaviour by the server if the `tableId` empty definable table is not found.
            int maxDisplayOrder = 0;
            PathResult<object> result = await _engineService.EvaluatePath<object>(new SessionContext { SessionId = sessionId }, "matter.definableTableList", "", false, null, userInfo.AccessToken, userInfo.TOTP);
            if (result.Status == "ok")
            {
                List<JToken> definableTableList = JArray.Parse(result.Result.ToString()).ToList();
                if (definableTableList.Count > 0)
                {
                    foreach (JObject definableTable in definableTableList)
                    {
                        int curDisplayOrder = 0;
                        // Every entry must have __displayOrder, because GetValue returns null
                        // otherwise and ToString throws. Values that do not parse are skipped.
                        if (Int32.TryParse(definableTable.GetValue("__displayOrder").ToString(), out curDisplayOrder)
                            && curDisplayOrder > maxDisplayOrder)
                        {
                            maxDisplayOrder = curDisplayOrder;
                        }
                    }
                }
            }

            //If no definable table exists, then we should query the card groups also to ensure no overlap between order numbers
            maxDisplayOrder = Math.Max(maxDisplayOrder, GetMaxDisplayOrderFromMatter(matterObject));

            // Rounds the highest existing order up to the next multiple of 1,000,000, then adds
            // 1000, so a new class starts in its own block past every table and card. E.g. a max
            // of 2,345,678 gives (2 + 1) * 1,000,000 + 1000 = 3,001,000; a max of 0 gives
            // 1,001,000. Integer division truncates, so an exact multiple still moves up one
            // block: 2,000,000 gives 3,001,000.
            return ((maxDisplayOrder / NEW_CLASS_DISPLAY_ORDER_OFFSET) + 1) * NEW_CLASS_DISPLAY_ORDER_OFFSET + SAME_CLASS_DISPLAY_ORDER_OFFSET;
        }

        public int GetMaxDisplayOrderFromMatter(JObject matterObject)
        {
            //3. Need to check other lists also (cards list) since the default software uses a mix of cards and definable to calculate their order values
            return Math.Max(Math.Max(Math.Max(-1,
                GetMaxDisplayOrderFromList(matterObject, "emptyDefinableTables", "order")),
                GetMaxDisplayOrderFromList(matterObject, "matterCards", "__displayOrder")),
                GetMaxDisplayOrderFromList(matterObject, "emptyCardRoles", "order"));

        }

        private int GetMaxDisplayOrderFromList(JObject matterObject, string listName, string displayOrderColumnName)
        {
            int maxDisplayOrder = -1;
            try
            {
                List<JObject> itemList = matterObject.GetValue(listName).ToObject<List<JObject>>();

                if (itemList != null && itemList.Count > 0)
                {
                    // An entry whose order column does not parse counts as -1, so it can never
                    // raise the maximum. If the column is missing, GetValue returns null and
                    // ToString throws. The catch below then makes the whole list count as -1.
                    int currentDisplayOrder = itemList.Max(i =>
                    {
                        int order;
                        return Int32.TryParse(i.GetValue(displayOrderColumnName).ToString(), out order) ? order : -1;
                    });
                    if (currentDisplayOrder > maxDisplayOrder)
                    {
                        return currentDisplayOrder;
                    }
                }
            }
            catch (Exception ex) { }
            return maxDisplayOrder;
        }

        private int GetDisplayOrderFromEmptyDefinables(JObject matterObject, String tableId)
        {
            int displayOrder = -1;

            try
            {
                // Only the first empty definable table with a matching tableId is used. If its
                // "order" is missing or not an int, the result is -1, which tells the caller to
                // fall back to the block calculation. A missing "emptyDefinableTables" list throws
                // here and also ends as -1.
                JObject emptyDefinableTable = matterObject.GetValue("emptyDefinableTables").ToObject<List<JObject>>()
                    .FirstOrDefault(i => i.GetValue("tableId").ToString() == tableId);
                JToken orderValue;

                if (emptyDefinableTable != null && emptyDefinableTable.TryGetValue("order", out orderValue)
                    && Int32.TryParse(orderValue.ToString(), out displayOrder))
                {
                    return displayOrder;
                }
            }
            catch (Exception ex) { }

            return displayOrder;
        }

        private string getCamelCase(string className)
        {
            // A name of one character is returned as it is, not lowercased. A null name throws.
            if (className.Length > 1)
            {
                return char.ToLowerInvariant(className[0]) + className.Substring(1);
            }
            else
            {
                return className;
            }
        }

        private string getListPath(string className)
        {
            var path = "matter." + getCamelCase(className) + "List";
            return path;
        }

        public async Task RemoveObject(IUserInfo userInfo, string matterId, string sessionId, string objectId, bool saveToMatter = true)
        {
            //first get the definable table object. (it is required to get tableid and displayOrder which are tags in calc).
            ObjectResult<JToken> result = await _engineService.EvaluateObjectById<JToken>(new SessionContext { SessionId = sessionId }, objectId, false, true, false, userInfo.AccessToken, userInfo.TOTP);

            if (result.Status == "ok")
            {
                var dtObject = result.Result;
                JObject definableTableObject = JObject.Parse(dtObject.ToString());
                //now remove the definable table.
                await _engineService.RemoveObject(sessionId, objectId, userInfo.AccessToken, userInfo.TOTP);

                // Both values are read from the copy taken before removal. They must be present,
                // or ToString throws after the calc object has already been removed.
                String tableId = definableTableObject.GetValue("__tableId").ToString();
                String displayOrder = definableTableObject.GetValue("__displayOrder").ToString();

                if (saveToMatter)
                {
                    await DeleteDefinableTableToServer(userInfo, matterId, tableId, displayOrder);
                }
            }
        }

        public async Task<bool> UpdateObject(IUserInfo userInfo, string matterId, string sessionId, string objectId, JObject value, bool saveToServer)
        {
            //first get the definable table object. (it is required to get changes will be merged with this object).
            ObjectResult<JToken> result = await _engineService.EvaluateObjectById<JToken>(new SessionContext { SessionId = sessionId }, objectId, false, true, true, userInfo.AccessToken, userInfo.TOTP);

            if (result.Status == "ok")
            {
                var dtObject = result.Result;
                JObject existingDT = JObject.Parse(dtObject.ToString());
                // The caller's values override the stored object's fields. Newtonsoft's default
                // merge concatenates arrays.
                existingDT.Merge(value);
                //now store the definable table (go ahead and save it to calc storage).
                await _engineService.UpdateObject(sessionId, existingDT, userInfo.AccessToken, userInfo.TOTP);

                if (saveToServer)
                {
                    // save DT to server after computing the final JSON object
                    await SaveDefinableTable(userInfo, matterId, sessionId, existingDT.ToString());
                }
                return true;
            }
            else
            {
                return false;
            }
        }

        public async Task<bool> UpdateObjects(IUserInfo userInfo, string matterId, string sessionId, JObject[] values, bool saveToServer)
        {
            // Without a server save, all values go to calc in one batch call, and any failure is
            // reported as false.
            if (!saveToServer)
            {
                try
                {
                    await _engineService.UpdateObjects<JObject>(sessionId, values, userInfo.AccessToken, userInfo.TOTP);
                    return true;
                }
                catch (Exception e)
                {
                    return false;
                }
            }

            var completedSuccessfully = new List<bool>();

            // With a server save, objects are updated one at a time in order, and one failure does
            // not stop the rest. The result is true only if every update succeeds. An empty array
            // gives true.
            foreach (var value in values)
            {
                // Each value must carry __id, which selects the object to merge into.
                completedSuccessfully.Add(await UpdateObject(userInfo, matterId, sessionId, Convert.ToString(value["__id"]), value, saveToServer));
            }

            if (completedSuccessfully.FindAll(x => x == true).Count == values.Length)
            {
                return true;
            }

            return false;
        }

        private async Task<string> SaveDefinableTableToServer(IUserInfo userInfo, string matterId, string definableTable)
        {
            try
            {
                //save definable table to the server.
                var result = await _docsApiService.SaveDefinableTable(userInfo.AccessToken, matterId, definableTable);
                return result;
            }
            catch (Exception)
            {
                throw;
            }
        }

        private async Task DeleteDefinableTableToServer(IUserInfo userInfo, string matterId, string tableId, string order)
        {
            try
            {
                //delete definable table from the server.
                await _docsApiService.DeleteDefinableTable(userInfo.AccessToken, matterId, tableId, order);
            }
            catch (Exception)
            {
                throw;
            }
        }

        private async Task UpdateAllCriticalDates(IUserInfo userInfo, string sessionId)
        {
            var criticalDateResults = await _engineService.EvaluatePaths<JToken>(new SessionContext { SessionId = sessionId }, new string[] { "matter.criticalDates" }, null, false, null, userInfo.AccessToken, userInfo.TOTP); //1. Get all critical date objects

            // An empty matter id is sent with every critical date saved from here.
            var matterId = ""; //we may change to get matterid from matterbasic tag, but for now (until we need it) just set it as empty.
            foreach (PathResult<JToken> criticalDateResult in criticalDateResults)
            {
                if (criticalDateResult.Status == "ok")
                {
                    await UpdateCriticalDate(userInfo, criticalDateResult, matterId);
                }
            }
        }

        private async Task UpdateCriticalDate(IUserInfo userInfo, PathResult<JToken> criticalDateResult, string matterId)
        {
            //pull out the updated date from the object
            JObject criticalDateObject = JObject.Parse(criticalDateResult.Result.ToString());
            string criticalDateId = criticalDateObject.GetValue("id").ToString();
            string criticalDate = criticalDateObject.GetValue("date").ToString();
            // The date is converted to ISO form before sending. An empty or missing date becomes
            // null.
            criticalDateObject["date"] = ConvertDateToISODateString(criticalDate);
            //save it to the diary service
            SaveCriticalDateRequest saveCriticalDateRequest = new SaveCriticalDateRequest
            {
                MatterId = matterId,
                CriticalDateObject = criticalDateObject,
                CriticalDateId = criticalDateId
            };

            await _superDiaryApiService.SaveCriticalDate(userInfo, saveCriticalDateRequest);
        }

        private async Task<string> SaveMatterPackage(IUserInfo userInfo, object matterPackageData)
        {
            return await _docsApiService.SaveMatterPackage(userInfo.AccessToken, matterPackageData);
        }

        string ConvertDateToISODateString(string inputDate)
        {
            // Null or empty input gives null, so an empty date is cleared instead of failing to
            // parse.
            if (string.IsNullOrEmpty(inputDate))
                return null;

            var culture = CultureInfo.GetCultureInfo(_apiSettings.Value.Culture);
            // Parsing uses the configured culture, so "09/03/2022" means 9 March under en-GB and 3
            // September under en-US. Text that cannot be parsed throws FormatException.
            return Convert.ToDateTime(inputDate, culture).ToString(ISO_DATE_FORMAT);
        }

        /// <summary>
        /// Generic method to execute rules based on tag datatype before updating values to DT
        /// </summary>
        /// <param name="inputValue"></param>
        /// <param name="dataType"></param>
        /// <returns></returns>
        private object PreprocessValueBeforeUpdate(JToken inputValue, string dataType)
        {
            object outputValue = null;
            // The data type match is case-insensitive. A null data type falls through to the
            // default case, and the value is passed on unchanged.
            switch (dataType?.ToLower())
            {
                case "shorttext":
                case "longtext":
                    //value is always retrieved as string for "ShortText" or "LongText"
                    outputValue = inputValue.Value<string>();
                    break;
                case "number":
                    // value is sometimes received as string from DT binding and sometimes as number, which can include "" empty string
                    // so use explicit conversion to int32, else fallback to original value
                    int val;
                    // Only whole numbers in the int32 range are converted. Anything else, such as
                    // "", "1.5" or a value that overflows, is passed through as the original
                    // value.
                    outputValue = Int32.TryParse(inputValue.Value<string>(), out val) ? val : inputValue.Value<object>();
                    break;
                case "date":
                    // value for DateFixed tags is always retrieved as dd-MMM-yyyy eg ^09-03-2022
                    // default behaviour is to write that directly to DT without conversion
                    // we need to always write dates in the format yyyy-MM-ddTHH:mm:ss into the DT to avoid issues 
                    // e.g. in scenarios where we've set a dateFixed to empty and then calc might not handle a mix of empty and dd-MMM-yyyy date strings well
                    // so convert the value to ISO date format before writing it into DT
                    outputValue = ConvertDateToISODateString(inputValue.ConvertToString());
                    break;
                case "boolean":
                    bool boolVal;
                    // Anything that does not parse as a boolean, including empty text, becomes
                    // false.
                    outputValue = bool.TryParse(inputValue.Value<string>(), out boolVal) ? boolVal : false;
                    break;
                default:
                    // eg object,array,null
                    outputValue = inputValue;
                    break;
            }

            return outputValue;
        }
    }
}
