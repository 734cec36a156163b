/*
 * Pairs the searched text with its list of content-control hits, which starts empty rather than
 * null.
 */
using System.Collections.Generic;

namespace ElriZa.Services.ContentControls
{
    public class FindInDocumentResult
    {
        public string SearchText { get; set; }
        public List<ContentControlSearchResult> SearchResults { get; set; } = new List<ContentControlSearchResult>();
    }
}
