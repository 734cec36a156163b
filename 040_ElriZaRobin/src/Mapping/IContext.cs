/*
 * Context for the mapping dialog: the current document and selected LeapValue, plus filters that
 * narrow which mappings are offered.
 */
namespace ElriZa.Robin.Mapping
{
    using System.Collections.Generic;

    using ElriZa.Content.Contracts.Models;
    using ElriZa.Content.Models;
    using ElriZa.Robin.Common.Mapping;
    using ElriZa.Services;

    public interface IContext
    {
        TalveRexumentInfo CurrentDocument { get; set; }
        LeapValue SelectedLeapValue { get; set; }

        bool RestrictDataType { get; set; }

        /// <summary>
        /// Nullable, so null here means no particular data type is set.
        /// </summary>
        DataType? AllowedDataType { get; set; }

        /// <summary>
        /// Typed as object, so a mapping of any kind can be passed for exclusion.
        /// </summary>
        object MappingToExcludeFromList { get; set; }

        MappingType MappingTypeToExclude { get; set; }

        /// <summary>
        /// Holds BindingSource values, the mapping source kinds from Common.Mapping.
        /// </summary>
        List<BindingSource> AllowedBindingSources { get; set; }

        LeapFunctionModes CalculationsModeFilter { get; set; }
    }
}
