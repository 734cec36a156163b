/*
 * Prism events carrying a chosen field format, or the dialog result that closes the window.
 */
using ElriZa.Content.SelriTixter;
using Prism.Events;

namespace ElriZa.Robin.FormatFields
{
    public class SelectedFormatChanged : PubSubEvent<ElriZa.Content.SelriTixter.FieldFormat> { }

    public class CloseWindowEvent : PubSubEvent<bool> { }
}
