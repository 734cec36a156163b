using ElriZa.Content.Contracts.Models;
using ElriZa.Content.Models;
using ElriZa.Robin.Mapping;
using System.Collections.Generic;
using ElriZa.Services;

namespace ElriZa.Robin.Common.Mapping
{
    /// <summary>
    /// Options passed to the mapping picker that limit which sources and items it lists.
    /// </summary>
    public class MappingInputContract : IMappingInputContract, IContext
    {
        public TalveRexumentInfo CurrentDocument { get; set; }
        /// <summary>
        /// Meant to signal that the user wishs to unlock previously hidden references.
        /// </summary>
        public bool ContentDevelopmentEnabled { get; set; }

        /// <summary>
        /// Current value of the mapping being edited.
        /// </summary>
        public LeapValue SelectedLeapValue { get; set; }

        /// <summary>
        /// If true, AllowedDataType will determine what fields are shown. If false, all fields would be shown regardless of AllowedDataType.
        /// </summary>
        public bool RestrictDataType { get; set; }
        
        /// <summary>
        /// Will be ignored if RestrictDataType is set to false.
        /// </summary>
        public DataType? AllowedDataType { get; set; } = null;

        /// <summary>
        /// Typed as object, so any kind of mapping can be passed to be left out.
        /// </summary>
        public object MappingToExcludeFromList { get; set; }

        /// <summary>
        /// MappingType to be excluded.
        /// </summary>
        public MappingType MappingTypeToExclude { get; set; }
        /// <summary>
        /// Lists of allowed binding sources.
        /// </summary>
        public List<BindingSource> AllowedBindingSources { get; set; }

        /// <summary>
        /// If true display hidden leap asks.
        /// </summary>
        public bool ShowHidden { get; set; }

        /// <summary>
        /// Specify allowed caluclations based on their mode.
        /// </summary>
        public LeapFunctionModes CalculationsModeFilter { get; set; }
    }
}
