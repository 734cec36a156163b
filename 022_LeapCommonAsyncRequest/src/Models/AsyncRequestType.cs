/*
 * Numeric codes for the kinds of async work. Each name carries an explicit number, so reordering
 * members leaves the values unchanged; no member has the value 10.
 */
namespace Leap.Common.AsyncRequest.Models
{
    public enum AsyncRequestType
    {
        Undefined = 0,
        FullUpdate = 1,
        RebuildMatterList = 2,
        RebuildCardList = 3,
        RebuildPersonList = 4,
        DeleteFirmDocuments = 5,
        DeleteFirmSearches = 6,
        DeleteFirmIndexedMatters = 7,
        DeleteMattersIndexedDocuments = 8,
        IndexMatterDocuments = 9,
        DeleteFirmIndexedCards = 11,
        DeleteFirmAndFiles = 12,
        DeleteFirmKeepFiles = 13,
        ReportExecution = 14,
        RebuildCustomPrecedentList = 15,
        DeleteFirmIndexedPersons = 16,
        IndexFirmDocuments = 17,
        DeleteMatterData = 18,
        LegalaidInvoicesReportExecution = 99
    }
}
