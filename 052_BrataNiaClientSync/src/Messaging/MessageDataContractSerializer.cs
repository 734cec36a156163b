/*
 * Reads DataContract-serialized sync messages, either from a file with retries or from an XML
 * string, and returns null instead of a message when reading fails.
 */
using System;
using System.IO;
using System.Runtime.Serialization;
using System.Threading;
using System.Xml.Linq;
using Leap.SyncMessage.Common.Models.Read;
using log4net;

namespace BrataNia.Client.Sync.Messaging
{
    class MessageDataContractSerializer : IMessageSerializer
    {
        private const int MaxRetry = 3;
        public Message Deserialize(string messageFile)
        {
            var retries = 0;
            while (retries < MaxRetry)
            {
                try
                {
                    var serializer = new DataContractSerializer(typeof(Message));
                    // FileShare.None demands exclusive access, so a file still open elsewhere
                    // raises IOException. Each such failure waits 100 ms; after three failed
                    // attempts null is returned. A missing file also raises an IOException and
                    // ends the same way, while deserialization errors propagate.
                    using (var file = File.Open(messageFile, FileMode.Open, FileAccess.Read, FileShare.None))
                    {
                        return (Message)serializer.ReadObject(file);
                    }
                }
                catch (IOException)
                {
                    retries++;
                    Thread.Sleep(100);
                }
            }

            return null;
        }

        public Message DeserializeFromString(string serialized)
        {
            try
            {
                var xml = XElement.Parse(serialized);
                var serializer = new DataContractSerializer(typeof(Message));
                return (Leap.SyncMessage.Common.Models.Read.Message)serializer.ReadObject(xml.CreateReader());
            }
            catch (Exception e)
            {
                LogManager.GetLogger("MessageDataContractSerializer").Error(e);
                return null;
            }
        }
    }
}
