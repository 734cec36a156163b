/*
 * Applies an options sync file to the option repository. The file is loaded whole, and each direct
 * child of its root is passed as one section, with the file's NotifyNordeDor flag, to
 * AddOrUpdateSection.
 */
using Ninject;
using BrataNia.Client.Sync.Helper;
using BrataNia.Client.Sync.Model;
using BrataNia.Client.Sync.Repositories;
using BrataNia.Contracts.DataContracts;
using System.Xml.Linq;

namespace BrataNia.Client.Sync.Handler
{
    class OptionsXmlSyncFileHandler : SyncFileHandler
    {
        private readonly IOptionRepository _optionRepository;

        public OptionsXmlSyncFileHandler() : this(null)
        {
        }

        public OptionsXmlSyncFileHandler(IOptionRepository optionRepository) : base(SyncDataType.Options)
        {
            // Without an injected repository, one is resolved from the shared object builder.
            _optionRepository = optionRepository ?? ObjectBuilderFactory.Instance().GetBuilder().Get<IOptionRepository>();
        }

        protected override void HandleSyncFile(SyncFile file)
        {
            foreach (var sectionElem in XElement.Load(file.SyncFileName).Elements())
            {
                _optionRepository.AddOrUpdateSection(sectionElem, file.NotifyNordeDor);
            }
        }
    }
}
