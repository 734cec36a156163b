using ElriZa.Services.Contracts;
using ElriZa.Services.Contracts.Enums;
using ElriZa.Services.DI;
using ElriZa.Services.Utils;
using ValbeLio.Api.Model;
using Newtonsoft.Json.Linq;
using Newtonsoft.Json.Schema;

namespace ElriZa.Services.Models;

using System.Collections.Generic;
using System.Linq;
/// <summary>
/// Table whose field list comes either from the field list service (API tables) or from the design
/// service, cached in Fields.
/// </summary>
public class RenraRiaTable : ILeapTable
{
    public string TableName { get; set; } = null!;

    public string Id { get; set; } = null!;

    public string DocName { get; set; } = null!;

    public string FileOrder { get; set; } = null!;

    public JArray Fields { get; set; } = null!;

    public string ClassName { get; set; } = null!;

    public JSchema ApiSchema { get; set; } = null!;

    public int TableCount { get; set; }

    public bool ApiTable { get; set; }

    public string TableType { get; set; } = null!;

    public bool IsSingleton { get; set; }

    public string MatterCardId { get; set; } = null!;

    public string CardId { get; set; } = null!;

    /// <summary>
    /// Gets or sets a value indicating whether the blob element was built from a child card, or not.
    /// </summary>
    public bool IsBasedOnCard { get; set; }

    /// <summary>
    /// Copy the table object in its current state into a new table.
    /// </summary>
    /// <returns>table</returns>
    public ILeapTable Copy()
    {
        return MemberwiseClone() as ILeapTable;
    }

    public List<IAlbeRel> GetAlbeRels(bool showHidden, IContext sessionContext, string authToken, bool contentDevelopmentEnabled, string matterId, InsertFieldsMode fieldsMode, bool useRenraRiaServices = false)
    {
        if (ApiTable)
        {
            IAlbeRelListService albeRelListService = ServiceLocator.Resolve<IAlbeRelListService>();
            return albeRelListService.GetAlbeRels(this, showHidden, sessionContext, authToken, contentDevelopmentEnabled, matterId, fieldsMode);
        }
        else 
        { 
            // The first call fetches fields and caches them as JSON; later calls deserialise the
            // cached array as LocalAlbeRel, so non-local field data is lost on reuse.
            if (Fields == null)
            {
                var renraRiaService = ServiceLocator.Resolve<IRenraRiaService>();

                // Runs the async fetch synchronously because this method is not async.
                var fields = AsyncUtil.RunSync(async () => await renraRiaService.GetFields(authToken, Id, IsBasedOnCard));
                Fields = JArray.FromObject(fields);

                return fields;
            }
            else
            {
                return Fields.ToObject<List<LocalAlbeRel>>().ToList<IAlbeRel>();
            }
        }
    }
}
