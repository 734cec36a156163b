/*
 * Routed event arguments carrying one document search result together with its field name and
 * mapping type; all three are set once in the constructor and are read-only outside.
 */
using ElriZa.Content.Contracts.Models;
using ElriZa.Services.ContentControls;
using System.Windows;

namespace ElriZa.Robin.ContentControlSearch
{
    public class MoreSearchResultEventArgs : RoutedEventArgs
    {
        public FindInDocumentResult SearchResult { get; private set; }
        public MappingType MappingType { get; private set; }
        public string FieldName { get; private set; }

        public MoreSearchResultEventArgs(RoutedEvent routedEvent, FindInDocumentResult searchResult,
            string fieldName, MappingType mappingType) : base(routedEvent)
        {
            this.SearchResult = searchResult;
            this.MappingType = mappingType;
            this.FieldName = fieldName;
        }
    }
}
