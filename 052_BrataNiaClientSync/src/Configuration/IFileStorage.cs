/*
 * Read-only set of path strings used by the sync client. It covers the data roots; the request,
 * response, result and sync folders; one folder per entity kind; the template folders; and the
 * database locations. Implementations supply every value, and callers only read them.
 */
using BrataNia.Client.Sync.Model;

namespace BrataNia.Client.Sync.Configuration
{
    public interface IFileStorage
    {
        string DataRoot { get; }

        string SharedDataRoot { get; }

        string SyncFolder { get; }

        string ResultFolder { get; }

        string LocalRequestFolder { get; }

        string RequestFolder { get; }

        string BinaryWordTemplateFolder { get; }

        string WordTemplateFolder { get; }

        string ResponseFolder { get; }

        string DocumentFolder { get; }

        string DocumentRegisterFolder { get; }

        string MatterFolder { get; }

        string MatterTypeFolder { get; }

        string CardFolder { get; }

        string ContainerFolder { get; }

        string CustomPrecedentFolder { get; }

        string CustomPrecedentListFolder { get; }

        string InfoFolder { get; }

        string ListFolder { get; }

        string LayoutFolder { get; }

        string PersonFolder { get; }

        string MatterListsFolder { get; }

        string PrecedentsFolder { get; }

        string SearchFolder { get; }

        string StaffFolder { get; }

        string SuburbFolder { get; }

        string TableFolder { get; }

        string ImageAndDocumentsDirectory { get; }

        string AdminFolder { get; }

        string MessageFolder { get; }

        string TaskFolder { get; }

        string AppointmentFolder { get; }

        string TaskTemplatesFolder { get; }

        string ListUpdateFolder { get; }

        string TimesheetFolder { get; }

        string LocalPrecedentChangeFolder { get; }

        string RecurringMatterFolder { get; }

        string MailingFolder { get; }

        string AccountingDataFolder { get; }

        string ContentAppFolder { get; }

        string TimeTrackingFolder { get; }

        string DatabaseFolder { get; }

        string DatabaseTempFolder { get; }

        string UserDatabasePath { get; }
    }
}
