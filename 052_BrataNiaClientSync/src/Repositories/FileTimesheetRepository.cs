using System;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using BrataNia.Client.Sync.Configuration;
using BrataNia.Client.Sync.Model;
using BrataNia.Common;
using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Repositories
{
    /// <summary>
    /// Timesheet data as files in the timesheet folder: TimesheetData.xml as the server sends it, and
    /// its parts AccPrefs.xml, AccTaxCodes.xml, AccTaskCodeFees.xml, kept up to date one entry at a
    /// time by the accounting messages; special fees as SpecialFees.json.
    /// </summary>
    internal class FileTimesheetRepository : ITimesheetRepository
    {
        private static string Folder
        {
            get
            {
                var folder = ContextManager.CurrentContext.Storage.TimesheetFolder;
                Directory.CreateDirectory(folder);
                return folder;
            }
        }

        public void Save(TimesheetData timesheetData)
        {
            Arguments.EnsureNotNull(timesheetData, "timesheetData");
            XmlFile.ExclusiveSave(timesheetData.Data, Path.Combine(Folder, "TimesheetData.xml"));
            var prefs = timesheetData.GetAccountingPreferences();
            if (prefs != null) SaveAccountingPreferences(new AccountingPreferences(prefs));
            var taxCodes = timesheetData.GetAccountingTaxCodes();
            if (taxCodes != null) SaveTaxCodes(new TaxCodes(taxCodes));
            var fees = timesheetData.GetAccountingTaskCodeFees();
            if (fees != null) SaveTaskCodeFees(new TaskCodeFees(fees));
        }

        public void SaveAccountingPreferences(AccountingPreferences acctPrefs)
        {
            Arguments.EnsureNotNull(acctPrefs, "acctPrefs");
            XmlFile.ExclusiveSave(acctPrefs.Data, Path.Combine(Folder, "AccPrefs.xml"));
        }

        public void SaveTaxCodes(TaxCodes taxCodes)
        {
            Arguments.EnsureNotNull(taxCodes, "taxCodes");
            XmlFile.ExclusiveSave(taxCodes.Data, Path.Combine(Folder, "AccTaxCodes.xml"));
        }

        public void SaveTaxCode(TaxCode taxCode)
        {
            Arguments.EnsureNotNull(taxCode, "taxCode");
            SaveEntry("AccTaxCodes.xml", "AccTaxCodes", taxCode.Data, e => XmlHelper.GetOptional<string>(e, "Id") == taxCode.TaxCodeId.ToString());
        }

        public void SaveTaskCodeFees(TaskCodeFees taskCodeFees)
        {
            Arguments.EnsureNotNull(taskCodeFees, "taskCodeFees");
            XmlFile.ExclusiveSave(taskCodeFees.Data, Path.Combine(Folder, "AccTaskCodeFees.xml"));
        }

        public void SaveTaskCodeFee(TaskCodeFee taskCodeFee)
        {
            Arguments.EnsureNotNull(taskCodeFee, "taskCodeFee");
            SaveEntry("AccTaskCodeFees.xml", "AccTaskCodeFees", taskCodeFee.Data, e => XmlHelper.GetOptional<string>(e, "TaskCodeId") == taskCodeFee.TaskCodeId.ToString());
        }

        public void SaveSpecialFees(string json)
        {
            File.WriteAllText(Path.Combine(Folder, "SpecialFees.json"), json ?? string.Empty);
        }

        /// <summary>
        /// Replaces the entry the match finds (or adds it) in the list file, creating the file when missing.
        /// </summary>
        private static void SaveEntry(string fileName, string rootName, XElement entry, Func<XElement, bool> match)
        {
            var file = Path.Combine(Folder, fileName);
            var list = File.Exists(file) ? XmlFile.ExclusiveRead(file) : new XElement(rootName);
            foreach (var existing in list.Elements().Where(match).ToList())
            {
                existing.Remove();
            }
            list.Add(new XElement(entry));
            XmlFile.ExclusiveSave(list, file);
        }
    }
}
