/*
 * A Prism pub/sub event whose payload carries changed template data together with a source string
 * set by the publisher.
 */
using ElriZa.Templates.AppData;
using Prism.Events;

namespace ElriZa.Robin.InsertFieldsPane
{
    public class TemplateDataChangedEvent : PubSubEvent<TemplateDataChangedEventPayload>
    {
    }

    public class TemplateDataChangedEventPayload
    {
        public TemplateDataChangedEventPayload(string source, LeapTemplate templateData)
        {
            Source = source;
            TemplateData = templateData;
        }

        public LeapTemplate TemplateData { get; set; }

        public string Source { get; set; }
    }
}
