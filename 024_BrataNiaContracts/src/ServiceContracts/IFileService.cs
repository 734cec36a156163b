using System;
using System.Collections.Generic;
using System.IO;
using System.ServiceModel;
using BrataNia.Contracts.DataContracts;

namespace BrataNia.Contracts.ServiceContracts
{
    /// <summary>
    /// File transfer: streamed downloads and uploads of files, documents and document registers.
    /// </summary>
    [ServiceContract(Namespace = "http://bratania.example/svc")]
    public interface IFileService
    {
        [OperationContract]
        RemoteFileInfo GetFile(FileRequest request);

        [OperationContract]
        RemoteFileInfo GetDocument(FileRequest request);

        [OperationContract]
        RemoteFileInfo GetDocumentRegister(FileRequest request);

        [OperationContract]
        RemoteFileInfo GetContentApp(FileRequest request);

        [OperationContract]
        string GetContentDatabaseUrl(string filename);

        [OperationContract]
        Stream GetTableFiles(List<string> tableIds);

        [OperationContract]
        void PutFile(RemoteFileInfo request);

        [OperationContract]
        void PutDocument(RemoteFileInfo request);

        [OperationContract]
        void PutDocumentRegister(RemoteFileInfo request);

        [OperationContract]
        string GetUrlForDocumentUpload(Guid firmId, string fileName);
    }
}
