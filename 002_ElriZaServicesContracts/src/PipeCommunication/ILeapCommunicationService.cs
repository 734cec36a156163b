/*
 * A string message channel: it exposes Start, SendMessage, a MessageReceived event carrying
 * strings, and its CommunicationServiceType.
 */
using ElriZa.Services.Contracts.Enums;
using System;

namespace ElriZa.Services.Contracts.PipeCommunication
{
	public interface ILeapCommunicationService
	{
		CommunicationServiceType CommunicationServiceType { get; }
		void Start();
		void SendMessage(string message);
		event EventHandler<string> MessageReceived;
	}
}
