using ElriZa.Content.Interop;
using Microsoft.Office.Interop.Word;

namespace ElriZa.LeapEventsService
{
    public partial class LeapEventSender
    {
        private readonly ICustomXmlPartService _customXmlPartService;
    }

    public partial class LeapEventsServiceFactory
    {
        private readonly ICustomXmlPartService _customXmlPartService;
    }

    public partial class LeapEventsService
    {
        private readonly ICustomXmlPartService _customXmlPartService;

        /// <summary>
        /// Finds or creates the document's LeapEvents part, drops the events an earlier session left
        /// in it, and listens for the web app's writes.
        /// </summary>
        private void AddEventHandlers(Document wordDocument)
        {
            _leapEventsCustomXmlPart = _customXmlPartService.GetLeapEventsCustomPart(wordDocument);
            if (_leapEventsCustomXmlPart == null) return;

            ClearLeapEvents();
            _leapEventsCustomXmlPart.NodeAfterReplace += _leapEventsCustomXmlPart_NodeAfterReplace;
        }
    }
}
