/*
 * Declares a pair of domain events, subscribed and unsubscribed, each recording a channel name and
 * a session identifier. Both values are stored as given, without null checks.
 */
namespace BrataNia.Client.Sync.Events
{
	public class ChannelSubscribedEvent : IDomainEvent
	{
		public ChannelSubscribedEvent(string channel, string sessionId) 
		{
			Channel = channel;
			SessionId = sessionId;
		}

		public string Channel { get; private set; }

		public string SessionId { get; private set; }
	}

	public class ChannelUnsubscribedEvent : IDomainEvent
	{
		public ChannelUnsubscribedEvent(string channel, string sessionId)
		{
			Channel = channel;
			SessionId = sessionId;
		}

		public string Channel { get; private set; }

		public string SessionId { get; private set; }
	}
}
