/*
 * Manages LeapAsk items together with three root attributes stored beside them: a header, a
 * focusInDocument flag kept as "true" or "false", and ask groups kept as Base64-encoded JSON. Each
 * save path builds a full attribute dictionary for the repository's Save. Attributes the caller is
 * not changing are filled from their stored values, so one setting can change without passing the
 * others. UpdateOrders reorders and re-indexes, then saves through the general Save.
 */
using ElriZa.Content.Models;
using ElriZa.Content.Repository;
using ElriZa.Utilities.Extensions;
using Newtonsoft.Json;
using System.Collections.Generic;
using System.Linq;

namespace ElriZa.Content
{
    public class LeapAskService : ILeapAskService
    {
        private IRepository<LeapAsk> _repository;

        public LeapAskService(IRepository<LeapAsk> repository)
        {
            _repository = repository;
        }

        public IList<LeapAsk> GetAsks()
        {
            var asks = _repository.List();
            return asks;
        }

        public string GetHeader()
        {
            return _repository.GetRootAttribute("header");
        }

        public bool GetFocusInDocument()
        {
            var attribute = _repository.GetRootAttribute("focusInDocument");

            if (string.IsNullOrEmpty(attribute))
            {
                // for backcompatibility since this attribute is new
                return true;
            }
            else
            {
                // Any stored value other than exactly "true", such as "True" or "1", reads as
                // false.
                return attribute == "true";
            }
        }

        public List<LeapAskGroup> GetLeapAskGroups()
        {
            var askGroups = new List<LeapAskGroup>();

            var groups = _repository.GetRootAttribute("groups");

            // Groups are stored as Base64 of a JSON array. A value that decodes to blank leaves
            // the empty list, so callers get an empty list rather than null in that case.
            var base64Decoded = groups.Base64Decode();

            if (!string.IsNullOrWhiteSpace(base64Decoded))
            {
                askGroups = JsonConvert.DeserializeObject<List<LeapAskGroup>>(base64Decoded);
            }

            return askGroups;
        }

        public void SaveHeader(string header)
        {
            var rootAttributes = new Dictionary<string, string>();

            // The stored groups value is copied still encoded, and only when it is non-empty.
            var groups = _repository.GetRootAttribute("groups");
            if (!string.IsNullOrEmpty(groups))
            {
                rootAttributes.Add("groups", groups);
            }

            rootAttributes.Add("header", header);
            // bool.ToString() gives "True" or "False". Lowering it matches the exact "true"
            // comparison in GetFocusInDocument.
            rootAttributes.Add("focusInDocument", GetFocusInDocument().ToString().ToLower());

            _repository.Save(GetAsks().ToList(), rootAttributes);
        }

        public void SaveGroups(IList<LeapAskGroup> groups)
        {
            var rootAttributes = new Dictionary<string, string>();
            if (groups != null && groups.Count > 0)
            {
                var jsonGroups = JsonConvert.SerializeObject(groups);
                var base64Encoded = jsonGroups.Base64Encode();
                rootAttributes.Add("groups", base64Encoded);
            }
            rootAttributes.Add("header", GetHeader());
            rootAttributes.Add("focusInDocument", GetFocusInDocument().ToString().ToLower());

            _repository.Save(GetAsks().ToList(), rootAttributes);
        }

        public void SaveFocusInDocument(bool focusInDocument)
        {
            var rootAttributes = new Dictionary<string, string>();

            var groups = _repository.GetRootAttribute("groups");
            if (!string.IsNullOrEmpty(groups))
            {
                rootAttributes.Add("groups", groups);
            }

            rootAttributes.Add("header", GetHeader());
            rootAttributes.Add("focusInDocument", focusInDocument.ToString().ToLower());

            _repository.Save(GetAsks().ToList(), rootAttributes);
        }

        public void Save(IList<LeapAsk> leapAsks, IList<LeapAskGroup> groups = null,
            string header = null, bool? focusInDocument = null)
        {
            var rootAttributes = new Dictionary<string, string>();
            // Groups get no fallback to the stored value: when they are null or empty the "groups"
            // key is left out, unlike header and focusInDocument below.
            if (groups != null && groups.Count > 0)
            {
                var jsonGroups = JsonConvert.SerializeObject(groups);
                var base64Encoded = jsonGroups.Base64Encode();
                rootAttributes.Add("groups", base64Encoded);
            }

            // An empty header counts as absent and is replaced by the stored one, so a blank
            // header cannot be saved here.
            if (string.IsNullOrEmpty(header))
            {
                header = GetHeader();
            }
            rootAttributes.Add("header", header);

            if (!focusInDocument.HasValue)
            {
                focusInDocument = GetFocusInDocument();
            }
            rootAttributes.Add("focusInDocument", focusInDocument.ToString().ToLower());

            _repository.Save(leapAsks.ToList(), rootAttributes);
        }

        public void AddOrUpdate(LeapAsk leapAsk, int position = -1)
        {
            _repository.AddOrUpdate(leapAsk, leapAsk.Id, position);
        }

        public void Remove(string id)
        {
            _repository.Remove(id);
        }

        public void UpdateOrders(Dictionary<string, int> leapAskGroupIndexes, IList<string> leapAskIds = null)
        {
            // With leapAskIds, only asks whose Id is listed are kept, in list order. Unknown ids
            // are skipped, and a repeated id adds the same ask twice. Without leapAskIds, all
            // stored asks keep their order.
            var leapAsks = GetAsks();

            var updatedLeapAsks = new List<LeapAsk>();
            if (leapAskIds != null)
            {
                foreach (var id in leapAskIds)
                {
                    var leapAsk = leapAsks.FirstOrDefault(a => a.Id == id);
                    if (leapAsk != null)
                    {
                        updatedLeapAsks.Add(leapAsk);
                    }
                }
            }
            else
            {
                updatedLeapAsks = leapAsks.ToList();
            }

            var leapAskGroups = GetLeapAskGroups();
            var updatedLeapAskGroups = new List<LeapAskGroup>();

            // Only groups named in the dictionary are kept, each with its Index set. For example,
            // stored groups g1 and g2 with indexes {g1: 3} save only g1, with Index 3. If nothing
            // matches, Save writes no "groups" key.
            foreach (var kv in leapAskGroupIndexes)
            {
                var group = leapAskGroups.FirstOrDefault(g => g.Id == kv.Key);
                if (group != null)
                {
                    group.Index = kv.Value;
                    updatedLeapAskGroups.Add(group);
                }
            }

            // Header and focus are omitted, so Save reuses their stored values.
            Save(updatedLeapAsks, updatedLeapAskGroups);
        }
    }
}
