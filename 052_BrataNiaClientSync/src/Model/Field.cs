/*
 * Exposes a field definition's XML as typed properties keyed by FieldId, plus a translation
 * wrapper with no key. Every property reads the XML again on each access, so edits to Data show at
 * once and nothing is cached.
 */
using System;
using System.Xml.Linq;
using BrataNia.Common;
using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Model
{
    public class Field : KeyedLeapData<string>
    {
        public Field(XElement fieldXml) : base(fieldXml)
        {
        }

        public string GetTableId()
        {
            return Data.Get<string>("TableId");
        }

        public override string GetKey()
        {
            // FieldId is the key and also backs the FieldId property below.
            return Data.Get<string>("FieldId");

        }
        public string FieldId
        {
            get { return GetKey(); }
        }

        public string Name
        {
            get { return Data.Get<string>("Name"); }
        }

        public string DocName
        {
            get { return Data.Get<string>("DocName"); }
        }

        public string Type
        {
            get { return Data.Get<string>("Type"); }
        }

        public string DataType
        {
            get { return Data.Get<string>("DataType"); }
        }

        public bool Multiple
        {
            get { return Data.Get<bool>("Multiple"); }
        }

        public int Sort
        {
            get { return Data.Get<int>("Sort"); }
        }

        /// <summary>
        /// Format is read with GetOptional, unlike the other properties, which all use Get.
        /// </summary>
        public string Format { get { return Data.GetOptional<string>("Format"); } }

        public bool Hidden
        {
            get { return Data.Get<bool>("Hidden"); }
        }

        public int DeleteCode
        {
            get { return Data.Get<int>("DeleteCode"); }
        }
    }

    /// <summary>
    /// Unlike Field, this carries no key and no typed accessors, so callers read Data directly.
    /// </summary>
    public class FieldTranslation : LeapData
    {
        public FieldTranslation(XElement fieldTranslationXml) : base(fieldTranslationXml)
        {
        }
    }
}
