// Stand-in for Json.NET Schema's JSchema and JSchemaType (Newtonsoft.Json.Schema), reading the schema with
// NJsonSchema; only the members the parts call.
using System;
using System.Collections.Generic;
using System.Linq;
using Newtonsoft.Json.Linq;
using NJsonSchema;
using NSchema = NJsonSchema.JsonSchema;

namespace Newtonsoft.Json.Schema
{
    [Flags]
    public enum JSchemaType
    {
        None = 0,
        String = 1,
        Number = 2,
        Integer = 4,
        Boolean = 8,
        Object = 16,
        Array = 32,
        Null = 64
    }

    public class JSchema
    {
        private readonly NSchema _schema;
        private IDictionary<string, JSchema> _properties;
        private IList<JSchema> _items;

        public JSchema()
        {
            ExtensionData = new Dictionary<string, JToken>();
        }

        private JSchema(NSchema schema)
        {
            _schema = schema;
            var actual = schema.ActualSchema;
            Type = ToType(actual.Type);
            Format = schema.Format ?? actual.Format;
            Description = schema.Description ?? actual.Description;
            ExtensionData = new Dictionary<string, JToken>();
            foreach (var data in new[] { actual.ExtensionData, schema.ExtensionData }.Where(d => d != null))
                foreach (var kvp in data)
                    ExtensionData[kvp.Key] = kvp.Value as JToken ?? (kvp.Value == null ? JValue.CreateNull() : JToken.FromObject(kvp.Value));
        }

        public static JSchema Parse(string json)
        {
            return new JSchema(NSchema.FromJsonAsync(json).GetAwaiter().GetResult());
        }

        public JSchemaType? Type { get; set; }

        public string Format { get; set; }

        public string Description { get; set; }

        public IDictionary<string, JToken> ExtensionData { get; }

        /// <summary>Sub-schemas are built when first read, so a schema that refers to itself does not loop.</summary>
        public IDictionary<string, JSchema> Properties =>
            _properties ?? (_properties = _schema == null
                ? new Dictionary<string, JSchema>()
                : _schema.ActualSchema.ActualProperties.ToDictionary(p => p.Key, p => new JSchema(p.Value)));

        public IList<JSchema> Items =>
            _items ?? (_items = _schema == null
                ? new List<JSchema>()
                : (_schema.ActualSchema.Item != null ? new[] { _schema.ActualSchema.Item } : _schema.ActualSchema.Items.AsEnumerable())
                    .Select(s => new JSchema(s)).ToList());

        private static JSchemaType? ToType(JsonObjectType type)
        {
            if (type == JsonObjectType.None) return null;
            var result = JSchemaType.None;
            if (type.HasFlag(JsonObjectType.String)) result |= JSchemaType.String;
            if (type.HasFlag(JsonObjectType.Number)) result |= JSchemaType.Number;
            if (type.HasFlag(JsonObjectType.Integer)) result |= JSchemaType.Integer;
            if (type.HasFlag(JsonObjectType.Boolean)) result |= JSchemaType.Boolean;
            if (type.HasFlag(JsonObjectType.Object)) result |= JSchemaType.Object;
            if (type.HasFlag(JsonObjectType.Array)) result |= JSchemaType.Array;
            if (type.HasFlag(JsonObjectType.Null)) result |= JSchemaType.Null;
            return result;
        }
    }
}
