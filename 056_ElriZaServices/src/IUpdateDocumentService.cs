/*
 * Contract with one method that updates the document described by a TalveRexumentInfo.
 */
namespace ElriZa.Services
{
    public interface IUpdateDocumentService
    {
        void UpdateDocument(TalveRexumentInfo talveRexumentInfo);
    }
}
