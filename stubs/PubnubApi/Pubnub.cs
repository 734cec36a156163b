// A stand-in for the PubnubApi client (not served; the PubNub cloud can't be had here): only the members
// the parts call. Nothing is ever published to this client, so a subscription brings no notices, the
// status callback reports the connection as unreachable and HereNow answers with an error; the parts then
// rely on their regular polling, as they do when PubNub is down.
using System;
using System.Collections.Generic;

namespace PubnubApi
{
    public enum PNReconnectionPolicy
    {
        NONE,
        LINEAR,
        EXPONENTIAL
    }

    public enum PNOperationType
    {
        PNSubscribeOperation,
        PNUnsubscribeOperation,
        PNHereNowOperation
    }

    public class PNConfiguration
    {
        public string SubscribeKey { get; set; }
        public string PublishKey { get; set; }
        public PNReconnectionPolicy ReconnectionPolicy { get; set; }
        public int PresenceTimeout { get; set; }
        public string Uuid { get; set; }
    }

    public class PNErrorData
    {
        public PNErrorData(string information)
        {
            Information = information;
        }

        public string Information { get; }

        public override string ToString()
        {
            return Information;
        }
    }

    public class PNStatus
    {
        public PNOperationType Operation { get; set; }
        public int StatusCode { get; set; }
        public string Uuid { get; set; }
        public bool Error { get; set; }
        public PNErrorData ErrorData { get; set; }
        public List<string> AffectedChannels { get; set; }
    }

    public class PNMessageResult<T>
    {
        public T Message { get; set; }
        public string Channel { get; set; }
    }

    public class PNPresenceEventResult
    {
        public string Event { get; set; }
        public string Uuid { get; set; }
        public string Channel { get; set; }
    }

    public class PNHereNowOccupantData
    {
        public string Uuid { get; set; }
    }

    public class PNHereNowChannelData
    {
        public List<PNHereNowOccupantData> Occupants { get; set; }
    }

    public class PNHereNowResult
    {
        public Dictionary<string, PNHereNowChannelData> Channels { get; set; }
    }

    public abstract class SubscribeCallback
    {
        public abstract void Message<T>(Pubnub pubnub, PNMessageResult<T> message);
        public abstract void Presence(Pubnub pubnub, PNPresenceEventResult presence);
        public abstract void Status(Pubnub pubnub, PNStatus status);
    }

    public class SubscribeCallbackExt : SubscribeCallback
    {
        private readonly Action<Pubnub, PNMessageResult<object>> _message;
        private readonly Action<Pubnub, PNPresenceEventResult> _presence;
        private readonly Action<Pubnub, PNStatus> _status;

        public SubscribeCallbackExt(Action<Pubnub, PNMessageResult<object>> messageCallback,
            Action<Pubnub, PNPresenceEventResult> presenceCallback, Action<Pubnub, PNStatus> statusCallback)
        {
            _message = messageCallback;
            _presence = presenceCallback;
            _status = statusCallback;
        }

        public override void Message<T>(Pubnub pubnub, PNMessageResult<T> message)
        {
            _message?.Invoke(pubnub, new PNMessageResult<object> { Message = message.Message, Channel = message.Channel });
        }

        public override void Presence(Pubnub pubnub, PNPresenceEventResult presence)
        {
            _presence?.Invoke(pubnub, presence);
        }

        public override void Status(Pubnub pubnub, PNStatus status)
        {
            _status?.Invoke(pubnub, status);
        }
    }

    public class PNHereNowResultEx
    {
        public PNHereNowResultEx(Action<PNHereNowResult, PNStatus> callback)
        {
            Callback = callback;
        }

        public Action<PNHereNowResult, PNStatus> Callback { get; }
    }

    public class Pubnub
    {
        private readonly List<SubscribeCallback> _listeners = new List<SubscribeCallback>();

        public Pubnub(PNConfiguration config)
        {
            PNConfig = config;
        }

        public PNConfiguration PNConfig { get; }

        public bool AddListener(SubscribeCallback listener)
        {
            _listeners.Add(listener);
            return true;
        }

        public SubscribeOperation<T> Subscribe<T>()
        {
            return new SubscribeOperation<T>(this);
        }

        public void UnsubscribeAll<T>()
        {
            Notify(PNOperationType.PNUnsubscribeOperation, null, false);
        }

        public HereNowOperation HereNow()
        {
            return new HereNowOperation(this);
        }

        internal PNStatus Notify(PNOperationType operation, string[] channels, bool error)
        {
            var status = new PNStatus
            {
                Operation = operation,
                StatusCode = error ? 0 : 200,
                Uuid = PNConfig.Uuid,
                Error = error,
                ErrorData = error ? new PNErrorData("PubNub network is not reachable from this machine.") : null,
                AffectedChannels = channels == null ? new List<string>() : new List<string>(channels)
            };
            foreach (var listener in _listeners.ToArray())
            {
                listener.Status(this, status);
            }
            return status;
        }
    }

    public class SubscribeOperation<T>
    {
        private readonly Pubnub _pubnub;
        private string[] _channels = new string[0];

        internal SubscribeOperation(Pubnub pubnub)
        {
            _pubnub = pubnub;
        }

        public SubscribeOperation<T> Channels(string[] channels)
        {
            _channels = channels;
            return this;
        }

        public void Execute()
        {
            _pubnub.Notify(PNOperationType.PNSubscribeOperation, _channels, true);
        }
    }

    public class HereNowOperation
    {
        private readonly Pubnub _pubnub;
        private string[] _channels = new string[0];

        internal HereNowOperation(Pubnub pubnub)
        {
            _pubnub = pubnub;
        }

        public HereNowOperation Channels(string[] channels)
        {
            _channels = channels;
            return this;
        }

        public HereNowOperation IncludeUUIDs(bool include)
        {
            return this;
        }

        public void Async(PNHereNowResultEx callback)
        {
            var status = new PNStatus
            {
                Operation = PNOperationType.PNHereNowOperation,
                Uuid = _pubnub.PNConfig.Uuid,
                Error = true,
                ErrorData = new PNErrorData("PubNub network is not reachable from this machine."),
                AffectedChannels = new List<string>(_channels)
            };
            callback.Callback(new PNHereNowResult(), status);
        }
    }
}
