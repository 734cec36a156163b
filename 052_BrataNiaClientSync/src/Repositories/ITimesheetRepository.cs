/*
 * Timesheet and accounting data: timesheet data, accounting preferences, tax codes and task code
 * fees, with each collection also savable one item at a time, and special fees saved as raw JSON.
 * It does not extend IRepository, so IRepositoryFactory.Create cannot produce it.
 */
using BrataNia.Client.Sync.Model;

namespace BrataNia.Client.Sync.Repositories
{
    public interface ITimesheetRepository
    {
        void Save(TimesheetData timesheetData);

        void SaveAccountingPreferences(AccountingPreferences acctPrefs);

        void SaveTaxCodes(TaxCodes taxCodes);

        void SaveTaxCode(TaxCode taxCode);

        void SaveTaskCodeFees(TaskCodeFees taskCodeFees);

        void SaveTaskCodeFee(TaskCodeFee taskCodeFee);

        void SaveSpecialFees(string json);
    }
}
