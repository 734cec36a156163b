/*
 * Holds the element names that AdminDataSyncFileHandler gives its reader and matches in its
 * switch. It is each constant's value, not its name, that must equal the element's local name in
 * the file.
 */
namespace BrataNia.Client.Sync.Handler
{
    internal class AdminDataName
    {
        public const string Commentaries = "Commentaries";
        public const string CriticalDateSchemes = "CriticalDateSchemes";
        public const string FieldTranslations = "FieldTranslations";
        public const string InfoList = "InfoList";
        public const string Lists = "Lists";
        public const string Precedents = "Precedents";
        public const string Providers = "Providers";
        /// <summary>
        /// Several values here and below differ from their constant's name: SearchDefaultLocation
        /// matches Mapping, SearchMapping matches Request, SearchMenu matches SearchDetails and
        /// WordTemplateVersionList matches WordTemplates.
        /// </summary>
        public const string SearchDefaultLocation = "Mapping";
        public const string SearchMapping = "Request";
        public const string Tables = "Tables";
        public const string SearchMenu = "SearchDetails";
        public const string SearchTermsCond = "SearchTermsCond";
        public const string WordBill = "WordBill";
        public const string UpdatedMatterTypes = "UpdatedMatterTypes";
        public const string MatterCategories = "MatterCategories";
        public const string Containers = "Containers";
        public const string WordTemplateVersionList = "WordTemplates";
        public const string InfotrackMapping = "InfotrackMapping";
        public const string BLFLMapping = "BLFLMapping";
    }
}
