/*
 * Links condition-builder texts to the calculation's function parameters. AddEditParameter shows
 * the mapping dialog and returns a parameter for the chosen mapping: an existing one with the same
 * mapping and format, or a new one with a unique name that is added to the current calculation.
 * GetEmbeddedTextParameters finds ${Name} placeholders in a text and resolves them to parameter
 * ids. All lookups search _context.CurrentCalculation.Parameters.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using ElriZa.Content.Models;
using ElriZa.Robin.Facade;
using ElriZa.Robin.Mapping;
using ElriZa.Services.Utils;
using Prism.Events;

namespace ElriZa.Robin.Common.ConditionalBuilder
{
    public class LeapFunctionParameterHelper
    {
        private IConditionBuilderContext _context;
        private readonly IUIApplicationFacadeService _uiApplicationFacadeService;
        private IEventAggregator _eventAggregator;

        public LeapFunctionParameterHelper(IConditionBuilderContext context, IUIApplicationFacadeService iuiApplicationFacadeService, IEventAggregator eventAggregator)
        {
            _context = context;
            _uiApplicationFacadeService = iuiApplicationFacadeService;
            _eventAggregator = eventAggregator;
        }

        /// <summary>
        /// Returns null when the dialog is cancelled or returns no output. The parameter found by
        /// id only preselects its default value in the dialog; the result is then looked up again
        /// by the chosen mapping.
        /// </summary>
        public LeapFunctionParameter AddEditParameter(string parameterId, string mappingDialogTitle)
        {
            LeapFunctionParameter parameter = GetParameterById(parameterId);

            MappingOutput output = ShowMappingDialog(parameter, mappingDialogTitle);
            if (output?.IsCancelled == false)
            {
                parameter = GetParameterByMapping(output.SelectedMapping.Mapping);
                // Reuses an existing parameter only when both the mapping and the format match.
                // Otherwise a new parameter is created, even when another parameter already has
                // the same mapping.
                if (parameter == null || parameter.DefaultValue.Format != output.SelectedMapping.Format)
                {
                    // A Free mapping is named by its raw mapping text; other mapping types use
                    // their display name.
                    string displayName = output.SelectedMapping.MappingType == Content.Contracts.Models.MappingType.Free ? output.SelectedMapping.Mapping : output.SelectedMapping.DisplayName;
                    // Makes the name unique against the names already in the calculation, so
                    // placeholder lookup by name finds a single parameter.
                    displayName = ParameterNaming.GenerateUniqueName(displayName, _context.CurrentCalculation.Parameters.Select(p => p.Name).ToList());

                    LeapValue defaultValue = output.SelectedMapping;
                    parameter = new LeapFunctionParameter()
                    {
                        Id = Guid.NewGuid().ToString(),
                        Name = displayName,
                        DefaultValue = defaultValue,
                        DataType = InferParameterDataType(defaultValue.DataType),
                    };

                    _context.CurrentCalculation.Parameters.Add(parameter);
                }
            }
            else
            {
                parameter = null;
            }

            return parameter;
        }

        /// <summary>
        /// Pattern matches ${ followed by one or more word characters and }. Names with no matching
        /// parameter are skipped, and duplicates are kept.
        /// </summary>
        public List<string> GetEmbeddedTextParameters(string text)
        {
            var retval = new List<string>();
            Regex leapParameterNameRegex = new Regex(@"(\${\w+})");
            MatchCollection matches = leapParameterNameRegex.Matches(text);
            foreach (Match match in matches)
            {
                if (match.Success)
                {
                    // Strips the leading "${" and trailing "}". Example: "${Amount}" has length 9,
                    // so Substring(2, 6) gives "Amount".
                    string name = match.Value.Substring(2, match.Value.Length - 3);
                    LeapFunctionParameter param = GetParameterByName(name);
                    if (param != null)
                    {
                        retval.Add(param.Id);
                    }
                }
            }
            return retval;
        }

        private LeapFunctionParameter GetParameterByName(string parameterName)
        {
            return _context.CurrentCalculation.Parameters.FirstOrDefault(a => a.Name == parameterName);
        }

        private LeapFunctionParameter GetParameterById(string parameterId)
        {
            return _context.CurrentCalculation.Parameters.FirstOrDefault(a => a.Id == parameterId);
        }

        private LeapFunctionParameter GetParameterByMapping(string mapping)
        {
            return _context.CurrentCalculation.Parameters.FirstOrDefault(a => a.DefaultValue.Mapping == mapping);
        }

        /// <summary>
        /// Maps "boolean", "array" and "number" to their types; every other value, null included,
        /// gives String.
        /// </summary>
        private ElriZa.Content.Contracts.Models.DataType InferParameterDataType(string dataType)
        {
            switch (dataType)
            {
                case "boolean":
                    return Content.Contracts.Models.DataType.Boolean;

                case "array":
                    return Content.Contracts.Models.DataType.Array;

                case "number":
                    return Content.Contracts.Models.DataType.Number;

                default:
                    return Content.Contracts.Models.DataType.String;
            }
        }

        /// <summary>
        /// Any data type is allowed. Triggering mappings and the current calculation itself are
        /// kept out of the dialog's list, and all binding sources except None are offered.
        /// </summary>
        private MappingOutput ShowMappingDialog(LeapFunctionParameter parameter, string mappingDialogTitle)
        {
            return _uiApplicationFacadeService.ShowMappingDialog(new MappingInput()
            {
                CurrentDocument = _context.CurrentDocument,
                RestrictDataType = false,
                AllowedDataType = null,
                SelectedLeapValue = parameter?.DefaultValue,
                WindowTitle = mappingDialogTitle,
                AllowedBindingSources = Utility.BindingSourceUtil.GetAllBindingSourcesExceptNone(),
                MappingTypeToExclude = Content.Contracts.Models.MappingType.Triggering,
                MappingToExcludeFromList = _context.CurrentCalculation
            });
        }
    }
}
