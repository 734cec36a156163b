/*
 * Imports precedent profiles from a sync file in two passes over the same file. The first pass
 * saves each PrecedentProfile element individually. The second pass collects every Precedents
 * element and saves them together in one repository call. The file's NotifyNordeDor flag is
 * forwarded to both saves.
 */
using BrataNia.Client.Sync.Repositories;
using BrataNia.Client.Sync.Model;
using BrataNia.Contracts.DataContracts;
using log4net;
using BrataNia.Common.Xml;
using System.Collections.Generic;

namespace BrataNia.Client.Sync.Handler
{
    internal class PrecedentProfilesSyncFileHandler : SyncFileHandler
    {
        private readonly IPrecedentRepository _repo;

        public PrecedentProfilesSyncFileHandler()
            : this(null)
        {
        }

        /// <summary>
        /// A null repository falls back to the file-backed precedent repository.
        /// </summary>
        public PrecedentProfilesSyncFileHandler(IPrecedentRepository repo) : base(SyncDataType.PrecedentProfiles)
        {
            _repo = repo ?? new FilePrecedentRepository();
        }

        protected override void HandleSyncFile(SyncFile file)
        {
            using (var xnReader = new XElementReader(file.SyncFileName, "PrecedentProfile"))
            {
                while (xnReader.Read())
                {
                    _repo.SavePrecedentProfile(new PrecedentProfile(xnReader.Current), file.NotifyNordeDor);
                }
            }

            // The lists are gathered first so the repository receives them as a single batch. If
            // the file has no Precedents elements, the batch call still runs with an empty list.
            var precedentsLists = new List<PrecedentList>();

            using (var xnReader = new XElementReader(file.SyncFileName, "Precedents"))
            {
                while (xnReader.Read())
                {
                    precedentsLists.Add(new PrecedentList(xnReader.Current));
                }
            }

            _repo.SaveProfilePrecedentLists(precedentsLists, file.NotifyNordeDor);
            LogManager.GetLogger("PrecedentProfilesSyncFileHandler").Debug(@"precedent profiles OK");
        }
    }
}
