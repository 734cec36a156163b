/*
 * Reports whether a matter is time-recorded. It reads the matter's local XML first and asks the
 * request service only when that XML cannot be loaded. An empty GUID, a missing or unparsable
 * value, or an absent path in the response all give false.
 */
using System;
using System.Collections.Generic;
using ElriZa.Services.Contracts;
using ElriZa.Services.Extensions;
using ElriZa.Services.Utils;

namespace ElriZa.Services
{
    public class MatterService : IMatterService
    {
        private readonly ILeapPathService _leapPathService;
        private readonly ILeapRequestService _leapRequestService;

        public MatterService(
            ILeapPathService leapPathService,
            ILeapRequestService leapRequestService)
        {
            _leapPathService = leapPathService;
            _leapRequestService = leapRequestService;
        }

        public bool GetTimeRecordedMatterValue(Guid matterGUID)
        {
            if (matterGUID != Guid.Empty)
            {
                var timeRecordedMatterXml = XMLUtil.LoadXMLFile(_leapPathService.MatterXmlPath(matterGUID.ToString()));
                if (timeRecordedMatterXml != null)
                {
                    // bool.TryParse accepts true or false in any letter case. Any other text, or a
                    // missing Financial or TimeRecordedMatter element, returns false without
                    // trying the remote lookup.
                    if (bool.TryParse(timeRecordedMatterXml.Element("Financial")?.Element("TimeRecordedMatter")?.Value,
                        out bool timeRecordedMatterValue))
                    {
                        return timeRecordedMatterValue;
                    }
                }
                else
                {
                    const string timeRecordedMatterPath = "Matter/Financial/TimeRecordedMatter";
                    var paths = new List<string> { timeRecordedMatterPath };
                    // The response is keyed by the requested path strings, so the lookup below
                    // uses the same path constant.
                    var pathsAndValues = _leapRequestService.GetXmlValues("Matter", string.Empty, matterGUID.ToString(), paths);

                    if (pathsAndValues.ContainsKey(timeRecordedMatterPath))
                    {
                        return pathsAndValues[timeRecordedMatterPath].ToBoolean();
                    }
                }
            }

            return false;
        }
    }
}
