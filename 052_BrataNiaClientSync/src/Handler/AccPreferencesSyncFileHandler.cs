/*
 * Applies an AccPreferences sync file to the option store one section at a time. The element
 * reader opened on the file yields elements in turn. Each one is passed, with the file's
 * NotifyNordeDor flag, to the option repository's AddOrUpdateSection, and a debug line is logged
 * once the whole file has been read.
 */
using log4net;
using BrataNia.Client.Sync.Model;
using BrataNia.Client.Sync.Repositories;
using BrataNia.Common.Xml;
using BrataNia.Contracts.DataContracts;

namespace BrataNia.Client.Sync.Handler
{
    class AccPreferencesSyncFileHandler : SyncFileHandler
    {
        private readonly ILog _logger;
        private readonly IOptionRepository _optionRepository;

        public AccPreferencesSyncFileHandler() : this(null)
        {
        }

        public AccPreferencesSyncFileHandler(IOptionRepository optionRepository) : base(SyncDataType.AccPreferences)
        {
            // A null argument, as the parameterless constructor passes, falls back to a new
            // OptionRepository.
            _optionRepository = optionRepository ?? new OptionRepository();
            _logger = LogManager.GetLogger("AccPreferencesSyncFileHandler");
        }

        protected override void HandleSyncFile(SyncFile file)
        {
            using (var elemReader = new XElementReader(file.SyncFileName, "AccPreferences"))
            {
                while (elemReader.Read())
                {
                    var sectionElem = elemReader.Current;
                    _optionRepository.AddOrUpdateSection(sectionElem, file.NotifyNordeDor);
                }
            }
            _logger.Debug("Acc Preferences Ok");
        }
    }
}
