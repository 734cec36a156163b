/*
 * Describes the fixed Critical Dates table for one matter, whose field list comes from the field
 * list service rather than from table data. It keeps the matter id given at construction, and
 * GetAlbeRels uses that id instead of its own matterId argument.
 */
using ElriZa.Services.Contracts;
using ElriZa.Services.Contracts.Enums;
using ElriZa.Services.DI;
using ValbeLio.Api.Model;
using Newtonsoft.Json.Linq;
using Newtonsoft.Json.Schema;

namespace ElriZa.Services.Models;

using System.Collections.Generic;

public class LocalCriticalDatesTable : ILeapTable
{
    private readonly string _matterId;
    /// <summary>
    /// Copied from the static name when each instance is created; changing the static later leaves
    /// existing tables untouched.
    /// </summary>
    public string TableName { get; set; } = LocalCriticalDatesTableName;

    public string Id { get; set; } = "-88";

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

    public LocalCriticalDatesTable(string matterId)
    {
        _matterId = matterId;
    }

    /// <summary>
    /// Copy the table object in its current state into a new table.
    /// </summary>
    /// <returns>table</returns>
    public ILeapTable Copy()
    {
        // Shallow copy: the clone keeps the same matter id and shares the Fields array and
        // ApiSchema.
        return MemberwiseClone() as ILeapTable;
    }

    /// <summary>
    /// Every argument except useRenraRiaServices is ignored, including showHidden and matterId.
    /// </summary>
    public List<IAlbeRel> GetAlbeRels(bool showHidden, IContext sessionContext, string authToken, bool contentDevelopmentEnabled, string matterId, InsertFieldsMode insertFieldsMode, bool useRenraRiaServices = false)
    {
        IAlbeRelListService albeRelListService = ServiceLocator.Resolve<IAlbeRelListService>();

        return albeRelListService.GetCriticalDatesFields(_matterId, useRenraRiaServices);
    }

    public static string LocalCriticalDatesTableName = "Critical Dates";
}
