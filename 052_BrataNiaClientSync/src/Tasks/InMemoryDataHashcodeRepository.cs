/*
 * Caches hash values by file name in one static dictionary shared by all repository instances,
 * with every access under a single lock. Each entry carries an access count. Get raises it, while
 * Purge lowers all counts and drops entries that fall below zero, so entries that are rarely read
 * age out.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace BrataNia.Client.Sync.Tasks
{
    class InMemoryDataHashcodeRepository : IDataHashcodeRepository<string>
    {
        private static readonly Dictionary<string, Hashcode> lookup = new Dictionary<string, Hashcode>();
        private static readonly object syncRoot = new object();

        public void Put(string file, Hashcode hcode)
        {
            lock (syncRoot)
            {
                // Keys are lowercased, so names that differ only in case share an entry; storing a
                // name already present throws InvalidOperationException.
                string key = file.ToLower();
                if (lookup.ContainsKey(key))
                {
                    throw new InvalidOperationException();
                }
                lookup[key] = hcode;
            }
        }

        public Hashcode Get(string file)
        {
            lock (syncRoot)
            {
                string key = file.ToLower();
                Hashcode h = lookup.ContainsKey(key) ? lookup[key] : null;
                if (h != null) h.IncreaseAccessCount();
                return h;
            }
        }

        public void Purge()
        {
            lock (syncRoot)
            {
                foreach (Hashcode h in lookup.Values)
                {
                    h.DecreaseAccessCount();
                }
                // Keys to remove are first copied into a list, because removing from the
                // dictionary while enumerating it would throw. Example: after Put (count 1) and
                // two Gets (count 3), the entry survives three Purges and is removed by the
                // fourth, at -1.
                IList<string> toRemove = lookup.Keys.Where(key => lookup[key].AccessCount < 0).ToList();

                if (toRemove.Any())
                {
                    foreach (string key in toRemove)
                    {
                        lookup.Remove(key);
                    }
                }

            }
        }
    }

    class Hashcode
    {
        private readonly byte[] _hcode;
        private long _accessCount = 1;
        public Hashcode(byte[] hcode)
        {
            if (hcode == null)
            {
                throw new ArgumentNullException("hcode");
            }

            _hcode = hcode;
        }

        public long IncreaseAccessCount()
        {
            _accessCount++;
            return _accessCount;
        }

        public long AccessCount
        {
            get { return _accessCount; }
        }

        public long DecreaseAccessCount()
        {
            _accessCount--;
            return _accessCount;
        }

        public byte[] GetValue()
        {
            return _hcode;
        }
    }
}
