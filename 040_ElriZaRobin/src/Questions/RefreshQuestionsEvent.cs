/*
 * Prism pub/sub events: a payload-free questions refresh, and added/updated notices carrying a
 * prompt parameter.
 */
using ElriZa.Content.Models;
using Prism.Events;

namespace ElriZa.Robin.Questions
{
    public class RefreshQuestionsEvent : PubSubEvent
    {
    }

    public class QuestionPromptParameterAddedEvent : PubSubEvent<LeapAskPromptParameter>{ }

    public class QuestionPromptParameterUpdatedEvent : PubSubEvent<LeapAskPromptParameter> { }

}
