// Part of the sync server stand-in: Mono's WCF service side does not answer operations whose parameters
// are typed object (IQueryService.QueryData's key, ICommandService.Delete's keys), so the query and command
// endpoints take the SOAP messages raw, read the parameters the client sends and answer with the same
// data contracts the typed services would.
using System;
using System.Linq;
using System.Runtime.Serialization;
using System.ServiceModel;
using System.ServiceModel.Channels;
using System.Xml;
using System.Xml.Linq;
using Message = System.ServiceModel.Channels.Message;
using BrataNia.Contracts.DataContracts;

namespace BrataNia.SyncServer
{
    [ServiceContract(Namespace = SyncServices.Ns)]
    public interface IRawService
    {
        [OperationContract(Action = "*", ReplyAction = "*")]
        Message Process(Message request);
    }

    [ServiceBehavior(InstanceContextMode = InstanceContextMode.Single, ConcurrencyMode = ConcurrencyMode.Multiple, IncludeExceptionDetailInFaults = true)]
    public class RawService : IRawService
    {
        private readonly SyncServices _services;

        public RawService(SyncServices services)
        {
            _services = services;
        }

        public Message Process(Message request)
        {
            var action = request.Headers.Action ?? string.Empty;
            var op = action.Substring(action.LastIndexOf('/') + 1);
            XElement body;
            using (var reader = request.GetReaderAtBodyContents())
            {
                body = (XElement)XNode.ReadFrom(reader);
            }
            XNamespace ns = SyncServices.Ns;
            Func<string, XElement> arg = name => body.Element(ns + name);
            Func<XElement, AccessToken> token = e => e == null ? null : Read<AccessToken>(e);
            object result;
            Type resultType;
            switch (op)
            {
                case "QueryData":
                    result = _services.QueryData(token(arg("token")), Parse<SyncDataType>(arg("dataType")), arg("key")?.Value);
                    resultType = typeof(SyncData);
                    break;
                case "QueryDataList":
                    result = _services.QueryDataList(token(arg("token")), Parse<SyncDataType>(arg("dataType")),
                        arg("keys")?.Elements().Select(e => (object)e.Value).ToList() ?? new System.Collections.Generic.List<object>());
                    resultType = typeof(SyncData);
                    break;
                case "QueryAdminDataVersionList":
                    result = _services.QueryAdminDataVersionList(token(arg("token")));
                    resultType = typeof(AdminDataVersionList);
                    break;
                case "CheckAppVersion":
                    result = _services.CheckAppVersion(arg("currentVersion")?.Value);
                    resultType = typeof(string);
                    break;
                case "CheckAppVersionV2":
                    result = _services.CheckAppVersion(arg("currentVersion")?.Value);
                    resultType = typeof(string);
                    break;
                case "GetResyncPackage":
                case "GetCachedResyncPackage":
                    result = _services.GetCachedResyncPackage(token(arg("token")));
                    resultType = typeof(DataFileList);
                    break;
                case "GetMatterListAsync":
                case "GetNonArchivedMatterListAsync":
                    _services.GetNonArchivedMatterListAsync(token(arg("token")), Guid.Parse(arg("requestId").Value));
                    return null;
                case "GetResonseOfAsyncRequest":
                    result = _services.GetResonseOfAsyncRequest(token(arg("token")), Guid.Parse(arg("requestId").Value));
                    resultType = typeof(BrataNia.Contracts.DataContracts.AsyncResponse);
                    break;
                case "SaveUserData":
                    _services.SaveUserData(token(arg("token")), Guid.Parse(arg("requestId").Value), Read<SyncData>(arg("data")));
                    result = null;
                    resultType = null;
                    break;
                case "SaveAdminData":
                    _services.SaveAdminData(token(arg("token")), arg("key")?.Value, arg("dataXml")?.Value);
                    result = null;
                    resultType = null;
                    break;
                case "Delete":
                    _services.Delete(token(arg("token")), Guid.Parse(arg("requestId").Value), Parse<SyncDataType>(arg("dataType")),
                        arg("keys")?.Elements().Select(e => (object)e.Value).ToArray() ?? new object[0]);
                    result = null;
                    resultType = null;
                    break;
                case "AcceptSearchTermsAndCondition":
                    _services.AcceptSearchTermsAndCondition(token(arg("token")), Guid.Parse(arg("requestId").Value));
                    result = null;
                    resultType = null;
                    break;
                case "DeleteInstance":
                    _services.DeleteInstance(Guid.Parse(arg("firmId").Value), Guid.Parse(arg("instanceId").Value));
                    result = null;
                    resultType = null;
                    break;
                case "DeleteSyncMessage":
                    _services.DeleteSyncMessage(token(arg("token")), Guid.Parse(arg("messageId").Value));
                    result = null;
                    resultType = null;
                    break;
                default:
                    throw new FaultException(op + " is not served by the sync server stand-in.");
            }
            return Message.CreateMessage(request.Version, action + "Response", new ResponseWriter(op, result, resultType));
        }

        private static T Parse<T>(XElement element) where T : struct
        {
            return (T)Enum.Parse(typeof(T), element.Value.Trim().Split(' ')[0]);
        }

        private static T Read<T>(XElement element)
        {
            var serializer = new DataContractSerializer(typeof(T), element.Name.LocalName, element.Name.NamespaceName);
            using (var reader = element.CreateReader())
            {
                return (T)serializer.ReadObject(reader);
            }
        }

        private class ResponseWriter : BodyWriter
        {
            private readonly string _op;
            private readonly object _result;
            private readonly Type _type;

            public ResponseWriter(string op, object result, Type type) : base(true)
            {
                _op = op;
                _result = result;
                _type = type;
            }

            protected override void OnWriteBodyContents(XmlDictionaryWriter writer)
            {
                writer.WriteStartElement(_op + "Response", SyncServices.Ns);
                if (_type != null)
                {
                    new DataContractSerializer(_type, _op + "Result", SyncServices.Ns).WriteObject(writer, _result);
                }
                writer.WriteEndElement();
            }
        }
    }
}
