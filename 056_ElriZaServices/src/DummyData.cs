using ElriZa.Services.Extensions;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Newtonsoft.Json.Schema;
using System;
using System.Collections.Generic;

namespace ElriZa.Services
{
    public static class DummyData
    {
        private const string SAMPLEDATA_ARRAY_FIELDNAME = "examples";

        /// <summary>
        /// This gets a random sample data based on the data type passed in.
        /// </summary>
        /// <param name="dataType">the data type to make dumy data</param>
        /// <returns></returns>
        public static string GetDummyData(string dataType, string format, JSchema schema)
        {
            // A null type falls back to the plain string sample.
            if (dataType == null) return StringDummyData();
            string dataTypeToUse = dataType.ToLower();
            string formatToUse = format?.ToLower() ?? string.Empty;

            // Matching is a case-insensitive substring test checked in this order, so a type name
            // containing both "string" and "array" yields a string sample.
            if (dataTypeToUse.Contains("string"))
            {
                // Example: format "Date-Time" lowercases to "date-time", which contains "date" and
                // gives a date.
                if (formatToUse.Contains("date"))
                    return DateDummyData();
                return StringDummyData();
            }

            if (dataTypeToUse.Contains("number"))
            {
                return NumberDummyData();
            }

            if (dataTypeToUse.Contains("integer"))
            {
                return IntegerDummyData();
            }

            if (dataTypeToUse.Contains("array"))
            {
                return ArrayDummyData(schema);
            }
            return StringDummyData();
        }

        /// <summary>
        /// Dummy data for string
        /// </summary>
        /// <returns></returns>
        private static string StringDummyData()
        {
            return "Sample Data";
        }

        /// <summary>
        /// dummy data for number
        /// </summary>
        /// <returns></returns>
        private static string NumberDummyData()
        {
            return "12345.5";
        }

        /// <summary>
        /// dummy data for integers
        /// </summary>
        /// <returns></returns>
        private static string IntegerDummyData()
        {
            return "12345";
        }

        /// <summary>
        /// dummy data for dates
        /// </summary>
        /// <returns>current date </returns>
        private static string DateDummyData()
        {
            // Local current date; in a custom .NET format "/" is replaced by the current culture's
            // date separator.
            return DateTime.Now.ToString("yyyy/MM/dd");
        }

        /// <summary>
        /// Creates a dummy data array
        /// </summary>
        /// <param name="schema">The array schema</param>
        /// <returns></returns>
        private static string ArrayDummyData(JSchema schema)
        {
            JArray arrayData = new JArray();
            // A null schema gives the empty JSON array "[]".
            if (schema == null) return arrayData.ToString();
            if (schema.Type != JSchemaType.Array) return StringDummyData();
            if (schema?.Items.Count <= 0) return StringDummyData();
            // Two rows with indices 0 and 1, so properties with "examples" can show different
            // values per row.
            arrayData.Add(DummyObjectData(schema, 0));
            arrayData.Add(DummyObjectData(schema, 1));
            return arrayData.ToString();
        }

        /// <summary>
        /// Dummy data for a property    
        /// </summary>
        /// <param name="schema">The <see cref="JSchema"/> of the array.</param>
        /// <returns>Sample object</returns>
        private static JObject DummyObjectData(JSchema schema, int rowIndex)
        {
            JObject jSample = new JObject();

            // Only the first item schema is read; properties marked hidden are left out of the
            // row.
            foreach (var prop in schema.Items[0].Properties)
            {
                // Checking for some properties that are not need to be visible
                if (!prop.Value.IsHidden())
                    jSample.Add(prop.Key, GetSampleData(prop, rowIndex));
            }
            return jSample;
        }

        public static string GetSampleData(KeyValuePair<string, JSchema> prop, int rowIndex)
        {
            string data = string.Empty;
            if (prop.Value.ExtensionData.ContainsKey(SAMPLEDATA_ARRAY_FIELDNAME))
            {
                // A non-array "examples" value is wrapped into a one-element array. Example: "X"
                // gives "X" for both rows, while ["A","B"] gives "A" then "B".
                JArray jArray = prop.Value.ExtensionData[SAMPLEDATA_ARRAY_FIELDNAME] as JArray ?? new JArray(prop.Value.ExtensionData[SAMPLEDATA_ARRAY_FIELDNAME]);
                if (jArray != null && jArray.Count > 0)
                {
                    if (rowIndex < jArray.Count)
                    {
                        data = jArray[rowIndex].ToString();
                    }else
                    {
                        // Rows past the end of the examples repeat the last example.
                        data = jArray[jArray.Count - 1].ToString();
                    }
                }else
                {
                   // An empty examples array falls back to the type default.
                   data = GetSampleDataByType(prop);
                }

            }else
            {
                data = GetSampleDataByType(prop);
            }
            return data;
        }

        public static string GetSampleDataByType(KeyValuePair<string, JSchema> prop)
        {
            string data;
            // Unlike GetDummyData, this compares the type and format exactly. A combined flag such
            // as String with Null, or format "date", therefore gets the plain string sample.
            if (prop.Value.Type == JSchemaType.String)
            {
                if (prop.Value.Format == "date-time")
                    data = DateDummyData();
                else
                    data = StringDummyData();
            }
            else if (prop.Value.Type == JSchemaType.Number)
            {
                data = NumberDummyData();
            }
            else if (prop.Value.Type == JSchemaType.Integer)
            {
                data = IntegerDummyData();
            }
            else
            {
                // Boolean, object, array and unset types all get the plain string sample.
                data = StringDummyData();
            }
            return data;
        }
    }
}
