/*
 * Read-only feature switches: four boolean flags and the ErrorHandlingMode in effect, all exposed
 * as getters only.
 */
using ElriZa.Services.Contracts.Enums;

namespace ElriZa.Services.Contracts
{
    public interface IFeatureListService
    {
        bool BasicModeCalcEnabled { get; }

        bool ShowConditionalFieldsEnabled { get; }

        bool ShowBookmarkFieldsEnabled { get; }

        bool HasAccounting { get; }

        ErrorHandlingMode ErrorHandlingMode { get; }
    }
}
