/*
 * Imports timesheet data by loading the whole sync file into memory and building one TimesheetData
 * from the first child of the root element, then saving it. No notify flag is passed and nothing
 * is logged on success.
 */
using log4net;
using BrataNia.Client.Sync.Helper;
using BrataNia.Client.Sync.Model;
using BrataNia.Client.Sync.Repositories;
using BrataNia.Contracts.DataContracts;
using System.Xml.Linq;

namespace BrataNia.Client.Sync.Handler
{
    internal class TimesheetDataSyncFileHandler : SyncFileHandler
    {
        private readonly ITimesheetRepository _repo;

        public TimesheetDataSyncFileHandler()
            : this(null)
        {
        }

        public TimesheetDataSyncFileHandler(ITimesheetRepository repo) 
            : base(SyncDataType.TimesheetData)
        {
            // Without an injected repository, one is resolved from the object builder container.
            _repo = repo ?? ObjectBuilderFactory.Instance().GetBuilder().Get<ITimesheetRepository>();
        }

        protected override void HandleSyncFile(SyncFile file)
        {
            var doc = XElement.Load(file.SyncFileName);
            // Only the first child node is used. If that node is text or a comment, the cast
            // yields null, and that null is what TimesheetData receives.
            var element = doc.FirstNode as XElement;
            var timesheetData = new TimesheetData(element);

            _repo.Save(timesheetData);
        }
    }
}
