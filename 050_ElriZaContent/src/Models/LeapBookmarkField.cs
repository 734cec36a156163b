/*
 * Models a bookmark field that is read from and written to XML, offers its Mapping as its only JS
 * path, and fills Content through SetValue. SetValue writes a zero-width space into Content,
 * passed through the formatter when Format is set, and ValueEquals then compares two fields by
 * that Content alone.
 */
using System.Collections.Generic;
using System.Xml.Serialization;
using ElriZa.Content.Contracts;
using ElriZa.Content.SelriTixter;
using Newtonsoft.Json;

namespace ElriZa.Content.Models
{
    [XmlType(TypeName = "LEAPBookmarkField")]
    public class LeapBookmarkField : IJsPathSource, ITemplateDataSource, IField, IValueEquatable<LeapBookmarkField>, ILeapEntity
    {
        private const string ZERO_WIDTH_SPACE_CHAR = "\u200B";

        [XmlIgnore]
        public string TypeName { get; set; } = "BookmarkField";
        [XmlElement]
        public string Id { get; set; }
        /// <summary>
        /// Mapping and Format are serialized as XML attributes, while the other serialized members
        /// are serialized as elements.
        /// </summary>
        [XmlAttribute]
        public string Mapping { get; set; }
        [XmlElement]
        public string Content { get; set; }
        [XmlElement]
        public string MatterCardId { get; set; }
        [XmlElement]
        public string TableId { get; set; }
        [XmlElement]
        public string FileOrder { get; set; }  
        [XmlElement]
        public string FieldId { get; set; }
        [XmlElement]
        public bool IsBlock { get; set; } = false;
        [XmlAttribute]
        public string Format { get; set; }
        [XmlElement]
        public string CardId { get; set; }
        [XmlElement]
        public string SaveTo { get; set; }
        [XmlElement]
        public string Description { get; set; }
        [XmlElement]
        public string Name { get; set; }
        public LeapBookmarkServiceType BookmarkServiceType { get; set; } = LeapBookmarkServiceType.Bookmark;

        public IList<string> GetJsPaths()
        {
            // The list always holds exactly one entry, Mapping, even when Mapping is null.
            List<string> jsPaths = new List<string> { Mapping};
            return jsPaths;
        }

        public IList<string> GetPaths()
        {
            return new List<string>();
        }
        public void SetValue(ISelriTixter fieldFormatter, ContentValues values, string currencySymbol)
        {
            var value = string.Empty;

            // Null, empty or whitespace input becomes the zero-width space, so the value handed on
            // is never blank.
            value = string.IsNullOrWhiteSpace(value) ? ZERO_WIDTH_SPACE_CHAR : value;
            // Without a Format the value is stored as it is; otherwise the formatter receives it
            // together with Format and the currency symbol.
            Content = string.IsNullOrWhiteSpace(Format)
                          ? value
                          : fieldFormatter.GetFormattedValue(value, Format, currencySymbol);
        }
        
        public bool ValueEquals(LeapBookmarkField other)
        {
            // Only Content is compared, using ordinal string equality, so two null Contents count
            // as equal; other must not be null.
            return Content == other.Content;
        }
    }
}
