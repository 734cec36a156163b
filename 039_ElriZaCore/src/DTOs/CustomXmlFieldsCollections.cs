/*
 * Holds the parsed custom XML parts as public lists, one per field or ask kind, plus the root
 * attributes of the asks part. ResetAsks calls Reset on every ask. UpdateLeapAskGroupRootAttribute
 * writes the ask groups back into the root attributes as Base64-encoded JSON. The lists are public
 * fields that start as null, so whoever builds an instance must assign them before either method
 * is called.
 */
using System.Collections.Generic;
using ElriZa.Content.Models;
using ElriZa.Utilities.Extensions;
using Newtonsoft.Json;

namespace ElriZa.Core.DTOs
{
    public class CustomXmlFieldsCollections
    {
        public IDictionary<string, string> LeapAsksRootAttributes;
        public IList<LeapAsk> listLeapAsk;
        public IList<LeapFunction> listLeapFunction;
        public IList<AlbeRel> listAlbeRel;
        public IList<LeapTableField> listLeapTableField;
        public IList<LeapConditionalField> listLeapConditionalField;
        public IList<LeapAskGroup> listLeapAskGroup;
        public IList<LeapBookmarkField> listLeapBookmarkField;
        public void ResetAsks()
        {
            // Throws if listLeapAsk is null; an empty list does nothing.
            foreach (var ask in listLeapAsk)
            {
                ask.Reset();
            }
        }
        public void UpdateLeapAskGroupRootAttribute()
        {
            // An empty group list leaves the attributes untouched, and a null list throws.
            if (listLeapAskGroup.Count > 0)
            {
                string jsonText = JsonConvert.SerializeObject(listLeapAskGroup).Base64Encode();
                // The groups attribute is only replaced, never added: if the root had no groups
                // key, the encoded JSON is discarded.
                if (LeapAsksRootAttributes.ContainsKey("groups") == true)
                {
                    LeapAsksRootAttributes["groups"] = jsonText;
                }
            }
        }
    }
    
}
