/*
 * Holds flat configuration values: base addresses of several external APIs, widths in inches for
 * date and numeric columns, culture, environment and region names, and Redis connection settings.
 * All are plain read-write properties with no defaults or validation.
 */
namespace ElriZa.Core.Config
{
    public class ApiSettings
    {
        public string DocsApi { get; set; }
        public string SchemaApi { get; set; }
        public string ReportingApi { get; set; }
        public string SuperDiaryApi { get; set; }
        public string SiriusApi { get; set; }
        public string RenraRiaApi { get; set; }
        /// <summary>
        /// Both widths are doubles measured in inches, and nothing here limits their range.
        /// </summary>
        public double DateColumnWidthInches { get; set; }
        public double NumericColumnWidthInches { get; set; }
        public string Culture { get; set; }
        public string Environment {get; set;}
        public string Region {get; set;}
        public string RedisSettingsParameterName { get; set; }
        public string SharedParamStoreIAMRole { get; set; }
        public string RedisClientName { get; set; }
        public string RedisRegion { get; set; }
        public string RedisAutomationPrefix { get; set; }
        /// <summary>
        /// RedisDb is typed as a string here, not as a number.
        /// </summary>
        public string RedisDb { get; set; }
        public string RedisUrl { get; set; }
        public string CortoApi { get; set; }
    }
}
