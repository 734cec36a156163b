/*
 * Routed event arguments that carry a field name and its mapping as strings, both set once through
 * the constructor.
 */
using System.Windows;

namespace ElriZa.Robin.ContentControlSearch
{
    public class FindInDocumentEventArgs : RoutedEventArgs
    {
        public string FieldName { get; private set; }
        public string Mapping { get; private set; }

        public FindInDocumentEventArgs(RoutedEvent routedEvent, string fieldName, string mapping) : base(routedEvent)
        {
            FieldName = fieldName;
            Mapping = mapping;
        }
    }
}
