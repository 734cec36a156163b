/*
 * Turns an event into JSON, Base64-encodes it with the Base64Encode extension, and hands the text
 * and the event's Id to the custom XML part service, which stores it in the document.
 */
using Microsoft.Office.Interop.Word;
using ElriZa.Content.Interop;
using Newtonsoft.Json;
using ElriZa.Utilities.Extensions;

namespace ElriZa.LeapEventsService
{
    public partial class LeapEventSender : ILeapEventSender
    {
        public LeapEventSender(ICustomXmlPartService customXmlPartService)
        {
            _customXmlPartService = customXmlPartService;
        }

        public void Send(LeapEvent leapEvent, Document wordDocument)
        {
            var serializedEvent = SerializeLeapEvent(leapEvent);
            _customXmlPartService.AddLeapEventToCustomXmlPart(wordDocument, serializedEvent, leapEvent.Id);
        }

        private string SerializeLeapEvent(LeapEvent leapEvent)
        {
            // DeserializeLeapEvent reverses these two steps (Base64Decode, then JSON parse), so
            // both sides must change together.
            var base64 = JsonConvert.SerializeObject(leapEvent).Base64Encode();

            return base64;
        }
    }
}
