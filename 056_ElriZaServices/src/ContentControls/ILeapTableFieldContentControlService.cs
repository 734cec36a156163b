using ElriZa.Services.Contracts;
using Microsoft.Office.Interop.Word;

namespace ElriZa.Services.ContentControls
{
    public interface ILeapTableFieldContentControlService
    {
        ContentControl InsertTableField(IWordDocumentProvider documentProvider, TableFieldInfo tableFieldInfo);
        ContentControl BuildTableField(IWordDocumentProvider documentProvider, TableFieldInfo tableFieldInfo, params string[] propertyNames);
        ContentControl BuildFootnoteTableField(IWordDocumentProvider documentProvider, TableFieldInfo tableFieldInfo);
    }
}
