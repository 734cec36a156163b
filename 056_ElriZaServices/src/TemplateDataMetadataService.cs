/*
 * Copies type metadata from the content app XML held by the management API into a template that is
 * already loaded. GetMetadataFromApi fetches the XML by template name and parses it for the given
 * region into a second LeapTemplate. It then makes four updates to the current template: table
 * columns and data types, single value data types, data types of fields in grouped single values,
 * and missing e-note tables and texts. Entries are matched by Name, and current entries with no
 * match keep their values. API entries with no match are ignored, except e-notes, which are
 * appended.
 */
using ElriZa.Services.DI;
using ElriZa.Templates.AppData;
using ElriZa.Utilities.Extensions;
using System.Linq;

namespace ElriZa.Services
{
    public class TemplateDataMetadataService : ITemplateDataMetadataService
    {
        private readonly IContentAppManagementApiService _contentAppManagementApiService;

        public TemplateDataMetadataService()
        {
            // Resolved once from the service locator, so the locator must be set up before this
            // class is constructed.
            _contentAppManagementApiService = ServiceLocator.Resolve<IContentAppManagementApiService>();
        }

        public void GetMetadataFromApi(LeapTemplate currentTemplate, string token, string region)
        {
            // Blocks until the API task completes. An empty or whitespace reply leaves the
            // template unchanged.
            var externalXml = _contentAppManagementApiService.GetContentAppXml(token, currentTemplate.Name).Result;

            if (string.IsNullOrWhiteSpace(externalXml))
            {
                return;
            }

            var parsedAppXml = new ContentAppXmlParser().Parse(externalXml.Unquote(), region);

            UpdateTableValuesMetaDataWithTemplateDataFromApi(currentTemplate, parsedAppXml);
            UpdateSingleValuesWithTemplateDataFromApi(currentTemplate, parsedAppXml);
            UpdateGroupedSingleValuesWithTemplateDataFromApi(currentTemplate, parsedAppXml);
            UpdateEnotessWithTemplateDataFromApi(currentTemplate, parsedAppXml);
        }

        private void UpdateTableValuesMetaDataWithTemplateDataFromApi(LeapTemplate leapTemplateFromCurrent, LeapTemplate leapTemplateFromApi)
        {
            // ToDictionary throws ArgumentException if two API tables share a name, which stops
            // the remaining updates.
            var leapTemplateFromApiTables = leapTemplateFromApi.Tables.ToDictionary(a => a.Name, a => a);

            foreach (var table in leapTemplateFromCurrent.Tables)
            {
                if (leapTemplateFromApiTables.ContainsKey(table.Name))
                {
                    // Both lists are taken over whole from the parsed API template rather than
                    // merged with the current ones.
                    table.ColumnNames = leapTemplateFromApiTables[table.Name].ColumnNames;
                    table.DataTypes = leapTemplateFromApiTables[table.Name].DataTypes;
                }
            }
        }

        private void UpdateSingleValuesWithTemplateDataFromApi(LeapTemplate leapTemplateFromCurrent, LeapTemplate leapTemplateFromApi)
        {
            var dictSingleValuesFromApi = leapTemplateFromApi.SingleValues.ToDictionary(a => a.Name, a => a);
            UpdateSingleValuesDataTypes(leapTemplateFromCurrent.SingleValues, dictSingleValuesFromApi);
        }

        private void UpdateGroupedSingleValuesWithTemplateDataFromApi(LeapTemplate leapTemplateFromCurrent, LeapTemplate leapTemplateFromApi)
        {
            var dictGroupedSingleValuesFromApi = leapTemplateFromApi.GroupedSingleValues.ToDictionary(a => a.Name, a => a);

            foreach (var groupedSigleValue in leapTemplateFromCurrent.GroupedSingleValues)
            {
                if (dictGroupedSingleValuesFromApi.ContainsKey(groupedSigleValue.Name))
                {
                    // Fields are matched by name only within the same group. A field named "Date"
                    // in two groups takes its type from its own group.
                    var singleValuesFromApiDict = dictGroupedSingleValuesFromApi[groupedSigleValue.Name].Fields.ToDictionary(a => a.Name, a => a);
                    UpdateSingleValuesDataTypes(groupedSigleValue.Fields, singleValuesFromApiDict);
                }
            }
        }

        private void UpdateSingleValuesDataTypes(System.Collections.Generic.List<SingleValue> singleValuesFromCurrentTemplate, System.Collections.Generic.Dictionary<string, SingleValue> singleValuesFromApiDict)
        {
            foreach (var singleValue in singleValuesFromCurrentTemplate)
            {
                if (singleValuesFromApiDict.ContainsKey(singleValue.Name)) 
                { 
                    singleValue.DataType = singleValuesFromApiDict[singleValue.Name].DataType;
                }
            }
        }

        private void UpdateEnotessWithTemplateDataFromApi(LeapTemplate leapTemplateFromCurrent, LeapTemplate leapTemplateFromApi)
        {
            // Contains relies on the element type's equality to decide what is already present.
            // New entries are appended after the current ones, in API order.
            foreach (var enoteTable in leapTemplateFromApi.ENotesList.ENoteTables)
            {
                if (!leapTemplateFromCurrent.ENotesList.ENoteTables.Contains(enoteTable)) 
                {
                    leapTemplateFromCurrent.ENotesList.ENoteTables.Add(enoteTable);
                }
            }

            foreach (var enoteText in leapTemplateFromApi.ENotesList.ENotes)
            {
                if (!leapTemplateFromCurrent.ENotesList.ENotes.Contains(enoteText))
                {
                    leapTemplateFromCurrent.ENotesList.ENotes.Add(enoteText);
                }
            }
        }
    }
}
