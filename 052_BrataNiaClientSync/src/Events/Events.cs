/*
 * Declares a set of internal and public domain event classes for the sync client. Most carry no
 * data and act as signals distinguished only by their type, which is what DomainEvents dispatches
 * on. The rest carry an instance identifier or a timestamp.
 */
using NLog;
using NLog.LayoutRenderers;
using BrataNia.Client.Sync.Configuration;
using BrataNia.Client.Sync.Model;
using BrataNia.Client.Sync.Requests;
using BrataNia.Client.Sync.State;
using BrataNia.Contracts.DataContracts;
using System;
using DateTime = System.DateTime;

namespace BrataNia.Client.Sync.Events
{
    internal class FinishedFullUpdateEvent : IDomainEvent
    {
    }

    /// <summary>
    /// Carries the identifier of the instance the event refers to. It is set only through the
    /// constructor.
    /// </summary>
    internal class InstanceRetiredEvent : IDomainEvent
    {
        public Guid InstanceId { get; private set; }

        public InstanceRetiredEvent(Guid instanceId)
        {
            InstanceId = instanceId;
        }
    }

    public class EnablePollingEvent : IDomainEvent
    {

    }
    public class DisablePollingEvent : IDomainEvent
    {

    }

    internal class ConnectedEvent : IDomainEvent
    {

    }

    internal class DisconnectedEvent : IDomainEvent
    {

    }

    /// <summary>
    /// Records when the failure was observed. The parameterless constructor uses the current local
    /// time, and the other lets the caller supply the time.
    /// </summary>
    internal class FullUpdateFailedEvent : IDomainEvent
    {
        public FullUpdateFailedEvent()
        {
            // DateTime.Now is local time, not UTC, so comparing this value with UTC times needs a
            // conversion.
            EventTime = System.DateTime.Now;
        }

        public FullUpdateFailedEvent(DateTime eventTime)
        {
            EventTime = eventTime;
        }

        public DateTime EventTime { get; private set; }
    }

    /// <summary>
    /// Same timestamp rule as FullUpdateFailedEvent: local now by default, or an explicit time
    /// supplied by the caller.
    /// </summary>
    internal class FullUpdateSuccessEvent : IDomainEvent
    {
        public FullUpdateSuccessEvent()
        {
            EventTime = System.DateTime.Now;
        }

        public FullUpdateSuccessEvent(DateTime eventTime)
        {
            EventTime = eventTime;
        }

        public DateTime EventTime { get; private set; }
    }

    internal class NetworkAvailableEvent : IDomainEvent
    {
    }

    internal class NetworkUnavailableEvent : IDomainEvent
    {
    }

    internal class UserAccountLockedEvent : IDomainEvent
    {

    }

    internal class TokenRefreshErrorEvent : IDomainEvent
    {

    }
}
