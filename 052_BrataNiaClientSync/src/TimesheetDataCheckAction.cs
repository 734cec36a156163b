/*
 * Downloads timesheet data for the current user as a one-time tune-up step. DoCheck asks
 * ShouldGetData first, then builds a GetTimesheetData request XML from the context token and
 * passes it to the handler. The handler is GetTimesheetDataRequestHandler unless another one is
 * injected. Afterwards it records the tune-up as done for the instance. Any exception, including
 * one for a null token, is logged and swallowed, so the caller goes on to its other actions.
 */
using log4net;
using BrataNia.Client.Sync.Configuration;
using BrataNia.Client.Sync.Helper;
using BrataNia.Client.Sync.Requests;
using BrataNia.Client.Sync.Runtime;
using System;
using System.IO;
using System.Xml.Linq;

namespace BrataNia.Client.Sync
{
	internal class TimesheetDataCheckAction : IDataCheckAction
	{
		private readonly RequestHandler _getTimesheetDataRequestHandler;
		private readonly ILog _log;

		public string ActionId
		{
			get { return "TimesheetDataCheckAction"; }
		}

		public TimesheetDataCheckAction() : this(null)
		{
		}

		public TimesheetDataCheckAction(RequestHandler getTimesheetDataRequestHandler)
		{
			_getTimesheetDataRequestHandler = getTimesheetDataRequestHandler ??
											new GetTimesheetDataRequestHandler();
			_log = LogManager.GetLogger("TimesheetDataCheckAction");
		}

		public void DoCheck(IContext context)
		{
			_log.Info("checking timesheet data.");

			try
			{
				if (ShouldGetData(context))
				{
					if (context.Token == null)
						throw new InvalidOperationException("context token is null");

					_log.Info("user id: " + context.Token.UserId);
					_log.Info("downloads timesheet data.");
					var xml = new XElement("Request",
										   new XAttribute("Action", RequestAction.GetTimesheetData),
										   new XElement("RequestId", Guid.NewGuid()),
										   new XElement("UserId", context.Token.UserId),
										   new XElement("FirmId", context.Token.FirmId),
										   new XElement("InstanceGuid", context.Token.InstanceId),
										   new XElement("RequestDate", DateTime.Now));

					var request = new GetTimesheetDataRequest().LoadFromXml(xml);
					// If the handler refuses the request, the exception is logged and the tune-up
					// is not recorded, so the check runs again next time.
					if (!_getTimesheetDataRequestHandler.CanHandle(request))
						throw new InvalidOperationException();

					_getTimesheetDataRequestHandler.Handle(request);
					_log.Info("download timesheet data completed.");

					var t = new TuneUpTracking(TuneUpTracking.GetTuneUpTrackingFileName());
					t.TuneUpDoneForInstance(TuneUpAction.TimesheetDataCheckAction, context.Token.InstanceId);
				}
			}
			catch (Exception ex)
			{
				_log.Error(ex);
			}
		}

		private static bool ShouldGetData(IContext context)
		{
			// An empty timesheet folder forces a download even when the tune-up was already
			// recorded; otherwise data is fetched only until the instance's tune-up has been
			// recorded.
			if (Directory.GetFiles(context.Storage.TimesheetFolder, "*.xml").Length <= 0)
			{
				return true;
			}

			var tracker = new TuneUpTracking(TuneUpTracking.GetTuneUpTrackingFileName());
			return !tracker.IsTuneUpDoneForInstance(TuneUpAction.TimesheetDataCheckAction, context.Token.InstanceId);
		}
	}
}
