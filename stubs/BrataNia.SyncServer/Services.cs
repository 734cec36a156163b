// A stand-in for the sync server's WCF services (authentication, query, command, file, subscription,
// sync message): the calls the client's jobs make work on the Store; any other call answers with a fault
// saying the stand-in does not serve it. Sign-in is a plain stand-in: every token is taken as valid.
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.ServiceModel;
using System.Xml.Linq;
using BrataNia.Contracts.DataContracts;
using BrataNia.Contracts.ServiceContracts;
using Leap.Common.Serialization;

namespace BrataNia.SyncServer
{
    [ServiceBehavior(InstanceContextMode = InstanceContextMode.Single, ConcurrencyMode = ConcurrencyMode.Multiple, IncludeExceptionDetailInFaults = true)]
    public class SyncServices : IAuthenticationService, IQueryService, ICommandService, IFileService, ISubscriptionService, ISyncMessageService
    {
        public const string Ns = "http://bratania.example/svc";
        private readonly Store _store;
        private readonly Dictionary<Guid, BrataNia.Contracts.DataContracts.AsyncResponse> _asyncResponses = new Dictionary<Guid, BrataNia.Contracts.DataContracts.AsyncResponse>();

        public SyncServices(Store store)
        {
            _store = store;
        }

        private static FaultException NotServed(string name)
        {
            return new FaultException(name + " is not served by the sync server stand-in.");
        }

        private void Log(string text)
        {
            Console.WriteLine(DateTime.Now.ToString("HH:mm:ss.fff") + " wcf " + text);
        }

        // IAuthenticationService
        public bool LogOn(AccessToken token)
        {
            Log("LogOn user " + token?.UserId);
            return token != null && !string.IsNullOrEmpty(token.Token);
        }

        public UserMetaData GetUserMetaData(AccessToken token)
        {
            Log("GetUserMetaData user " + token?.UserId);
            if (token == null || string.IsNullOrEmpty(token.Token)) throw new FaultException("not signed in");
            return new UserMetaData { UserType = UserType.Staff, CountryCode = "AU" };
        }

        // IQueryService
        public SyncData QueryData(AccessToken token, SyncDataType dataType, object key)
        {
            Log("QueryData " + dataType + " " + key);
            var content = _store.GetRecord(dataType.ToString(), Convert.ToString(key));
            if (content == null) throw new FaultException(dataType + " " + key + " not found");
            return ToSyncData(dataType, key, content);
        }

        private static SyncData ToSyncData(SyncDataType dataType, object key, string content)
        {
            if (content.TrimStart().StartsWith("<"))
                return new XmlSyncData { Id = key, Type = dataType, SyncXml = content };
            return new JsonSyncData { Id = key, Type = dataType, JsonContent = content };
        }

        public SyncData QueryDataList(AccessToken token, SyncDataType dataType, List<object> keys)
        {
            Log("QueryDataList " + dataType);
            var list = new XElement(dataType + "List",
                keys.Select(k => _store.GetRecord(dataType.ToString(), Convert.ToString(k))).Where(c => c != null).Select(XElement.Parse));
            return new XmlSyncData { Id = null, Type = dataType, SyncXml = list.ToString() };
        }

        public SyncData QueryAdminData(AccessToken token, AdminDataType dataType) { throw NotServed("QueryAdminData"); }
        public void QueryDataAsynch(AccessToken token, Guid requestId, SyncDataType dataType, object key) { throw NotServed("QueryDataAsynch"); }

        public AdminDataVersionList QueryAdminDataVersionList(AccessToken token)
        {
            return new AdminDataVersionList();
        }

        public string CheckAppVersion(string currentVersion)
        {
            return new XElement("AppVersion", new XElement("Version", currentVersion), new XElement("MinimumVersion", currentVersion)).ToString();
        }

        public string CheckAppVersionV2(AccessToken token, string currentVersion) { return CheckAppVersion(currentVersion); }
        public DataFileList GetResyncPackage(AccessToken token) { return new DataFileList(); }
        public DataFileList GetCachedResyncPackage(AccessToken token) { return new DataFileList(); }
        public SyncData GetResyncPackageDelta(AccessToken token, UserDataListVersion version) { throw NotServed("GetResyncPackageDelta"); }
        public void GetMatterListAsync(AccessToken token, Guid requestId) { GetNonArchivedMatterListAsync(token, requestId); }

        /// <summary>
        /// Builds the firm's matter list (the MatterListEntry records) as a zipped XML file and keeps its
        /// name as the answer to the request.
        /// </summary>
        public void GetNonArchivedMatterListAsync(AccessToken token, Guid requestId)
        {
            Log("GetNonArchivedMatterListAsync " + requestId);
            var list = new XElement("MatterList", _store.GetRecords("MatterListEntry").Select(XElement.Parse));
            var name = WriteZip("matterlists/" + requestId + ".zip", "MatterList.xml", list.ToString());
            lock (_asyncResponses)
            {
                _asyncResponses[requestId] = new BrataNia.Contracts.DataContracts.AsyncResponse
                {
                    RequestId = requestId,
                    InstanceId = token.InstanceId,
                    ProcessStatus = ResonseOfAsyncRequestProcessStatus.Successful,
                    JsonResult = name
                };
            }
        }

        /// <summary>
        /// Writes text as the one entry of a zip among the files the client downloads, and gives back its name.
        /// </summary>
        private string WriteZip(string name, string entry, string text)
        {
            var zipPath = _store.FilePath(name);
            Directory.CreateDirectory(Path.GetDirectoryName(zipPath));
            using (var zip = ZipFile.Open(zipPath, ZipArchiveMode.Create))
            using (var writer = new StreamWriter(zip.CreateEntry(entry).Open()))
            {
                writer.Write(text);
            }
            return name;
        }

        public void GetCardListAsync(AccessToken token, Guid requestId) { throw NotServed("GetCardListAsync"); }
        public void GetPersonListAsync(AccessToken token, Guid requestId) { throw NotServed("GetPersonListAsync"); }
        public void GetCustomPrecedentListAsync(AccessToken token, Guid requestId) { throw NotServed("GetCustomPrecedentListAsync"); }
        public void NotifyWhenResyncPackageReady(Guid requestId, AccessToken token) { throw NotServed("NotifyWhenResyncPackageReady"); }
        public void NotifyWhenCachedResyncPackageReady(Guid requestId, AccessToken token) { throw NotServed("NotifyWhenCachedResyncPackageReady"); }

        public BrataNia.Contracts.DataContracts.AsyncResponse GetResonseOfAsyncRequest(AccessToken token, Guid requestId)
        {
            lock (_asyncResponses)
            {
                BrataNia.Contracts.DataContracts.AsyncResponse response;
                if (_asyncResponses.TryGetValue(requestId, out response)) return response;
            }
            return new BrataNia.Contracts.DataContracts.AsyncResponse { RequestId = requestId, ProcessStatus = ResonseOfAsyncRequestProcessStatus.NotFound };
        }

        public string GetBillingDescriptions(AccessToken token) { throw NotServed("GetBillingDescriptions"); }

        // ICommandService
        /// <summary>
        /// Keeps the record the client sends under its type and id.
        /// </summary>
        public void SaveUserData(AccessToken token, Guid requestId, SyncData data)
        {
            var content = (data as XmlSyncData)?.SyncXml ?? (data as JsonSyncData)?.JsonContent;
            if (content == null) throw new FaultException("no content in " + data?.GetType().Name);
            Log("SaveUserData " + data.Type + " " + data.Id + " from instance " + token.InstanceId);
            _store.PutRecord(data.Type.ToString(), Convert.ToString(data.Id), content);
        }

        public void SaveAdminData(AccessToken token, string key, string dataXml)
        {
            Log("SaveAdminData " + key);
            _store.PutRecord("Admin", key, dataXml);
        }

        public void Delete(AccessToken token, Guid requestId, SyncDataType dataType, object[] keys)
        {
            foreach (var key in keys) _store.DeleteRecord(dataType.ToString(), Convert.ToString(key));
        }

        public void AcceptSearchTermsAndCondition(AccessToken token, Guid requestId) { _store.PutRecord("SearchTermsAcceptance", token.UserId.ToString(), "<Accepted/>"); }
        public void MoveSearchToMatter(AccessToken token, Guid searchId, Guid matterId) { throw NotServed("MoveSearchToMatter"); }
        public void DeleteInstance(Guid firmId, Guid instanceId) { Log("DeleteInstance " + instanceId); }

        public void DeleteSyncMessage(AccessToken token, Guid messageId)
        {
            _store.Ack(messageId);
        }

        // IFileService
        /// <summary>
        /// Streams a file the server made for the client (a zipped list) by its server-side path.
        /// </summary>
        public RemoteFileInfo GetFile(FileRequest request)
        {
            Log("GetFile " + request.RelativePath);
            var path = _store.FilePath(request.RelativePath ?? string.Empty);
            if (!File.Exists(path)) throw new FaultException("file not found: " + request.RelativePath);
            var info = new FileInfo(path);
            return new RemoteFileInfo { FirmId = request.FirmGuid, FileName = info.Name, Length = info.Length, FileStream = info.OpenRead() };
        }
        public RemoteFileInfo GetDocument(FileRequest request) { throw NotServed("GetDocument"); }
        public RemoteFileInfo GetDocumentRegister(FileRequest request) { throw NotServed("GetDocumentRegister"); }
        public RemoteFileInfo GetContentApp(FileRequest request) { throw NotServed("GetContentApp"); }
        public string GetContentDatabaseUrl(string filename) { throw NotServed("GetContentDatabaseUrl"); }
        public Stream GetTableFiles(List<string> tableIds) { throw NotServed("GetTableFiles"); }
        public void PutFile(RemoteFileInfo request) { throw NotServed("PutFile"); }
        public void PutDocument(RemoteFileInfo request) { throw NotServed("PutDocument"); }
        public void PutDocumentRegister(RemoteFileInfo request) { throw NotServed("PutDocumentRegister"); }
        public string GetUrlForDocumentUpload(Guid firmId, string fileName) { throw NotServed("GetUrlForDocumentUpload"); }

        // ISubscriptionService
        /// <summary>
        /// Answers with the card as a card package (a zipped sync file) for the client to download.
        /// </summary>
        public RequestResult SubscribeCard(AccessToken token, Guid requestId, Guid cardId)
        {
            Log("SubscribeCard " + cardId);
            var content = _store.GetRecord(SyncDataType.Card.ToString(), cardId.ToString());
            if (content == null) return new RequestResult { Code = ResultCode.NotFound };
            var package = new XElement("Sync", new XAttribute("Type", SyncDataType.CardPackage), XElement.Parse(content));
            var name = WriteZip("subscriptions/" + requestId + ".zip", cardId + ".xml", package.ToString());
            return new RequestResult { Code = ResultCode.Success, ResultFiles = new List<string> { name } };
        }

        public RequestResult SubscribePerson(AccessToken token, Guid requestId, Guid personId)
        {
            Log("SubscribePerson " + personId);
            var content = _store.GetRecord(SyncDataType.Person.ToString(), personId.ToString());
            return content == null
                ? new RequestResult { Code = ResultCode.NotFound }
                : new RequestResult { Code = ResultCode.Success, ResultXml = content };
        }

        public RequestResult SubscribeMatterNoDocs(AccessToken token, Guid requestId, Guid matterId) { throw NotServed("SubscribeMatterNoDocs"); }

        // ISyncMessageService (the older message channel; the client reads messages over the REST API)
        public Message[] GetMessages(AccessToken token) { return new Message[0]; }
        public int GetMessageCount(AccessToken token) { return _store.PendingMessages(token.InstanceId, int.MaxValue).Count; }
        public IAsyncResult BeginWaitSyncMessage(AccessToken token, AsyncCallback callback, object state) { throw NotServed("WaitSyncMessage"); }
        public Message[] EndWaitSyncMessage(IAsyncResult result) { throw NotServed("WaitSyncMessage"); }
    }
}
