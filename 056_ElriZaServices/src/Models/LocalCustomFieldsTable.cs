/*
 * Describes the fixed Custom Fields table, with id "-4", file order "1", singleton by default and
 * never based on a card. Its field list comes from the field list service's custom field call,
 * which receives no arguments from here.
 */
using ElriZa.Services.Contracts;
using ElriZa.Services.DI;
using Newtonsoft.Json.Linq;
using Newtonsoft.Json.Schema;
using System.Collections.Generic;

using ElriZa.Services.Contracts.Enums;
using ValbeLio.Api.Model;

namespace ElriZa.Services.Models
{
#pragma warning disable
    public class LocalCustomFieldsTable : ILeapTable
    {
        public static string CustomFieldsTableName = "Custom Fields";
        /// <summary>
        /// Copied from the static name at construction; because the static is writable, later
        /// changes reach only new instances.
        /// </summary>
        public string TableName { get; set; } = CustomFieldsTableName;

        public string Id { get;  set; } = "-4";

        public string DocName { get; set; } = null!;

        public string FileOrder { get; set; } = "1";

        public JArray Fields { get; set; } = null!;

        public string ClassName { get; set; } = null!;

        public JSchema ApiSchema { get; set; } = null!;

        public int TableCount { get; set; }

        public bool ApiTable { get; set; }

        public string TableType { get; set; } = null!;

        public string MatterCardId { get; set; } = null!;

        public string CardId { get; set; } = null!;

        public bool IsBasedOnCard => false;

        public bool IsSingleton { get; set; } = true;

        /// <summary>
        /// Copy the table object in its current state into a new table.
        /// </summary>
        /// <returns>table</returns>
        public ILeapTable Copy()
        {
            // Shallow copy: the clone shares Fields and ApiSchema with the original.
            return MemberwiseClone() as ILeapTable;
        }

        /// <summary>
        /// All arguments are ignored, so every call makes the same request whatever the session,
        /// token or mode.
        /// </summary>
        public List<IAlbeRel> GetAlbeRels(bool showHidden, IContext sessionContext, string authToken, bool contentDevelopmentEnabled, string matterId, InsertFieldsMode fieldsMode, bool useRenraRiaServices = false)
        {
            var albeRelListService = ServiceLocator.Resolve<IAlbeRelListService>();

            return albeRelListService.GetCustomFields();
        }
    }
#pragma warning restore
}
