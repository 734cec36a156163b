/*
 * Reads feature flags from the feature list XML, where each Feature element carries an id and an
 * Active attribute. Every property re-reads and parses the file on each access, so edits to the
 * file take effect at once, but each read costs a file load. A missing file, feature or Active
 * attribute makes the boolean flags false and the error mode Ignore.
 */
using System;
using System.IO;
using System.Linq;
using ElriZa.Services.Contracts;
using ElriZa.Services.Contracts.Enums;
using ElriZa.Services.Extensions;
using ElriZa.Services.Models;
using ElriZa.Services.Utils;

namespace ElriZa.Services
{
    public class FeatureListService : IFeatureListService
    {
        private readonly ILeapPathService _leapPathService;

        public FeatureListService(ILeapPathService leapPathService)
        {
            _leapPathService = leapPathService;
        }

        public bool BasicModeCalcEnabled
        {
            get
            {
                var attVal = GetActiveAttributeValueByFeatureName("Automation_BasicModeCalc");
                // True only when the Active value is non-blank and ToBoolean reads it as true.
                return !string.IsNullOrWhiteSpace(attVal) && attVal.ToBoolean();
            }
        }

        public bool ShowConditionalFieldsEnabled
        {
            get
            {
                var attVal = GetActiveAttributeValueByFeatureName("Content_ShowConditionalFields");
                return !string.IsNullOrWhiteSpace(attVal) && attVal.ToBoolean();
            }
        }
        
        public bool ShowBookmarkFieldsEnabled
        {
            get
            {
                var attVal = GetActiveAttributeValueByFeatureName("Content_BookmarkFields");
                return !string.IsNullOrWhiteSpace(attVal) && attVal.ToBoolean();
            }
        }
        
        public bool HasAccounting
        {
            get
            {
                var attVal = GetActiveAttributeValueByFeatureName("LEAPAccounting");
                // True for any LeapAccounting value that parses and is not NoAccounting; text that
                // does not parse counts as no accounting.
                return !string.IsNullOrWhiteSpace(attVal) && Enum.TryParse(attVal, out LeapAccounting leapAccounting) &&
                       !leapAccounting.Equals(LeapAccounting.NoAccounting);
            }
        }

        /// <summary>
        /// A missing or unparsable AutomationErrorMode, including a null value, falls back to
        /// Ignore.
        /// </summary>
        public ErrorHandlingMode ErrorHandlingMode =>
            Enum.TryParse(GetActiveAttributeValueByFeatureName("AutomationErrorMode"), out ErrorHandlingMode errorHandlingMode) ?
                errorHandlingMode : ErrorHandlingMode.Ignore;

        private string GetActiveAttributeValueByFeatureName(string featureName)
        {
            // File.Exists returns false for a null path, so a null path service or path returns
            // null instead of throwing; a null load result also returns null through the is-not
            // pattern.
            if (!File.Exists(_leapPathService?.FeatureListPath) || 
                XMLUtil.LoadXMLFile(_leapPathService.FeatureListPath)?.Elements("Feature") is not
                {} featureListXmlElements)
            {
                return null;
            }

            // Only direct Feature children of the root are searched, and for duplicate ids the
            // first match wins. A Feature lacking an id attribute throws a NullReferenceException
            // that is not caught here.
            return featureListXmlElements
                .Where(e => e.Attribute("id").Value == featureName)
                ?.FirstOrDefault()
                ?.Attribute("Active")
                ?.Value;
        }
    }
}
