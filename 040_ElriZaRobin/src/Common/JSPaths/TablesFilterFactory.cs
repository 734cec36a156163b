/*
 * Maps an insert mode to the TablesFilter used when listing tables. Field, Table, WorkSheet and
 * BookMark each get fixed flags, and any other mode gets a TablesFilter with its default values.
 */
using ElriZa.Services.Contracts;
using ElriZa.Services.Contracts.Enums;
using ElriZa.Services.Contracts.Models;

namespace ElriZa.Robin.Common.JSPaths
{
    public class TablesFilterFactory
    {
        public static TablesFilter GetFilter(InsertFieldsMode mode)
        {
            switch (mode)
            {
                case InsertFieldsMode.Field:
                    // Field mode limits the list to card-based, unique tables.
                    return new TablesFilter { CardBasedTablesOnly = true, UniqueTablesOnly = true };
                case InsertFieldsMode.Table:
                    // Table and WorkSheet modes build identical filters: unique, non-singleton
                    // tables.
                    return new TablesFilter { UniqueTablesOnly = true, NonSingletonOnly = true };
                case InsertFieldsMode.WorkSheet:
                    return new TablesFilter { UniqueTablesOnly = true, NonSingletonOnly = true};
                case InsertFieldsMode.BookMark:
                    // BookMark mode clears the other three restrictions explicitly and sets only
                    // BookMarkFieldsOnly.
                    return new TablesFilter { CardBasedTablesOnly = false, UniqueTablesOnly = false, NonSingletonOnly = false , BookMarkFieldsOnly = true};
                default:
                    return new TablesFilter();
            }
        }
    }
}
