/*
 * Moves the references held by asks, functions and conditional fields from one table id and file
 * order to another. GetFieldsToReplace collects the affected field ids from the three collections
 * and flags which of them need changing. GetNewJsPaths then asks the local calc service for each
 * field's JS path under the new table. ReplaceReferences uses that map to rewrite the flagged
 * collections and save them. ExcelReplaceReferences takes the same route through
 * ICustomXmlPartService, using the ReplaceReferenceInfo that ParseReplacementXml builds.
 */
using ElriZa.Content;
using ElriZa.Content.Interop;
using ElriZa.Content.Repository;
using ElriZa.Services.Contracts.Enums;
using ElriZa.Services.DI;
using ElriZa.Services.Extensions;
using ValbeLio.Api.Model;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Xml.Linq;

namespace ElriZa.Services
{
  public class ReplaceReferenceService : IReplaceReferenceService
  {
    /// <summary>
    /// Supplies the local calc service used for JS path lookups; every other collaborator comes
    /// from static factories or the service locator.
    /// </summary>
    private LocalCalcServiceFactory _localCalcServiceFactory;

    public ReplaceReferenceService(LocalCalcServiceFactory localCalcServiceFactory)
    {
      _localCalcServiceFactory = localCalcServiceFactory;
    }

    /// <summary>
    /// All five child elements must exist, since .Value on a missing one throws
    /// NullReferenceException. File orders stay strings here and are parsed only when field
    /// definitions are built.
    /// </summary>
    public ReplaceReferenceInfo ParseReplacementXml(XElement replacementXML)
    {
      return new ReplaceReferenceInfo()
      {
        CurrentTableId = replacementXML.Element("Current_File_Code").Value,
        CurrentFileOrder = replacementXML.Element("Current_File_Order").Value,
        NewTableId = replacementXML.Element("New_File_Code").Value,
        NewFileOrder = replacementXML.Element("New_File_Order").Value,
        NewDocTableName = replacementXML.Element("New_Doc_Table_Name").Value
      };
    }

    /// <summary>
    /// Each collection is loaded and searched for field ids tied to the old table and file order. A
    /// flag is set only for a collection that returned some, so ReplaceReferences rewrites and
    /// saves just those.
    /// </summary>
    public GetFieldsToReplaceResult GetFieldsToReplace(IDataStore dataStore, string oldTableId, string oldFileOrder)
    {
      GetFieldsToReplaceResult result = new GetFieldsToReplaceResult();

      var fieldIds = CustomXmlServiceFactory.CreateLeapAskService(dataStore).GetAsks().GetFieldIds(oldTableId, oldFileOrder);
      if (fieldIds.Count > 0)
      {
        result.fieldIds.AddRange(fieldIds);
        result.ReplaceRefLeapAsk = true;
      }

      fieldIds = CustomXmlServiceFactory.CreateLeapFunctionService(dataStore).getFunctions().GetFieldIds(oldTableId, oldFileOrder);
      if (fieldIds.Count > 0)
      {
        result.fieldIds.AddRange(fieldIds);
        result.ReplaceRefFunctions = true;
      }

      fieldIds = CustomXmlServiceFactory.CreateLeapConditionalFieldService(dataStore).getConditionalFields().GetFieldIds(oldTableId, oldFileOrder);
      if (fieldIds.Count > 0)
      {
        result.fieldIds.AddRange(fieldIds);
        result.ReplaceRefConditionalFields = true;
      }

      // One field can be referenced from several collections. Removing duplicates keeps the
      // first-seen order and stops Dictionary.Add in GetNewJsPaths from throwing on a repeated
      // key.
      result.fieldIds = result.fieldIds.Distinct().ToList();
      return result;
    }

    /// <summary>
    /// Builds one field definition per id, fetches all JS paths in a single call and pairs them
    /// back by position. The service must return at least one path per id, in the order of
    /// fieldIds, or the indexing below fails.
    /// </summary>
    private async Task<Dictionary<string, string>> GetNewJsPaths(string accessToken, string newTableId, string newFileOrder, IList<string> fieldIds)
    {
      Dictionary<string, string> jsPathsDict = new Dictionary<string, string>();

      // Get new JsPath for each ask based on new TableId and FileOrder
      FieldDefinition[] fieldDefs = CreateNewFieldDefsFromOldFieldIds(accessToken, newTableId, newFileOrder, fieldIds);
      var jsPaths = await _localCalcServiceFactory.Resolve(CommunicationServiceType.LocalCalc).GetJsPaths(accessToken, fieldDefs);

      int index = 0;
      foreach (var fieldId in fieldIds)
      {
        jsPathsDict.Add(fieldId, jsPaths[index]);
        index++;
      }

      return jsPathsDict;
    }

    /// <summary>
    /// Both the field lookup and the rewrite here go through ICustomXmlPartService, which also
    /// receives the new document table name; only the JS path lookup is shared with
    /// ReplaceReferences.
    /// </summary>
    public async Task ExcelReplaceReferences(IDataStore dataStore, string token, ReplaceReferenceInfo replaceReferenceInfo)
    {
      var customXmlPartService = ServiceLocator.Resolve<ICustomXmlPartService>();

      var fieldIds = customXmlPartService.GetFieldsToReplace(dataStore, replaceReferenceInfo.CurrentTableId, replaceReferenceInfo.CurrentFileOrder);
      var jsPathsDict = await GetNewJsPaths(token, replaceReferenceInfo.NewTableId, replaceReferenceInfo.NewFileOrder, fieldIds);
      customXmlPartService.ReplaceReferences(dataStore, replaceReferenceInfo.CurrentTableId, replaceReferenceInfo.CurrentFileOrder, replaceReferenceInfo.NewTableId, replaceReferenceInfo.NewFileOrder, jsPathsDict, replaceReferenceInfo.NewDocTableName);
    }

    /// <summary>
    /// result should come from GetFieldsToReplace for the same data store and old table. All JS
    /// paths are fetched before anything is changed, so a failed lookup saves nothing. Each flagged
    /// collection is reloaded, every item's mapping is rewritten, and the whole collection is saved
    /// back.
    /// </summary>
    public async Task ReplaceReferences(IDataStore dataStore, string accessToken, GetFieldsToReplaceResult result, string oldTableId, string oldFileOrder,
      string newTableId, string newFileOrder)
    {
      // Get new JsPath for each ask based on new TableId and FileOrder
      var jsPathsDict = await GetNewJsPaths(accessToken, newTableId, newFileOrder, result.fieldIds);

      //Get and replace asks
      if (result.ReplaceRefLeapAsk)
      {
        var leapAskService = CustomXmlServiceFactory.CreateLeapAskService(dataStore);
        var allAsks = leapAskService.GetAsks();
        foreach (var ask in allAsks)
        {
          ask.ReplaceMapping(oldTableId, oldFileOrder, newTableId, newFileOrder, jsPathsDict);
        }

        leapAskService.Save(allAsks);
      }

      //Get and replace functions
      if (result.ReplaceRefFunctions)
      {
        var leapFunctionService = CustomXmlServiceFactory.CreateLeapFunctionService(dataStore);
        var allFunctions = leapFunctionService.getFunctions();
        foreach (var function in allFunctions)
        {
          function.ReplaceMapping(oldTableId, oldFileOrder, newTableId, newFileOrder, jsPathsDict);
        }

        leapFunctionService.Save(allFunctions);
      }

      //Get and replace conditional fields
      if (result.ReplaceRefConditionalFields)
      {
        var leapConditionalFieldService = CustomXmlServiceFactory.CreateLeapConditionalFieldService(dataStore);
        var allConditionalFields = leapConditionalFieldService.getConditionalFields();
        foreach (var conditionalFields in allConditionalFields)
        {
          conditionalFields.ReplaceMapping(oldTableId, oldFileOrder, newTableId, newFileOrder, jsPathsDict);
        }

        leapConditionalFieldService.Save(allConditionalFields);
      }
    }

    /// <summary>
    /// newFileOrder must be an integer string; otherwise int.Parse throws FormatException before
    /// the calc service is called. Each definition pairs an old field id with the new table id and
    /// file order.
    /// </summary>
    private ValbeLio.Api.Model.FieldDefinition[] CreateNewFieldDefsFromOldFieldIds(string accessToken, string newTableId, string newFileOrder, IList<string> fieldIds)
    {
      List<ValbeLio.Api.Model.FieldDefinition> fieldDefs = new List<ValbeLio.Api.Model.FieldDefinition>();
      foreach (var fieldId in fieldIds)
      {
        FieldDefinition fieldDef = new FieldDefinition()
        {
          TableId = newTableId,
          FileOrder = int.Parse(newFileOrder),
          FieldId = fieldId
        };

        fieldDefs.Add(fieldDef);
      }

      return fieldDefs.ToArray();
    }
  }

  /// <summary>
  /// Holds the field ids to look up and which of the three collections reference the old table. The
  /// list starts empty so GetFieldsToReplace can append to it.
  /// </summary>
  public class GetFieldsToReplaceResult
  {
    public List<string> fieldIds { get; set; } = new List<string>();
    public bool ReplaceRefLeapAsk { get; set; }
    public bool ReplaceRefFunctions { get; set; }
    public bool ReplaceRefConditionalFields { get; set; }
  }
}
