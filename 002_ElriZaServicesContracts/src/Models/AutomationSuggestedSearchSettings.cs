/*
 * Holds two suggested search switches, both of which start true on a new instance.
 */
namespace ElriZa.Services.Contracts.Models
{
    public class AutomationSuggestedSearchSettings
    {
        public bool Enabled { get; set; } = true;

        public bool IncludeSubject { get; set; } = true;
    }
}
