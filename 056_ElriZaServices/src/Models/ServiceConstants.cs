/*
 * Card types numbered 1 to 6, accounting modes, and internal string constants for API table and
 * legal rate path prefixes.
 */
namespace ElriZa.Services.Models
{
    public enum CardType
    {
        People = 1,
        BusinessPartnership = 2,
        Company = 3,
        GovernmentDepartment = 4,
        Trust = 5,
        Other = 6
    }

    public enum LeapAccounting
    {
        IncludeAccounting,
        SplitAccounting,
        NoAccounting
    }

    internal static class ServiceConstants
    {
        internal const string API_TABLES_PATH_PREFIX = "apiTables";
        /// <summary>
        /// Extends API_TABLES_PATH_PREFIX with a dot and the table name.
        /// </summary>
        internal const string BULK_INVOICE_TABLE_PREFIX = "apiTables.BulkInvoice";
        internal const string LEGAL_RATE_TABLES_PATH_PREFIX = "legalRates";
        internal const string CUSTOM_FIELD_TABLE_ID = "-4";
    }
}
