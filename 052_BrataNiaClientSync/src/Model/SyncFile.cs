/*
 * Describes a sync file by its path, along with its data type, its size and whether NordeDor
 * should be notified. The type comes from SetSyncType or, failing that, from the parser reading
 * the file. The size is read from disk once and then kept.
 */
using System.IO;
using BrataNia.Client.Sync.Handler;
using BrataNia.Contracts.DataContracts;

namespace BrataNia.Client.Sync.Model
{
    public class SyncFile
    {
        private const int NotAssigned = -1;

        private readonly string _syncfile;
        private readonly ISyncTypeParser _parser;
        private long _fileSize = -1;
        private SyncDataType _dataType;

        public bool NotifyNordeDor { get; }

        public SyncFile(string syncfile) : this(syncfile,null, false)
        {
        }

        public SyncFile(string syncfile, ISyncTypeParser parser, bool notifyNordeDor)
        {
            _syncfile = syncfile;
            // Without a parser, a SyncTypeXmlReaderParser is used.
            _parser = parser ?? new SyncTypeXmlReaderParser();
            NotifyNordeDor = notifyNordeDor;
        }

        /// <summary>
        /// Returns this, so the type can be set while the object is being built.
        /// </summary>
        public SyncFile SetSyncType(SyncDataType dataType)
        {
            _dataType = dataType; 
            return this;
        }

        public SyncDataType GetSyncType()
        {
            // When _dataType holds anything but None it is returned as is. Otherwise the file is
            // parsed on every call, because the parsed value is not stored.
            if (_dataType != SyncDataType.None)
            {
                return _dataType;
            }
            return _parser.Parse(_syncfile);
        }


        public string SyncFileName => _syncfile;

        public bool IsZipFile()
        {
            // The check ignores case, so both a.zip and A.ZIP count.
            return SyncFileName.ToLower().EndsWith(".zip");
        }

        public long FileSize
        {
            get
            {
                // -1 marks the size as not yet read. FileInfo.Length throws FileNotFoundException
                // if the file is gone at first access.
                if (_fileSize == NotAssigned)
                {
                    _fileSize = new FileInfo(_syncfile).Length;
                }
                return _fileSize;
            }
            
        }
    }
}
