/*
 * Unpacks a docs-conversion sync file into the DocsConversion folder under the Data directory of
 * the current context's storage root.
 */
using BrataNia.Common;
using BrataNia.Client.Sync.Configuration;
using System.IO;

namespace BrataNia.Client.Sync.Handler
{
	internal class DocsConversionSyncFileHandler : SyncFileHandler
	{
		private readonly ICompressionService _compressionService;

		public DocsConversionSyncFileHandler() : this(null) { }

		public DocsConversionSyncFileHandler(ICompressionService compressionService)
			: base(Contracts.DataContracts.SyncDataType.DocsConversion)
		{
			_compressionService = compressionService ?? new CompressionService();
		}

		protected override void HandleSyncFile(Model.SyncFile file)
		{
			// For a DataRoot of D:\Store, the target becomes D:\Store\Data\DocsConversion.
			string dataDir = Path.Combine(ContextManager.CurrentContext.Storage.DataRoot, "Data");
			string unzipDir = Path.Combine(dataDir, "DocsConversion");

			// CreateDirectory also creates a missing Data folder on the way.
			if (!Directory.Exists(unzipDir))
			{
				Directory.CreateDirectory(unzipDir);
			}
			_compressionService.Unzip(file.SyncFileName, unzipDir, true);
		}
	}
}
