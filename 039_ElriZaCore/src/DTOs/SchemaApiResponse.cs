/*
 * Generic envelope exposing a sequence of T as Data, which is null until set.
 */
using System.Collections.Generic;
using Newtonsoft.Json;

namespace ElriZa.Core.DTOs
{
    public class SchemaApiResponse<T>
    {
        public IEnumerable<T> Data { get; set; }
    }
}
