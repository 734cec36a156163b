using System.Collections.Generic;
using System.Linq;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace ElriZa.Core.DTOs
{
    /// <summary>
    /// Refreshed XML for every kind of item, the available paths, and the identifiers of items
    /// whose values changed.
    /// </summary>
    public class UpdateCustomXmlPartsResponse
    {
        /// <summary>
        /// Gets or sets the leap fields XML.
        /// </summary>
        /// <value>
        /// The leap fields XML.
        /// </value>
        public string AlbeRelsXml { get; set; }

        /// <summary>
        /// Gets or sets the leap table fields XML.
        /// </summary>
        /// <value>
        /// The leap table fields XML.
        /// </value>
        public string LeapTableFieldsXml { get; set; }

        /// <summary>
        /// Gets or sets the leap asks XML.
        /// </summary>
        /// <value>
        /// The leap asks XML.
        /// </value>
        public string LeapAsksXml { get; set; }

        /// <summary>
        /// Gets or sets the leap functions XML.
        /// </summary>
        /// <value>
        /// The leap functions XML.
        /// </value>
        public string LeapFunctionsXml { get; set; }

        /// <summary>
        /// Gets or sets the leap conditional fields XML.
        /// </summary>
        /// <value>
        /// The leap conditional fields XML.
        /// </value>
        public string LeapConditionalFieldsXml { get; set; }

        /// <summary>
        /// Gets or sets the leap bookmark fields XML.
        /// </summary>
        /// <value>
        /// The leap bookmark fields XML.
        /// </value>
        public string LeapBookmarkFieldsXml { get; set; }
        
        /// <summary>
        /// Gets or sets the available paths
        /// </summary>
        public List<string> AvailablePaths { get; set; }
        
        /// <summary>
        /// Gets or Sets a list of fields that have been changed since last querying the server
        /// </summary>
        public ChangedLists ChangedFields { get; set; }
    }
    
    /// <summary>
    /// Identifiers of changed items, one list per kind of item; the kind names match the TypeName
    /// strings used by the first constructor.
    /// </summary>
    public class ChangedLists
    {
        public List<string> AlbeRels { get; set; }
        public List<string> TableFields { get; set; }
        public List<string> ConditionalFields { get; set; }
        public List<string> LeapAsks { get; set; }
        public List<string> LeapFunctions { get; set; }
        public List<string> LeapAskGroups { get; set; }
        public List<string> BookmarkFields { get; set; }

        public ChangedLists()
        {
        }

        /// <summary>
        /// Construtor used for the partial fields response
        /// </summary>
        /// <param name="affectedValueSources"></param>
        /// <param name="affectedFields"></param>
        /// <param name="affectedGroups"></param>
        public ChangedLists(List<ElriZa.Content.Models.IValueSource> affectedValueSources,
            List<ElriZa.Content.Models.IField> affectedFields,
            List<ElriZa.Content.Models.LeapAskGroup> affectedGroups)
        {
            // A null or empty field list yields empty lists rather than nulls, so callers can
            // enumerate without checking.
            if (affectedFields != null && affectedFields.Count > 0)
            {
                // Sorting is by exact TypeName string; a field with any other TypeName appears in
                // none of the lists.
                AlbeRels = affectedFields.Where(a => a.TypeName == "Field").Select(a => a.Id).ToList();
                TableFields = affectedFields.Where(a => a.TypeName == "TableField").Select(a => a.Id).ToList();
                ConditionalFields = affectedFields.Where(a => a.TypeName == "ConditionalField").Select(a => a.Id).ToList();
                BookmarkFields = affectedFields.Where(a => a.TypeName == "BookmarkField").Select(a => a.Id).ToList();
            }
            else
            {
                AlbeRels = new List<string>();
                TableFields = new List<string>();
                ConditionalFields = new List<string>();
                BookmarkFields = new List<string>();
            }

            // Unlike affectedFields, affectedValueSources and affectedGroups are not null-checked;
            // a null there throws.
            LeapAsks = affectedValueSources.Where(a => a.TypeName == "Question").Select(a => a.Id).ToList();
            LeapFunctions = affectedValueSources.Where(a => a.TypeName == "Function").Select(a => a.Id).ToList();
            
            // can't use LeapAskGroup.Equality() because the affectedGroups are Ids only
            LeapAskGroups = affectedGroups.Select(a => a.Id).ToList();
        }

        /// <summary>
        /// Constructor used for update custom xml part responses
        /// </summary>
        /// <param name="origCustomXmlFields"></param>
        /// <param name="newCustomXmlFields"></param>
        public ChangedLists(CustomXmlFieldsCollections origCustomXmlFields, CustomXmlFieldsCollections newCustomXmlFields)
        {
            // Compares each list position by position, so the original and new collections must
            // hold the same items in the same order.
            AlbeRels = GetChanged(origCustomXmlFields.listAlbeRel, newCustomXmlFields.listAlbeRel);
            TableFields = GetChanged(origCustomXmlFields.listLeapTableField, newCustomXmlFields.listLeapTableField);
            ConditionalFields = GetChanged(origCustomXmlFields.listLeapConditionalField,
                newCustomXmlFields.listLeapConditionalField);
            BookmarkFields = GetChanged(origCustomXmlFields.listLeapBookmarkField,
                newCustomXmlFields.listLeapBookmarkField);
            LeapAsks = GetChanged(origCustomXmlFields.listLeapAsk, newCustomXmlFields.listLeapAsk);
            LeapFunctions = GetChanged(origCustomXmlFields.listLeapFunction, newCustomXmlFields.listLeapFunction);
            LeapAskGroups = GetChanged(origCustomXmlFields.listLeapAskGroup, newCustomXmlFields.listLeapAskGroup);
        }

        /// <summary>
        /// Returns the Id of every item at index i whose value differs from the item at the same
        /// index in newList.
        /// </summary>
        private List<string> GetChanged<T>(IList<T> origList, IList<T> newList)
            where T : ElriZa.Content.Models.IValueEquatable<T>, ElriZa.Content.Models.ILeapEntity
        {
            var changedList = new List<string>();

            // Walks the original list, so extra items at the end of newList are ignored; if
            // newList is shorter, this throws ArgumentOutOfRangeException.
            for (var i = 0; i < origList.Count; i++)
            {
                if (!origList[i].ValueEquals(newList[i]))
                {
                    // Reports the original item's Id, which assumes both items at the same index
                    // share an identity.
                    changedList.Add(origList[i].Id);
                }
            }

            return changedList;
        }
    }
}
