/*
 * Deserialize creates a TRequest through its parameterless constructor and lets it fill itself
 * from the XML. Serialize writes a request's XML to a file. The shared abstract base lets one
 * dictionary map each action to a serializer for a different request type.
 */
using System;
using System.Xml.Linq;
using BrataNia.Client.Sync.Requests;

namespace BrataNia.Client.Sync.Repositories
{
    internal class RequestSerializer<TRequest> : AbstractRequestSerializer where TRequest : Request, new()
    {
        public override Request Deserialize(XElement requestXml)
        {
            if (requestXml == null)
            {
                throw new ArgumentNullException("requestXml");
            }
            TRequest request = new TRequest();
            // The result is whatever LoadFromXml returns, not necessarily the instance created
            // above it.
            return request.LoadFromXml(requestXml);
        }

        public override void Serialize(Request request, string filename)
        {
            if (request == null)
            {
                throw new ArgumentNullException("request");
            }

            if (string.IsNullOrEmpty(filename))
            {
                throw new ArgumentException("filename can not be null or empty.");
            }

            request.ToXml().Save(filename);
        }
    }

    internal abstract class AbstractRequestSerializer
    {
        public abstract Request Deserialize(XElement requestXml);
        public abstract void Serialize(Request request, string filename);
    }
}
