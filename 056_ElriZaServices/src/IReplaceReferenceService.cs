/*
 * Contract for moving references from an old table id and file order to new ones: first find the
 * fields to replace, then pass that result to ReplaceReferences. The Excel variant works from
 * parsed replacement XML instead.
 */
using ElriZa.Content.Repository;
using System.Threading.Tasks;
using System.Xml.Linq;

namespace ElriZa.Services
{
    public interface IReplaceReferenceService
    {
        GetFieldsToReplaceResult GetFieldsToReplace(IDataStore dataStore, string oldTableId, string oldFileOrder);
        Task ReplaceReferences(IDataStore dataStore, string accessToken, GetFieldsToReplaceResult result, string oldTableId, string oldFileOrder, string newTableId, string newFileOrder);
        Task ExcelReplaceReferences(IDataStore dataStore, string token, ReplaceReferenceInfo replaceReferenceInfo);
        ReplaceReferenceInfo ParseReplacementXml(XElement replacementXML);
    }
}
