/*
 * Guard extension methods that check whether a sync message carries the payload its handler needs:
 * a file name, XML text or a record ID. Each throws a plain Exception when the message is null or
 * that payload is missing, empty or whitespace. Because they are extension methods, they can be
 * called on a null reference and still reach the null check.
 */
using System;
using Leap.SyncMessage.Common.Models.Read;
using BrataNia.Client.Sync.Helper;

namespace BrataNia.Client.Sync.Helper
{
    public static class SyncMessageHelper
    {
        public static void EnsureSyncFileMessage(this Message message)
        {
            if(message==null) throw new Exception("message is null");
            if(string.IsNullOrWhiteSpace(message.MessageFile))
                throw new Exception(message.Description+ " should be a sync file message");
        }

        public static void EnsureSyncXmlMessage(this Message message)
        {
            if (message==null) throw new Exception("message is null");
            if(string.IsNullOrWhiteSpace(message.MessageXml))
                throw new Exception(message.Description + " should be a sync xml message");
        }
        
        public static void EnsureSyncRecordMessage(this Message message)
        {
            if (message==null) throw new Exception("message is null");
            if(!message.RecordId.HasValue)
                throw new Exception(message.Description + " should be a sync record message");
        }
    }
}
