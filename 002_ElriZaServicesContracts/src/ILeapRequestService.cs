/*
 * Declares requests sent on behalf of a process: opening, previewing, auto-saving and creating
 * documents, reading XML values, and asking for an auth token.
 */
using ElriZa.Services.Contracts.Enums;
using ElriZa.Services.Contracts.Models;
using System.Collections.Generic;

namespace ElriZa.Services.Contracts
{
	public interface ILeapRequestService
	{
		void OpenDocument(int processId, string matterId, string documentId, string codeDocument);

		void PreviewDocument(int processId, string matterId, string documentId, string documentName, RenmeNiaWindow window);

		/// <summary>
		/// This is the only member that takes no process id and returns data; the others return
		/// void.
		/// </summary>
		Dictionary<string, string> GetXmlValues(string entity, string modifier, string recordId, List<string> xpaths);

		void AutoSaveDocument(int processId, ITalveRexumentInfo documentInfo, string savedCopyPath);

		void RequestLeapAuthToken(int processId);

		void CreateDocument(int processId, string matterId, CreateDocumentRequest request);
	}
}
