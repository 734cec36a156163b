/*
 * Factory returning the ask service and the function service for a given Word Document.
 */
using ElriZa.Content;
using Microsoft.Office.Interop.Word;

namespace ElriZa.Services
{
	public interface IDocumentDataServicesFactory
	{
		ILeapAskService GetILeapAskServiceInstance(Document wordDocument);
		ILeapFunctionService GetILeapFunctionServiceInstance(Document wordDocument);
	}
}
