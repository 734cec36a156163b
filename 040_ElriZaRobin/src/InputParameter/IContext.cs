namespace ElriZa.Robin.InputParameter
{
    using System.Collections.Generic;
    using ElriZa.Robin.Common.Mapping;
    using Prism.Events;

    /// <summary>
    /// Input for the input-parameter dialog; Mode and Action are plain strings, not enums.
    /// </summary>
    public interface IContext
    {
        /// <summary>
        /// Gets or sets the WindowTitle.
        /// </summary>
        string WindowTitle { get; set; }

        /// <summary>
        /// Gets or sets the Mode.
        /// </summary>
        string Mode { get; set; }

        /// <summary>
        /// Gets or sets the Action
        /// </summary>
        string Action { get; set; }

        /// <summary>
        /// Gets or sets the Parameter
        /// </summary>
        object Parameter { get; set; }

        /// <summary>
        /// Gets or sets the MappingInputContract
        /// </summary>
        MappingInputContract MappingInputContract { get; set; }

        /// <summary>
        /// Gets or sets the OtherParameterNames.
        /// </summary>
        List<string> OtherParameterNames { get; set; }

        /// <summary>
        /// Gets or sets the EventAggregator
        /// </summary>
        IEventAggregator EventAggregator { get; set; }
    }
}
