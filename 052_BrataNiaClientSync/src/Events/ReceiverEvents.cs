/*
 * Declares the domain events raised when requests, messages, list entries or sync files arrive,
 * plus marker events for license, context and update changes. Each payload is assigned once in a
 * constructor and exposed read-only. DomainEvents matches subscribers by class, so two events with
 * the same payload shape still reach different subscribers.
 */
using System;
using BrataNia.Client.Sync.Requests;
using BrataNia.Contracts.DataContracts;

namespace BrataNia.Client.Sync.Events
{
    /// <summary>
    /// Same shape as LocalRequestReceivedEvent. A subscriber picks the source of requests it wants
    /// by choosing which of the two classes to subscribe to.
    /// </summary>
    public class RequestReceivedEvent : IDomainEvent
    {
        public RequestReceivedEvent(Request request)
        {
            ReceivedRequest = request;
        }

        public Request ReceivedRequest { get; private set; }
    }

    internal class AddToCustomPrecedentListRequestReceivedEvent : IDomainEvent
    {
        public AddToCustomPrecedentListRequestReceivedEvent(AddToCustomPrecedentListRequest request)
        {
            Request = request;
        }

        public AddToCustomPrecedentListRequest Request { get; private set; }
    }

    internal class AuthenticationRequestReceivedEvent : IDomainEvent
    {
        public AuthenticationRequestReceivedEvent(AuthenticationRequest request)
        {
            Request = request;
        }

        public AuthenticationRequest Request { get; private set; }
    }

    /// <summary>
    /// Marker event with no payload. Like the other empty classes below, only its type carries
    /// meaning.
    /// </summary>
    internal class ChangeContextEvent : IDomainEvent
    {
    }

    public class LicenseExpiredEvent : IDomainEvent
    {
    }

    public class LicenseRenewedEvent : IDomainEvent
    {
    }

    
    /// <summary>
    /// Wraps a single version list entry exactly as received, with no null check.
    /// </summary>
    internal class ListEntryReceivedEvent : IDomainEvent
    {
        public ListEntryReceivedEvent(VersionListEntry entry)
        {
            Entry = entry;
        }

        public VersionListEntry Entry { get; private set; }
    }

    public class LocalRequestReceivedEvent : IDomainEvent
    {
        public LocalRequestReceivedEvent(Request request)
        {
            ReceivedRequest = request;
        }

        public Request ReceivedRequest { get; private set;}

    }

    internal class MessageReceivedEvent : IDomainEvent
    {
        public MessageReceivedEvent(Message message)
        {
            Message = message;
        }

        public Message Message { get; private set; }
    }

    internal class ReconfigEvent : IDomainEvent
    {
        public ReconfigEvent(ReconfigRequest request)
        {
            Request = request;
        }

        public ReconfigRequest Request { get; private set; }
    }

    public class ReloadServiceAppDomainEvent : IDomainEvent
    {
    }

    /// <summary>
    /// Marker events with no payload. Subscribers react to the type alone.
    /// </summary>
    internal class ResyncPackageReadyEvent : IDomainEvent
    {
    }

    internal class StartFullUpdateEvent : IDomainEvent
    {
    }

    /// <summary>
    /// Unlike the other payload events here, this one rejects a null payload, so every subscriber
    /// can read File without a null check.
    /// </summary>
    public class SyncFileReceivedEvent : IDomainEvent
    {
        public SyncFileReceivedEvent(Model.SyncFile syncFile)
        {
            if (syncFile == null) 
                throw new ArgumentNullException("syncFile");

            File = syncFile;
        }

        public Model.SyncFile File { get; private set; }
    }
}
