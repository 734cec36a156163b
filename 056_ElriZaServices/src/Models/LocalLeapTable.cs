using ElriZa.Services.Contracts;
using ElriZa.Services.Contracts.Enums;
using ElriZa.Services.DI;
using ElriZa.Services.Utils;
using ValbeLio.Api.Model;
using Newtonsoft.Json.Linq;
using Newtonsoft.Json.Schema;
using System.Collections.Generic;
using System.Xml.Linq;

namespace ElriZa.Services.Models;

/// <summary>
/// General table whose fields always come from the field list service.
/// </summary>
public class LocalLeapTable : ILeapTable
{
    public string BasicTableName { get; set; } = null!;

    public string TableName { get; set; } = null!;

    public string Id { get; set; } = null!;

    public string DocName { get; set; } = null!;

    /// <summary>
    /// Defaults to file order "1" unless set.
    /// </summary>
    public string FileOrder { get; set; } = "1";

    public JArray Fields { get; set; } = null!;

    public string ClassName { get; set; } = null!;

    public JSchema ApiSchema { get; set; } = null!;

    public int TableCount { get; set; }

    public bool ApiTable { get; set; }

    public string TableType { get; set; } = null!;

    public string JSName { get; set; } = null!;

    public bool BasedOnCard { get; set; }

    public string MatterCardId { get; set; } = null!;

    public string CardId { get; set; } = null!;

    /// <summary>
    /// IsDownloaded property to show wether get document from separate folder or base folder
    /// </summary>
    public bool IsDownloaded { get; set; } = false;

    /// <summary>
    /// Gets or sets a value indicating whether the table is deleted.
    /// </summary>
    public bool IsDeletedTable { get; set; } = false;

    /// <summary>
    /// Gets a value indicating whether this table is a singleton table or not
    /// </summary>
    public bool IsSingleton { get; set; }

    /// <summary>
    /// Gets or sets a value indicating whether or not the blob element was built from a child card, or not.
    /// </summary>
    public bool IsBasedOnCard { get; set; }

    /// <summary>
    /// Gets or sets the <c>XElement</c> of the table.
    /// </summary>
    public XElement TableXml { get; set; } = null!;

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
        IAlbeRelListService albeRelListService = ServiceLocator.Resolve<IAlbeRelListService>();
        return albeRelListService.GetAlbeRels(this, showHidden, sessionContext, authToken, contentDevelopmentEnabled, matterId, fieldsMode);
    }
}
