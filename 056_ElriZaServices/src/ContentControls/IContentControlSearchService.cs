using System.Collections.Generic;
using ElriZa.Services.Contracts;

namespace ElriZa.Services.ContentControls
{
    public interface IContentControlSearchService
    {
        List<ContentControlSearchResult> Search(ITalveRexumentInfo talveRexumentInfo, string keyword, bool searchInMapping);
    }

    public partial class ContentControlSearchService
    {
        /// <summary>
        /// The document of the search in progress; each result carries it.
        /// </summary>
        private ITalveRexumentInfo _talveRexumentInfo;
    }
}
