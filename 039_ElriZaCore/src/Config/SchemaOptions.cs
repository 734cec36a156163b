/*
 * Same shape as DocBuilderOptions: one API address plus a dictionary of named addresses, both null
 * until set.
 */
using System.Collections.Generic;

namespace ElriZa.Core.Config
{
    public class SchemaOptions
    {
        public string ApiUri { get; set; }
        public Dictionary<string, string> ApiUris { get; set; }
    }
}
