/*
 * Turns three root folders into the fixed set of folder paths the sync client uses: per-user data
 * lives under DataRoot, mostly in its Data subfolder, while the request, response, result,
 * template and content app folders sit under SharedDataRoot. Every path is recomputed with
 * Path.Combine on each read, so nothing is created or checked on disk here. AppRoot is only stored
 * and exposed; no path derives from it.
 */
using System.IO;

namespace BrataNia.Client.Sync.Configuration
{
    public class FileStorage : IFileStorage
    {
        public FileStorage(string appRoot, string dataRoot, string sharedDataRoot)
        {
            // Roots are taken as given; Path.Combine throws on a null root when a path property is
            // read, and an empty DataRoot yields relative paths such as Data\Sync.
            DataRoot = dataRoot;
            AppRoot = appRoot;
            SharedDataRoot = sharedDataRoot;
        }

        private void EnsureDirectories()
        {
        }

        /// <summary>
        /// Per-user root; MyContext passes the last login's user data path, or an empty string when
        /// no session exists.
        /// </summary>
        public string DataRoot { get; private set; }

        public string AppRoot { get; private set; }

        public string SharedDataRoot { get; private set; }

        public string SyncFolder
        {
            // Example: DataRoot C:\Client gives C:\Client\Data\Sync.
            get { return Path.Combine(DataRoot, @"Data\Sync"); }
        }

        public string ResultFolder
        {
            // Shared folder: with SharedDataRoot D:\Shared this is D:\Shared\Result, and the
            // request, response and template folders below follow the same pattern.
            get { return Path.Combine(SharedDataRoot, @"Result"); }
        }

        public string LocalRequestFolder
        {
            get { return Path.Combine(SharedDataRoot, @"LocalRequest"); }
        }

        public string RequestFolder
        {
            get { return Path.Combine(SharedDataRoot, @"Request"); }
        }

        public string ResponseFolder
        {
            get { return Path.Combine(SharedDataRoot, @"Response"); }
        }

        public string BinaryWordTemplateFolder
        {
            // Binary templates are shared, whereas WordTemplateFolder below is per user under
            // Data\WordTemplates.
            get { return Path.Combine(SharedDataRoot, @"Templates"); }
        }

        public string ContentAppFolder
        {
            // Two levels deep: SharedDataRoot\Extras\ContentApps.
            get { return Path.Combine(SharedDataRoot, @"Extras\ContentApps"); }
        }
        
        public string WordTemplateFolder
        {
            get { return Path.Combine(DataRoot, @"Data\WordTemplates"); }
        }

        public string DocumentFolder
        {
            get { return Path.Combine(DataRoot, @"Data\Documents"); }
        }

        public string MatterFolder
        {
            get { return Path.Combine(DataRoot, @"Data\Matters"); }
        }


        public string MatterTypeFolder
        {
            get { return Path.Combine(DataRoot, @"Data\MatterTypes"); }
        }

        public string CardFolder
        {
            get { return Path.Combine(DataRoot, @"Data\Cards"); }
        }


        public string ContainerFolder
        {
            get { return Path.Combine(DataRoot, @"Data\Containers"); }
        }

        public string CustomPrecedentFolder
        {
            get { return Path.Combine(DataRoot, @"Data\CustomPrecedents"); }
        }

        public string CustomPrecedentListFolder
        {
            get { return Path.Combine(DataRoot, @"Data\CustomPrecedentLists"); }
        }

        public string InfoFolder
        {
            get { return Path.Combine(DataRoot, @"Data\Info"); }
        }

        public string ListFolder
        {
            get { return Path.Combine(DataRoot, @"Data\Lists"); }
        }

        public string LayoutFolder
        {
            get { return Path.Combine(DataRoot, @"Data\Layouts"); }
        }

        public string PersonFolder
        {
            get { return Path.Combine(DataRoot, @"Data\Persons"); }
        }

        public string MatterListsFolder
        {
            get { return Path.Combine(DataRoot, @"Data\MatterLists"); }
        }

        public string PrecedentsFolder
        {
            get { return Path.Combine(DataRoot, @"Data\Precedents"); }
        }

        public string SearchFolder
        {
            get { return Path.Combine(DataRoot, @"Data\Search"); }
        }

        public string StaffFolder
        {
            get { return Path.Combine(DataRoot, @"Data\Staff"); }
        }

        public string SuburbFolder
        {
            get { return Path.Combine(DataRoot, @"Data\Suburbs"); }
        }

        public string TableFolder
        {
            get { return Path.Combine(DataRoot, @"Data\Tables"); }
        }

        public string ImageAndDocumentsDirectory
        {
            // This folder and the document register below lie outside the Data subfolder, directly
            // beneath DataRoot in a folder whose name contains spaces.
            get { return Path.Combine(DataRoot, @"LEAP Documents and Images\LEAP Documents"); }
        }

        public string DocumentRegisterFolder
        {
            get { return Path.Combine(DataRoot, @"LEAP Documents and Images\DocumentRegister"); }
        }

        public string AdminFolder
        {
            get { return Path.Combine(DataRoot, @"Data\Admin"); }
        }


        public string MessageFolder
        {
            get { return Path.Combine(DataRoot, @"Data\Messages"); }
        }

        public string TaskFolder
        {
            get { return Path.Combine(DataRoot, @"Data\Tasks"); }
        }

        public string AppointmentFolder
        {
            get { return Path.Combine(DataRoot, @"Data\Appointments"); }
        }

        public string TaskTemplatesFolder
        {
            get { return Path.Combine(DataRoot, @"Data\TaskTemplates"); }
        }

        public string TimesheetFolder
        {
            get { return Path.Combine(DataRoot, @"Data\Timesheet"); }
        }

        /// <summary>
        /// Nested two levels: Data\Locals\Precedent.
        /// </summary>
        public string LocalPrecedentChangeFolder
        {
            get { return Path.Combine(DataRoot, @"Data\Locals\Precedent"); }
        }

        public string ListUpdateFolder
        {
            get { return Path.Combine(DataRoot, @"Data\ListUpdate"); }
        }

        public string RecurringMatterFolder
        {
            get { return Path.Combine(DataRoot, @"Data\RecurringMatters"); }
        }

        public string MailingFolder
        {
            get { return Path.Combine(DataRoot, @"Data\Mailings"); }
        }

        public string AccountingDataFolder
        {
            get { return Path.Combine(DataRoot, @"Data\Accounting"); }
        }

        public string TimeTrackingFolder
        {
            get { return Path.Combine(DataRoot, @"Data\TimeTracking"); }
        }

        public string DatabaseFolder
        {
            // Parent of both the temp folder and the user database file.
            get { return Path.Combine(DataRoot, @"Data\Database"); }
        }
        public string DatabaseTempFolder
        {
            get { return Path.Combine(DataRoot, @"Data\Database\Temp"); }
        }

        public string UserDatabasePath
        {
            // The SQLite user database file, Data\Database\User.db; ContextManager creates the
            // directory and an empty file here when it is missing.
            get { return Path.Combine(DatabaseFolder, "User.db"); }
        }
    }
}
