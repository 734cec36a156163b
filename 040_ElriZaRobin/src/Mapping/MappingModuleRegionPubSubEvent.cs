/*
 * Holds the mapping feature's shared state. Context is the container-held instance that the views
 * read. MappingInput carries the same eight members in from the caller, so AutoMapper can copy
 * them across by name. CloseWindowEvent is the message that closes the window with a nullable
 * result.
 */
using ElriZa.Content.Contracts.Models;
using ElriZa.Content.Models;
using ElriZa.Robin.Common.Mapping;
using ElriZa.Robin.PrismCommon;
using Prism.Events;
using System.Collections.Generic;
using ElriZa.Services;

namespace ElriZa.Robin.Mapping
{
    #region context
    public class Context : IContext
    {
        public TalveRexumentInfo CurrentDocument { get; set; }
        public LeapValue SelectedLeapValue { get; set; }
        public bool RestrictDataType { get; set; }
        public DataType? AllowedDataType { get; set; }
        public object MappingToExcludeFromList { get; set; }
        public MappingType MappingTypeToExclude { get; set; }
        public List<BindingSource> AllowedBindingSources { get; set; }
        public LeapFunctionModes CalculationsModeFilter { get; set; }
    }
    #endregion
    #region CloseWindowEvent 
    /// <summary>
    /// Its payload is bool?, unlike the bool event of the same name in ModifyPrecedent; the two are
    /// separate types in different namespaces.
    /// </summary>
    public class CloseWindowEvent : PubSubEvent<bool?>
    {
    }
    #endregion
    #region Input
    /// <summary>
    /// Keep its property names in step with Context; a member added to only one of the two classes
    /// is left unset by the MappingInput-to-IContext map.
    /// </summary>
    public class MappingInput : WindowInputBase, IContext
    {
        public TalveRexumentInfo CurrentDocument { get; set; }
        public LeapValue SelectedLeapValue { get; set; }
        public bool RestrictDataType { get; set; }
        public DataType? AllowedDataType { get; set; }
        public object MappingToExcludeFromList { get; set; }
        public MappingType MappingTypeToExclude { get; set; }
        public List<BindingSource> AllowedBindingSources { get; set; }
        public LeapFunctionModes CalculationsModeFilter { get; set; }
    }
    #endregion
}
