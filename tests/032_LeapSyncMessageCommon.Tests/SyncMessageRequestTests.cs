using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Leap.SyncMessage.Common.Exceptions;
using Leap.SyncMessage.Common.Models;
using Leap.SyncMessage.Common.Requests;
using Leap.SyncMessage.Common.Services;
using Xunit;

namespace LeapSyncMessageCommon.Tests
{
    /// <summary>
    /// A subscriber table in memory: which instances follow which firm, matter and card.
    /// </summary>
    internal class SubscriberTable : ITopicSubscriberFinder
    {
        public readonly Dictionary<Guid, Guid[]> Subscribers = new Dictionary<Guid, Guid[]>();
        public int Calls;

        private Task<IEnumerable<Guid>> Find(Guid id)
        {
            Calls++;
            return Task.FromResult<IEnumerable<Guid>>(Subscribers.TryGetValue(id, out var ids) ? ids : new Guid[0]);
        }

        public Task<IEnumerable<Guid>> GetFirmActiveInstancesAsync(Guid firmId) => Find(firmId);
        public Task<IEnumerable<Guid>> GetUserInstancesAsync(Guid firmId, Guid userId) => Find(userId);
        public Task<IEnumerable<Guid>> GetClientMachineInstancesAsync(Guid firmId, string clientMachineName) => Find(firmId);
        public Task<IEnumerable<Guid>> GetInstancesSubscribedToTheMatterAsync(Guid firmId, Guid matterId) => Find(matterId);
        public Task<IEnumerable<Guid>> GetInstancesSubscribedToTheCardAsync(Guid firmId, Guid cardId) => Find(cardId);
        public Task<IEnumerable<Guid>> GetInstancesSubscribedToThePersonAsync(Guid firmId, Guid personId) => Find(personId);
    }

    public class SyncMessageRequestTests
    {
        private readonly Guid _firm = Guid.NewGuid();

        [Fact]
        public async Task MatterMessage_GoesToTheMattersSubscribers_AndKeepsOnlyTheNewestPerMatter()
        {
            var matter = Guid.NewGuid();
            var instances = new[] { Guid.NewGuid(), Guid.NewGuid() };
            var table = new SubscriberTable();
            table.Subscribers[matter] = instances;
            var request = new PostMatterMessageRequest { FirmId = _firm, MatterId = matter };

            request.Validate();
            var message = request.ToMessage();
            var receiver = request.GetMessageReceiver(table);

            Assert.Equal("/api/v1/type/matter", request.CreateRequestUrl());
            Assert.Equal(MessageType.UpdateMatter, message.MessageType);
            Assert.Equal(MessageType.Matter, message.MessageType);
            Assert.Equal(matter, message.RecordId);
            Assert.Equal(DiscardType.RecordIdAndMessageType, request.GetDiscardType());
            Assert.Equal(instances, await receiver.GetInstancesAsync());
            await receiver.GetInstancesAsync();
            Assert.Equal(1, table.Calls);
        }

        [Fact]
        public void PubnubPayload_CarriesTheMessageTypeName()
        {
            var message = new PostMatterMessageRequest { FirmId = _firm, MatterId = Guid.NewGuid() }.ToMessage();
            message.InstanceIds = new[] { Guid.NewGuid() };

            var payload = message.ToPubnubMessage();

            Assert.True(Enum.TryParse<MessageType>(payload.MessageType, out var parsed));
            Assert.Equal(MessageType.UpdateMatter, parsed);
            Assert.Equal(message.RecordId, payload.RecordId);
        }

        [Fact]
        public void ARecordMarkedNew_DiscardsNoOlderMessage()
        {
            var old = new PostCardListEntryMessageRequest { FirmId = _firm, CardId = Guid.NewGuid(), CardListEntryXml = "<Card IsNew=\"false\"/>" };
            var created = new PostCardListEntryMessageRequest { FirmId = _firm, CardId = Guid.NewGuid(), CardListEntryXml = "<Card><IsNew>true</IsNew></Card>" };

            Assert.Equal(DiscardType.RecordIdAndMessageType, old.GetDiscardType());
            Assert.Equal(DiscardType.None, created.GetDiscardType());
        }

        [Fact]
        public void MattersAclMessage_ListsTheMattersOfTheXml()
        {
            var m1 = Guid.NewGuid();
            var m2 = Guid.NewGuid();
            var request = new PostMattersAclUpdateMessageRequest { FirmId = _firm, MattersAclXml = $"<Acl><Matter Id=\"{m1}\"/><Matter Id=\"{m2}\"/></Acl>" };

            var message = (MatterAclMessage)request.ToMessage();

            Assert.Equal(new[] { m1, m2 }, message.MatterIds);
            Assert.Equal(MessageType.InformationSecurityUser, message.MessageType);
        }

        [Fact]
        public void MatterStatusWithoutStatus_LeavesOutTheAttribute()
        {
            var matter = Guid.NewGuid();
            var request = new PostMatterStatusUpdateListMessageRequest { FirmId = _firm };
            request.MatterStatusList.Add(new MatterStatus { MatterId = matter });

            Assert.Equal($"<MatterStatusUpdates>\n  <Matter id=\"{matter}\" />\n</MatterStatusUpdates>", request.ToMessage().MessageXml.Replace("\r\n", "\n"));
        }

        [Fact]
        public void BadInput_IsRefusedWithBadDataException()
        {
            Assert.Throws<BadDataException>(() => new PostMatterMessageRequest { MatterId = Guid.NewGuid() }.Validate());
            Assert.Throws<BadDataException>(() => new PostMatterMessageRequest { FirmId = _firm }.Validate());
            Assert.Throws<BadDataException>(() => new PostCardListEntryMessageRequest { FirmId = _firm, CardId = Guid.NewGuid() }.Validate());
            Assert.Throws<BadDataException>(() => new PostMatterStatusUpdateListMessageRequest { FirmId = _firm }.Validate());
        }
    }
}
