/*
 * Removes per-matter data from a mail profile. CleanMatterBasedCache deletes nickname entries
 * whose names contain a parenthesised SQLite table name. CleanContactsFolder deletes contacts
 * subfolders whose names start with LEAP_CONTACTS_FOLDER_PREFIX. Both log any exception and return
 * false instead of throwing, so removals made before the failure stay in place.
 */
using ElriZa.Services.Contracts;
using ElriZa.Services.Contracts.Models;
using ElriZa.Services.Logging;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Microsoft.Office.Interop.Outlook;

namespace ElriZa.Services
{
    public class AutomationMaintenanceService : IAutomationMaintenanceService
    {
        private const string LEAP_CONTACTS_FOLDER_PREFIX = "Matter #";

        private readonly ILeapPathService _leapPathService;
        private readonly ISqliteTableListService _sqliteTableListService;
        private readonly ILogger _logger;

        public AutomationMaintenanceService(ILeapPathService leapPathService, ISqliteTableListService sqliteTableListService)
        {
            _logger = LoggerFactory.Create<AutomationMaintenanceService>();
            _leapPathService = leapPathService;
            _sqliteTableListService = sqliteTableListService;
        }
        public async Task<bool> CleanMatterBasedCache(dynamic currentRDOSession)
        {
            try
            {
                var tableNames = new List<string>();
                var tableList = await _sqliteTableListService.GetTableList();
                if (tableList != null && tableList.Any())
                {
                    // Wrapping each name in parentheses means a nickname matches only when it
                    // contains, for example, "(Matter12)", not a bare "Matter12".
                    tableNames = tableList.Where(t => !string.IsNullOrWhiteSpace(t.Name)).Select(t => $"({t.Name})").ToList();

                    if (tableNames.Count > 0)
                    {
                        var nicknames = currentRDOSession.GetNicknames();

                        // The collection is 1-based and removing item i shifts later items down,
                        // so walking from the end keeps the unvisited indexes valid.
                        for (int i = nicknames.Count; i >= 1; i--)
                        {
                            string nickname = nicknames[i].Name;
                            // True when at least one wrapped table name is a substring of the
                            // nickname; string.Contains here is case-sensitive.
                            if (string.IsNullOrWhiteSpace(tableNames.Where(t => nickname.Contains(t)).FirstOrDefault()) is false)
                            {
                                nicknames.Remove(i);
                                // Saving after each removal persists it immediately, so an
                                // exception later in the loop does not undo earlier removals.
                                nicknames.Save();
                            }
                        }
                    }
                }
                // Also reached when the table list is null or empty, in which case nothing is
                // removed but true is still returned.
                return true;
            }
            catch (System.Exception ex)
            {
                _logger.Error(ex);
                return false;
            }
        }

        public bool CleanContactsFolder(dynamic currentOutlookSession)
        {
            try
            {
                // A null contacts folder removes nothing and still returns true.
                RemoveContactsFolder(currentOutlookSession.GetDefaultFolder(OlDefaultFolders.olFolderContacts));
                return true;
            }
            catch (System.Exception ex)
            {
                _logger.Error(ex);
                return false;
            }
        }

        private void RemoveContactsFolder(MAPIFolder folder)
        {
            if (folder != null)
            {
                // Backward walk for the same reason as the nickname loop: deleting a subfolder
                // shifts the 1-based indexes after it.
                for (int i = folder.Folders.Count; i >= 1; i--)
                {
                    var subFolder = folder.Folders[i];
                    //delete matter based contacts folder
                    if (subFolder.Name.StartsWith(LEAP_CONTACTS_FOLDER_PREFIX))
                    {
                        subFolder.Delete();
                    }
                }
            }
        }
    }
}
