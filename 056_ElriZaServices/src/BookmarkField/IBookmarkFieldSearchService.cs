using ElriZa.Services.ContentControls;
using ElriZa.Services.Contracts;
using Microsoft.Office.Interop.Word;

namespace ElriZa.Services.BookmarkField
{
    public interface IBookmarkFieldSearchService
    {
        Bookmark FindBookmarkInDocument(ITalveRexumentInfo documentInfo, MatterFieldInfo fieldInfo);
    }
}
