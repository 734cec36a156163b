/*
 * Declares a disposable service contract with two groups of members. The Sync methods each take
 * one model object, or a list of activities, and return nothing. The Get methods take an
 * AccessToken and return contract objects, XML elements or files. Most Get methods also take a
 * requestId Guid alongside the token.
 */
using BrataNia.Client.Sync.Model;
using BrataNia.Contracts.DataContracts;
using System;
using System.Collections.Generic;
using System.Xml.Linq;

namespace BrataNia.Client.Sync.Services
{
    /// <summary>
    /// Because the interface extends IDisposable, every implementation must supply Dispose, so
    /// callers can hold an instance in a using block.
    /// </summary>
    public interface ISyncDataService : IDisposable
    {
        void SyncPerson(Person person);

        void SyncDocument(Document document);

        void SyncRecurringMatter(RecurringMatter recurringMatter);

        void SyncMailing(Mailing mailing);

        void SyncCard(Card card);

        void SyncMatter(Matter matter);

        /// <summary>
        /// This is the only Sync method that takes a batch rather than a single object.
        /// </summary>
        void SyncActivities(List<Activity> activities);

        void SyncTask(Model.Task task);

        void SyncLocalPrecedentChange(LocalPrecedentChange change);

        void SyncPrecedentVersions(FirmPrecedentVersions firmPrecedentVersions);

        void SyncCustomPrecedent(CustomPrecedent customPrecedent);

        void SyncContainer(Container container);

        void SyncBranchInfo(BranchInfo branchInfo);

        void SyncStaff(Staff staff);

        void SyncFirmInfo(FirmInfo firm);

        void SyncSearchOrder(SearchOrder searchOrder);

        void SyncTaskTemplates(UserDefinedTaskList taskList);

        void SyncMatterDocFolder(MatterDocFolder docFolder);

        void SyncAppointment(Model.Appointment appointment);

        Precedent GetPrecedent(AccessToken token, string precedentId, Guid requestId);

        SearchOrder GetSearchOrder(AccessToken token, Guid searchId, Guid requestId);

        XElement GetWordTemplate(AccessToken token, string id);

        XElement GetWordTemplateVersionList(AccessToken token);

        Document GetDocument(AccessToken token, Guid documentId, Guid requestId);

        DocumentHistoryList GetDocumentHistory(AccessToken token, Guid documentId, Guid requestId);

        XElement GetTimesheetData(AccessToken token);

        XElement GetMatterDocList(AccessToken token, Guid matterId, Guid requestId);

        SuburbList GetSuburbList(AccessToken token);

        /// <summary>
        /// C# requires an implementation to assign hasBrokenTables before it returns normally, even
        /// when the returned list is empty.
        /// </summary>
        List<SyncFile> GetTables(AccessToken token, List<string> tableIds, Guid requestId, out bool hasBrokenTables);
    }
}
