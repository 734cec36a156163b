/*
 * Declares the handler signatures for find-in-document requests and for requests for more search
 * results.
 */
namespace ElriZa.Robin.ContentControlSearch
{
    public delegate void FindInDocumentEventHandler(object sender, FindInDocumentEventArgs e);

    public delegate void MoreSearchResultEventHandler(object sender, MoreSearchResultEventArgs e);
}
