/*
 * Sums document size and count, both overall and per type, in a chosen size unit; the monthly
 * subclass adds a year and month. ConvertToSizeUnit rescales the total and every record together,
 * so all of them stay in the unit that SizeUnit names.
 */
using Newtonsoft.Json;
using System;
using System.Collections.Generic;

namespace Leap.Common.Dashboard.Models
{
    public class DashboardDocumentSummary
    {
        [JsonProperty("totalSize")]
        public double TotalSize { get; set; }

        [JsonProperty("totalNumber")]
        public long TotalNumber { get; set; }

        /// <summary>
        /// If never set, this reads as MB, the enum's zero value.
        /// </summary>
        [JsonProperty("sizeUnit")]
        public DashboardDocumentSizeUnit SizeUnit { get; set; }

        [JsonProperty("records")]
        public List<Record> Records { get; set; } = new List<Record>();

        public class Record : ICloneable
        {
            [JsonProperty("documentType")]
            public DashboardDocumentType DocumentType { get; set; }

            [JsonProperty("size")]
            public double Size { get; set; }

            [JsonProperty("number")]
            public long Number { get; set; }

            /// <summary>
            /// A shallow copy is enough here because every property is a value type.
            /// </summary>
            public object Clone()
            {
                return MemberwiseClone();
            }
        }

        public void ConvertToSizeUnit(DashboardDocumentSizeUnit sizeUnit)
        {
            if (SizeUnit == sizeUnit)
            {
                return;
            }

            // The exponent is the old unit minus the new one. Going from MB (0) to Kilobyte (-1)
            // gives a ratio of 1024, so 2 MB becomes 2048.
            var ratio = Math.Pow(1024, (int)SizeUnit - (int)sizeUnit);
            foreach (var record in Records)
            {
                record.Size = record.Size * ratio;
            }

            TotalSize = TotalSize * ratio;
            SizeUnit = sizeUnit;
        }
    }

    public class DashboardDocumentSummaryMonthly : DashboardDocumentSummary
    {
        [JsonProperty("year")]
        public int Year { get; set; }

        [JsonProperty("month")]
        public int Month { get; set; }
    }
}
