/*
 * Contract for building lists of IAlbeRel field entries from a table, from a matter's critical
 * dates or from custom fields, and for pulling column names from either a matter value string or a
 * field's JSON schema.
 */
using ElriZa.Services.Contracts.Models;
using ValbeLio.Api.Model;
using Newtonsoft.Json.Schema;
using System.Collections.Generic;

namespace ElriZa.Services.Contracts
{
    public interface IAlbeRelListService
    {
        List<IAlbeRel> GetAlbeRels(ILeapTable leapTable, bool showHidden, IContext sesioncontext, string authToken, bool contentDevelopmentEnabled, string matterId, Enums.InsertFieldsMode fieldsMode);

        List<IAlbeRel> GetCriticalDatesFields(string matterId, bool useRenraRiaServices);

        List<IAlbeRel> GetCustomFields();

        List<string> GetFieldColumnsFromMatterValue(string matterValue);

        List<string> GetFieldColumnsFromFieldSchema(JSchema fieldSchema);
    }
}
