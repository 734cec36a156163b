/*
 * Extends IEventProcessor for Word: sends a template data reset event for a Document and raises
 * completion or timeout events.
 */
using ElriZa.LeapEventsService;
using Microsoft.Office.Interop.Word;
using System;

namespace ElriZa.Services
{
	public interface IWordAppEventProcessor : IEventProcessor
	{
		event EventHandler TemplateDataResetCompleted;
		event EventHandler TemplateDataResetTimedOut;

		void SendResetTemplateDataEvent(Document wordDocument);
	}
}
