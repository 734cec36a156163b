/*
 * Picks the XmlConfig for a model type and builds an XmlConverter bound to it. Each config is a
 * public static instance naming a custom XML part's namespace, its root element, each entry's
 * element name, and flags for how entries and their ids are laid out. GetXmlConfig returns the
 * shared instance itself. Anything that changes its properties therefore changes them for every
 * converter and data store call that uses that type. A type name with no case in the switch throws
 * ApplicationException.
 */
using ElriZa.Content.Models;
using System;

namespace ElriZa.Content.Repository
{
    public class XmlConverterFactory
    {
        /// <summary>
        /// A new converter is built on each call, but it holds the same shared config object.
        /// </summary>
        public static IXmlConverter<T> GetXmlConverter<T>()
        {
            var config = GetXmlConfig<T>();
            return new XmlConverter<T>(config);
        }

        /// <summary>
        /// Matches on the type's simple name only, so types with the same name in different
        /// namespaces share one config. The match is case-sensitive: RenmeNiaAddinEvent and
        /// RenmeNiaAddInData must keep exactly this casing.
        /// </summary>
        public static XmlConfig GetXmlConfig<T>()
        {
            switch (typeof(T).Name)
            {
                case "LeapAsk":
                    return LeapAsksConfig;
                case "AlbeRel":
                    return AlbeRelsConfig;
                case "LeapFunction":
                    return LeapFunctionsConfig;
                case "LeapTableField":
                    return LeapTableFieldsConfig;
                case "LeapConditionalField":
                    return LeapConditionalFieldsConfig;
                case "TalveRexumentData":
                    return TalveRexumentDataConfig;
                case "LeapSignature":
                    return LeapSignatureConfig;
                case "LeapEvent":
                    return LeapEventsConfig;
                case "LeapAppData":
                    return LeapAppDataConfig;
                case "SytaRen":
                    return SytaRenConfig;
                case "LeapBookmarkField":
                    return LeapBookmarkFieldsConfig;
			    case "RenmeNiaAddInData":
                    return RenmeNiaAddInDataConfig;
                case "RenmeNiaAddinEvent":
                    return RenmeNiaAddinEventConfig;
                case "LeapWordCustomPart":
                    return LeapWordCustomPartConfig;
                case "RenmeNiaAddinStatus":
                    return RenmeNiaAddinStatusConfig;
                default:
                    // GetXmlConverter reaches this too, so a new model type needs both a config
                    // field and a case here before any converter can be built for it.
                    throw new ApplicationException("Unknown Type: no config for type:" + typeof(T).Name);
            }
        }

        /// <summary>
        /// No case in GetXmlConfig returns this config, so it is only reached by naming the field
        /// directly, as is LeapTemplateDataConfig.
        /// </summary>
        public static XmlConfig LeapModelDataConfig = new XmlConfig()
        {
            XmlNameSpace = "http://LeapModelData.com",
            RootElemenName = "LeapModelData",
            ElementName = "LeapModelData",
            UsingElementsForData = true,
            EntityHasNamespace = true,
            IsSingleEntityOnly = true
        };

        public static XmlConfig LeapTemplateDataConfig = new XmlConfig()
        {
            XmlNameSpace = "http://LeapTemplateData.com",
            RootElemenName = "LeapTemplateData",
            ElementName = "LeapTemplateData",
            UsingElementsForData = true,
            EntityHasNamespace = true,
            IsSingleEntityOnly = true
        };

        public static XmlConfig LeapWordCustomPartConfig = new XmlConfig()
        {
            XmlNameSpace = "http://LEAPWordCustomPart.com",
            RootElemenName = "LEAPWordCustomPart",
            ElementName = "LEAPWordCustomPart",
            UsingElementsForData = true,
            EntityHasNamespace = false,
            IsSingleEntityOnly = true
        };

        /// <summary>
        /// Entries are LEAPSignature elements under LEAPSignatures, with ids read from a child Id
        /// element that has no namespace.
        /// </summary>
        public static XmlConfig LeapSignatureConfig = new XmlConfig()
        {
            XmlNameSpace = "http://LEAPSignatures.com",
            RootElemenName = "LEAPSignatures",
            ElementName = "LEAPSignature",
            UsingElementsForData = true,
            EntityHasNamespace = false
        };

        public static XmlConfig TalveRexumentDataConfig = new XmlConfig()
        {
            XmlNameSpace = "http://TalveRexumentData.com",
            RootElemenName = "TalveRexumentData",
            ElementName = "TalveRexumentData",
            UsingElementsForData = true,
            IsSingleEntityOnly = true
        };

        /// <summary>
        /// Only names are set here, so the layout flags keep whatever defaults XmlConfig gives
        /// them, as in LeapFunctionsConfig and LeapEventsConfig.
        /// </summary>
        public static XmlConfig LeapAsksConfig = new XmlConfig()
        {
            XmlNameSpace = "http://LEAPAsks.com",
            RootElemenName = "LEAPAsks",
            ElementName = "LEAPAsk"
        };

        public static XmlConfig AlbeRelsConfig = new XmlConfig()
        {
            XmlNameSpace = "http://TalveRexumentFields.com",
            RootElemenName = "AlbeRels",
            ElementName = "AlbeRel",
            EntityHasNamespace = false,
            UsingElementsForData = false,
            HasIdOnEntityTag = true
        };

        /// <summary>
        /// Same layout as AlbeRels: ids come from the Id attribute and are appended to the tag, for
        /// example LEAPTableField-3.
        /// </summary>
        public static XmlConfig LeapTableFieldsConfig = new XmlConfig()
        {
            XmlNameSpace = "http://LEAPWordTableFields.com",
            RootElemenName = "LEAPWordTableFields",
            ElementName = "LEAPTableField",
            EntityHasNamespace = false,
            UsingElementsForData = false,
            HasIdOnEntityTag = true
        };

        public static XmlConfig LeapFunctionsConfig = new XmlConfig()
        {
            XmlNameSpace = "http://LEAPFunctions.com",
            RootElemenName = "LEAPFunctions",
            ElementName = "LEAPFunction"
        };

        public static XmlConfig LeapConditionalFieldsConfig = new XmlConfig()
        {
            XmlNameSpace = "http://LEAPConditionalFields.com",
            RootElemenName = "LEAPConditionalFields",
            ElementName = "LEAPConditionalField",
            HasIdOnEntityTag = true,
            UsingElementsForData = true,
            EntityHasNamespace = true
        };

        public static XmlConfig LeapEventsConfig = new XmlConfig()
        {
            XmlNameSpace = "http://LeapEvents.com",
            RootElemenName = "LeapEvents",
            ElementName = "LeapEvent"
        };

        public static XmlConfig LeapAppDataConfig = new XmlConfig()
        {
            XmlNameSpace = "http://LeapAppData.com",
            RootElemenName = "LeapAppData",
            ElementName = "LeapAppData",
            UsingElementsForData = true,
            IsSingleEntityOnly = true
        };

        /// <summary>
        /// Root and entry share the name SytaRen. This is the only config that reuses the root name
        /// for its entries and sets IsSingleEntityOnly to false.
        /// </summary>
        public static XmlConfig SytaRenConfig = new XmlConfig()
        {
            XmlNameSpace = "http://SytaRen.com",
            RootElemenName = "SytaRen",
            ElementName = "SytaRen",
            UsingElementsForData = true,
            IsSingleEntityOnly = false
        };

        /// <summary>
        /// HasIdOnEntityTag is explicitly false, so bookmark entries keep the plain
        /// LEAPBookmarkField tag in the entity namespace.
        /// </summary>
        public static XmlConfig LeapBookmarkFieldsConfig = new XmlConfig()
        {
            XmlNameSpace = "http://LEAPBookmarkFields.com",
            RootElemenName = "LEAPBookmarkFields",
            ElementName = "LEAPBookmarkField",
            HasIdOnEntityTag = false,
            UsingElementsForData = true,
            EntityHasNamespace = true
        };

        public static XmlConfig RenmeNiaAddInDataConfig = new XmlConfig()
        {
            XmlNameSpace = "http://RenmeNiaAddInData.com",
            RootElemenName = "RenmeNiaAddInData",
            ElementName = "RenmeNiaAddInData",
            IsSingleEntityOnly = true
        };

		/// <summary>
		/// GetXmlConfig maps the type name RenmeNiaAddinEvent to this config, whose ElementName
		/// RenmeNiaAddinEvents is the same as its root name.
		/// </summary>
		public static XmlConfig RenmeNiaAddinEventConfig = new XmlConfig()
		{
			XmlNameSpace = "http://RenmeNiaAddinEvents.com",
			RootElemenName = "RenmeNiaAddinEvents",
			ElementName = "RenmeNiaAddinEvents",
			IsSingleEntityOnly = true
		};

        /// <summary>
        /// Like the other RenmeNia configs, it sets only names and IsSingleEntityOnly and leaves
        /// the layout flags at XmlConfig defaults.
        /// </summary>
        public static XmlConfig RenmeNiaAddinStatusConfig = new XmlConfig()
        {
            XmlNameSpace = "http://RenmeNiaAddinStatus.com",
            RootElemenName = "RenmeNiaAddinStatus",
            ElementName = "RenmeNiaAddinStatus",
            IsSingleEntityOnly = true
        };
    }
}
