/*
 * Keyed lists of objects with an Initialized flag set from outside. Reset empties the dictionary
 * and clears the flag together.
 */
using System.Collections.Generic;

namespace ElriZa.Services.Contracts
{
    public class ObjectListDictionary
    {
        public Dictionary<string, List<object>> Dictionary { get; set; } = new Dictionary<string, List<object>>();

        public void Reset()
        {
            Dictionary.Clear();
            Initialized = false;
        }

        public bool Initialized { get; set; }
    }
}
