using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using BrataNia.Client.Sync.Requests;
using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Repositories
{
    internal class RequestFactory
    {
        /// <summary>
        /// used to create an instance of a request based on the request type and serializer
        /// this is also useful when the DB is used instead of the queue system, the model data will be fetched from the db through
        /// the serializer pattern and therefore using this factory will ensure generic logic is applied
        /// </summary>
        /// <param name="requestXml"></param>
        /// <returns></returns>
        public Request Create(XElement requestXml)
        {
            // is this a valid action
            string actionString = XmlHelper.GetAttr<string>(requestXml, "Action");
            // Checked by exact name so that Enum.Parse below never throws; unknown or missing
            // actions become BadRequestException, which callers send to Poison.
            if (!Enum.GetNames(typeof(RequestAction)).ToList().Contains(actionString))
            {
                throw new BadRequestException("Unknown request action " + actionString);
            }

            RequestAction action = (RequestAction) Enum.Parse(typeof (RequestAction), actionString);
            
            //read the hash, if it exists
            //  If we are doing a restart, then we are skipping this because the hash is not computed
            if (action != RequestAction.Restart)
                RenteFen.Client.Common.Utils.HashHelper.Validate(requestXml);

            //serialize the xml
            if (serializers.ContainsKey(action))
            {
                return serializers[action].Deserialize(requestXml);
            }
            
            // An action that exists in the enum but has no entry in the table below fails here, so
            // each new RequestAction needs a serializer registered.
            throw new InvalidOperationException("no serializer registered for action " + action);
        }

        /// <summary>
        /// One shared serializer per action; each creates a new request instance per call.
        /// </summary>
        private static readonly IDictionary<RequestAction, AbstractRequestSerializer> serializers = new Dictionary<RequestAction, AbstractRequestSerializer>
        {
            {RequestAction.DeleteRecord, new RequestSerializer<DeleteRecordRequest>()},
            {RequestAction.DownloadFile, new RequestSerializer<DownloadFileRequest>()},
            {RequestAction.DownloadRecord, new RequestSerializer<GetRecordRequest>()},
            {RequestAction.FullUpdate, new RequestSerializer<ResyncRequest>()},
            
            //authentication
            {RequestAction.Authenticate, new RequestSerializer<AuthenticationRequest>()},
            
            //list
            {RequestAction.RemoveFromList, new RequestSerializer<RemoveFromListRequest>()},
            {RequestAction.AddToList, new RequestSerializer<AddToListRequest>()},
            {RequestAction.SaveSearchTermsAcceptance, new RequestSerializer<SaveSearchTermsAcceptanceRequest>()},
            
            //subscription
            {RequestAction.SubscribeMatter, new RequestSerializer<SubscribeMatterRequest>()},
            {RequestAction.SubscribeCard, new RequestSerializer<SubscribeCardRequest>()},
            {RequestAction.SubscribePerson, new RequestSerializer<SubscribePersonRequest>()},
            
            //sync options
            {RequestAction.Reconfig, new RequestSerializer<ReconfigRequest>()},
            {RequestAction.UpdateBranchInfo, new RequestSerializer<UpdateBranchInfoRequest>()},
            
              //sync options
            {RequestAction.MoveSearchToMatter, new RequestSerializer<MoveSearchToMatterRequest>()},
            
            //report
            {RequestAction.GetTimesheetData, new RequestSerializer<GetTimesheetDataRequest>()},
            
            //list
            {RequestAction.GetMatterList, new RequestSerializer<GetMatterListRequest>()},
            {RequestAction.GetCardList, new RequestSerializer<GetCardListRequest>()},
            {RequestAction.GetPersonList, new RequestSerializer<GetPersonListRequest>()},
            {RequestAction.GetCustomPrecedentList, new RequestSerializer<GetCustomPrecedentListRequest>()},
            {RequestAction.Restart, new RequestSerializer<RestartSyncServiceRequest>()},

            //MatterListTiles App
            {RequestAction.GetContentApp, new RequestSerializer<GetContentAppRequest>()},
            {RequestAction.PauseMessageProcessing, new RequestSerializer<PauseMessageProcessingRequest>()},
            {RequestAction.ResumeMessageProcessing, new RequestSerializer<ResumeMessageProcessingRequest>()},
            {RequestAction.GetMatterDocList, new RequestSerializer<GetMatterDocListRequest>()},
            {RequestAction.AppSchemaUpdate, new RequestSerializer<AppSchemaUpdateRequest>()},

            //Super Diary request
            {RequestAction.GetSuperDiaryAppointmentsAndTasks, new RequestSerializer<GetSuperDiaryAppointmentsAndTasksRequest>()},
            
            {RequestAction.UpdateNordeDor, new RequestSerializer<UpdateNordeDorRequest>()},
        };


    }
}
