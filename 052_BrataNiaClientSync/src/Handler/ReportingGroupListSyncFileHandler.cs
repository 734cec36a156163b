/*
 * Imports reporting group sections from a sync file. Each ReportingGroups element is passed as raw
 * XML to the option repository, which adds the section or updates an existing one, with no
 * intermediate model object.
 */
using BrataNia.Client.Sync.Model;
using log4net;
using BrataNia.Client.Sync.Repositories;
using BrataNia.Common.Xml;
using BrataNia.Contracts.DataContracts;

namespace BrataNia.Client.Sync.Handler
{
    internal class ReportingGroupListSyncFileHandler : SyncFileHandler
    {
        private readonly IOptionRepository _optionRepository;
        private readonly ILog _logger;

        public ReportingGroupListSyncFileHandler() : this(null)
        {
            
        }

        public ReportingGroupListSyncFileHandler(IOptionRepository optionRepository) : base(SyncDataType.ReportingGroupList)
        {
            // A null repository falls back to a new OptionRepository.
            _optionRepository = optionRepository ?? new OptionRepository();
            _logger = LogManager.GetLogger("ReportingGroupListSyncFileHandler");
        }

        protected override void HandleSyncFile(SyncFile file)
        {
            using (var xnReader = new XElementReader(file.SyncFileName, "ReportingGroups"))
            {
                while (xnReader.Read())
                {
                    var xEl = xnReader.Current;
                    // Elements are applied in file order, so when two elements refer to the same
                    // section, the later one is applied last.
                    _optionRepository.AddOrUpdateSection(xEl, file.NotifyNordeDor);
                }
            }
            _logger.Debug(@"Reporting Group List Ok");
        }
    }
}
