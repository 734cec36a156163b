/*
 * Turns a base64 string into a typed LEAP message in two passes: the bytes are decoded as UTF-8
 * JSON, read once as BaseMessage only to learn its action, then read again as the subclass that
 * action names. Every failure on the way surfaces as an ApplicationException.
 */
using System;
using System.Text;
using Newtonsoft.Json;

namespace LEAPMessenger
{
    public class MessageFactory
    {
        public static BaseMessage CreateMessage(string base64Message)
        {
            try
            {
                byte[] base64EncodedBytes = System.Convert.FromBase64String(base64Message);
                string jsonMessage = Encoding.UTF8.GetString(base64EncodedBytes);
                var baseMessage = JsonConvert.DeserializeObject<BaseMessage>(jsonMessage);
                // Matching is exact and case-sensitive, so "open_matter" falls to the default
                // branch.
                switch (baseMessage.Action)
                {
                    case "Open_Documents":
                        return ParseMessage<OpenDocumentMessage>(jsonMessage);
                    case "Open_Matter":
                        return ParseMessage<OpenMatterMessage>(jsonMessage);
                    case "Call":
                        return ParseMessage<CallMessage>(jsonMessage);
                    default:
                        throw new ApplicationException("Invalid message action: " + baseMessage.Action);
                }
            } catch (Exception ex)
            {
                // This also rewraps the default branch's exception, giving "Failed to create
                // message. Invalid message action: X".
                throw new ApplicationException("Failed to create message. " + ex.Message, ex);
            }
        }

        private static T ParseMessage<T>(string jsonMessage)
        {
            try
            {
                return JsonConvert.DeserializeObject<T>(jsonMessage);
            } catch (Exception ex)
            {
                throw new ApplicationException("Failed to deserialized json message - " + ex.Message, ex);
            }
        }
    }
}
