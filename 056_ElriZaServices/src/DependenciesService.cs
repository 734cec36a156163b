/*
 * Walks the references that Leap Asks and Leap Functions make to one another and reports
 * references that point at nothing. The retrieve methods start from selected items and collect
 * them together with everything they reach, transitively, through conditions, prompt parameters,
 * default answers, option mappings and function parameter defaults. The missing-dependency methods
 * check only the direct references of the given items against the loaded asks and functions, and
 * turn the unmatched ones into a readable message. Each public method first calls
 * ResetCollections, which reloads the ask and function lists from the injected services and
 * empties the dictionaries, so results never carry over between calls.
 */
using System;
using ElriZa.Content.Models;
using ElriZa.Content;
using System.Collections.Generic;
using System.Linq;

namespace ElriZa.Services {
    public class DependenciesService : IDependenciesService {
        // Questions and Functions found to be dependencies to the selected Questions/Functions, or to other Leap Asks and Leap Functions.
        private readonly ElriZa.Content.ILeapAskService _leapAskService;
        private readonly ElriZa.Content.ILeapFunctionService _leapFunctionService;

        /// <summary>
        /// Keyed by Id. Holds each item reached so far in the current walk, including the starting
        /// items, so that each is visited once.
        /// </summary>
        private readonly Dictionary<string, LeapAsk> _dependentAsks = new Dictionary<string, LeapAsk>();
        private readonly Dictionary<string, LeapFunction> _dependentFunctions = new Dictionary<string, LeapFunction>();

        /// <summary>
        /// Maps a missing reference Id to the names of the asks or functions that use it; each key
        /// here has a matching key in the names dictionary below.
        /// </summary>
        private readonly Dictionary<string, IList<string>> _missingQuestionsUsedIn = new Dictionary<string, IList<string>>();
        private readonly Dictionary<string, IList<string>> _missingFunctionsUsedIn = new Dictionary<string, IList<string>>();

        /// <summary>
        /// Maps a missing reference Id to the display name taken from the first reference found to
        /// it.
        /// </summary>
        private readonly Dictionary<string, string> _missingQuestionsNames = new Dictionary<string, string>();
        private readonly Dictionary<string, string> _missingFunctionsNames = new Dictionary<string, string>();

        /// <summary>
        /// Snapshots loaded by ResetCollections; every lookup by Id in the current call searches
        /// these lists.
        /// </summary>
        private IList<LeapAsk> _asks;
        private IList<LeapFunction> _functions;

        public DependenciesService(
            ElriZa.Content.ILeapAskService leapAskService,
            ElriZa.Content.ILeapFunctionService leapFunctionService
            ) {
            // The lists are not read here; they are fetched again at the start of each public
            // call.
            _leapAskService = leapAskService;
            _leapFunctionService = leapFunctionService;
        }

        /// <summary>
        /// Retrieves the Leap Asks hierarchy and removes duplicates
        /// </summary>
        /// <param name="leapAsks">Selected Leap Asks</param>
        /// <returns>Collection with dependencies and the root selected Leap Asks</returns>
        public DependenciesClipboardData RetrieveLeapAsksHierarchy(IList<LeapAsk> leapAsks) {
            ResetCollections();

            // Starting items go through the same dedup path as dependencies, so a selection that
            // repeats an item, or selects an item that another selected item depends on, still
            // yields each Id once.
            foreach (LeapAsk leapAsk in leapAsks) {
                GetAllLeapAskDependencies(leapAsk);
            }

            // The result holds only de-duplicated dictionary values; nothing here sets Groups.
            var simpleCollections = new DependenciesClipboardData(
                _dependentAsks.Values.ToList(), _dependentFunctions.Values.ToList());

            return simpleCollections;
        }

        /// <summary>
        /// Retrieves the Leap Functions hierarchy and removes duplicates
        /// </summary>
        /// <param name="leapFunctions">Selected Leap Functions</param>
        /// <returns>Collection with dependencies and the root selected Leap Functions</returns>
        public DependenciesClipboardData RetrieveLeapFunctionsHierarchy(IList<LeapFunction> leapFunctions) {
            ResetCollections();

            // A function's parameters can point at asks as well as functions, so both collections
            // may be filled even when only functions were selected.
            foreach (LeapFunction leapFunction in leapFunctions) {
                GetAllLeapFunctionDependencies(leapFunction);
            }

            var simpleCollections = new DependenciesClipboardData(
                _dependentAsks.Values.ToList(), _dependentFunctions.Values.ToList());

            return simpleCollections;
        }

        private void GetAllLeapAskDependencies(LeapAsk leapAsk) {
            // Adding the Id before recursing is what stops cycles: if A refers to B and B refers
            // to A, A is added, B is added, the walk comes back to A, finds its Id and stops. A
            // null ask comes from an Id that did not resolve and is skipped without a report.
            if (leapAsk != null && !_dependentAsks.ContainsKey(leapAsk.Id)) {
                _dependentAsks.Add(leapAsk.Id, leapAsk);

                RetriveConditionHierarchy(leapAsk);
                RetriveParametersHierarchy(leapAsk);
                RetrieveDefaultAnswerHierarchy(leapAsk);
            }
        }

        private void GetAllLeapFunctionDependencies(LeapFunction leapFunction) {
            if (leapFunction != null && !_dependentFunctions.ContainsKey(leapFunction.Id)) {
                _dependentFunctions.Add(leapFunction.Id, leapFunction);

                // Functions take part in the walk only through their parameter default values.
                RetriveParametersHierarchy(leapFunction);
            }
        }

        private void RetriveConditionHierarchy(LeapAsk leapAsk) {
            if (leapAsk?.Condition != null) {
                // Every reference goes through RetrieveHierarchy, which resolves the Id and
                // recurses into the matching Get...Dependencies method.
                RetrieveHierarchy(leapAsk.Condition.MappingType, leapAsk.Condition.Mapping);
            }
        }

        private void RetriveParametersHierarchy(LeapAsk leapAsk) {
            if (leapAsk?.PromptParameters != null) {
                foreach (LeapAskPromptParameter parameter in leapAsk.PromptParameters) {
                    RetrieveHierarchy(parameter.MappingType, parameter.Mapping);
                }
            }
        }

        private void RetrieveDefaultAnswerHierarchy(LeapAsk leapAsk) {
            if (leapAsk?.DefaultTextAnswer != null) {
                RetrieveHierarchy(leapAsk.DefaultTextAnswer.MappingType, leapAsk.DefaultTextAnswer.Mapping);
            }

            // The options mapping is followed only for multiple-choice asks, and it is followed
            // whether or not a default text answer is present.
            if (leapAsk?.IsMultipleChoices == true) {
                if (leapAsk?.OptionsMapping != null) {
                    RetrieveHierarchy(leapAsk.OptionsMapping.MappingType, leapAsk.OptionsMapping.Mapping);
                }
            }
        }

        private void RetriveParametersHierarchy(LeapFunction leapFunction) {
            if (leapFunction?.Parameters != null) {
                foreach (LeapFunctionParameter parameter in leapFunction.Parameters) {
                    if (parameter?.DefaultValue != null) {
                        RetrieveHierarchy(parameter.DefaultValue.MappingType, parameter.DefaultValue.Mapping);
                    }
                }
            }
        }

        private void RetrieveHierarchy(ElriZa.Content.Contracts.Models.MappingType mappingType, string id) {
            // Only two mapping types mean a reference to another item: DependentLeapAsk names an
            // ask Id and CalculationValue names a function Id. Any other mapping type is ignored.
            switch (mappingType) {
                case ElriZa.Content.Contracts.Models.MappingType.DependentLeapAsk:
                    var leapAsk = GetAskById(id);
                    GetAllLeapAskDependencies(leapAsk);
                    break;
                case ElriZa.Content.Contracts.Models.MappingType.CalculationValue:
                    var leapFunction = GetFunctionById(id);
                    GetAllLeapFunctionDependencies(leapFunction);
                    break;
            }
        }

        private LeapAsk GetAskById(string askId) {
            // A null, empty or whitespace Id, a list that was never loaded, or an Id with no match
            // all give null, which the caller then ignores. If several asks share the Id, the
            // first one is used.
            return String.IsNullOrWhiteSpace(askId) ? null : _asks?.Where(a => a.Id == askId).FirstOrDefault();
        }

        private LeapFunction GetFunctionById(string functionId) {
            return String.IsNullOrWhiteSpace(functionId) ? null : _functions?.Where(f => f.Id == functionId).FirstOrDefault();
        }

        /// <summary>
        /// Get the missing dependencies message for a list of Leap Functions and Leap Asks.
        /// </summary>
        /// <param name="data">Collections with selected Leap Functions and Asks.</param>
        /// <returns>Message of the missing dependencies, if any.</returns>
        public string GetMissingDependenciesMessage(DependenciesClipboardData data) {
            // Functions are checked before asks. The order decides only the order of parent names
            // in each "referenced by" list; the final message always puts calculations first.
            ResetCollections();

            // A null or empty list is skipped, so a clipboard that holds only asks or only
            // functions still works.
            if (data.Functions != null && data.Functions.Count() > 0) {
                foreach (LeapFunction leapFunctionParam in data.Functions) {
                    GetMissingFunctionDepencencies(leapFunctionParam);
                }
            }

            if (data.Asks != null && data.Asks.Count() > 0) {
                foreach (LeapAsk leapAskParam in data.Asks) {
                    GetMissingQuestionDepencencies(leapAskParam);
                }
            }

            return BuildCombinedMissingDependenciesErrorMessage();
        }

        /// <summary>
        /// Get the missing dependencies message for a Leap Function.
        /// </summary>
        /// <param name="leapFunction">Leap Function to check the dependencies.</param>
        /// <returns>Message of the missing dependencies, if any.</returns>
        public string GetMissingDependenciesMessage(LeapFunction leapFunction) {
            ResetCollections();

            GetMissingFunctionDepencencies(leapFunction);

            return BuildCombinedMissingDependenciesErrorMessage();
        }

        /// <summary>
        /// Get the missing dependencies message for a Leap Ask.
        /// </summary>
        /// <param name="leapAsk">Leap Ask to check the dependencies.</param>
        /// <returns>Message of the missing dependencies, if any.</returns>
        public string GetMissingDependenciesMessage(LeapAsk leapAsk) {
            ResetCollections();
            GetMissingQuestionDepencencies(leapAsk);

            return BuildCombinedMissingDependenciesErrorMessage();
        }

        /// <summary>
        /// Only the direct references of the given function are checked. A reference that resolves
        /// is not followed, so a dependency's own missing references are not reported here.
        /// </summary>
        private void GetMissingFunctionDepencencies(LeapFunction leapFunctionParam) {
            // Like the hierarchy walk, a missing Parameters list or DefaultValue is skipped.
            if (leapFunctionParam.Parameters == null) {
                return;
            }
            foreach (var parameterFunction in leapFunctionParam.Parameters) {
                if (parameterFunction?.DefaultValue == null) {
                    continue;
                }
                IdentifyMissingDependency(parameterFunction.DefaultValue.MappingType,
                                          parameterFunction.DefaultValue.Mapping,
                                          parameterFunction.Name,
                                          leapFunctionParam.Name);
            }
        }

        private void GetMissingQuestionDepencencies(LeapAsk leapAskParam) {
            // Condition and PromptParameters may be null here, as in the hierarchy walk.
            if (leapAskParam.Condition != null) {
                IdentifyMissingDependency(leapAskParam.Condition.MappingType,
                                          leapAskParam.Condition.Mapping,
                                          leapAskParam.Condition.DisplayName,
                                          leapAskParam.Name);
            }

            if (leapAskParam.PromptParameters != null) {
                foreach (var parameterAsk in leapAskParam.PromptParameters) {
                    IdentifyMissingDependency(parameterAsk.MappingType,
                                              parameterAsk.Mapping,
                                              parameterAsk.ParameterName,
                                              leapAskParam.Name);
                }
            }

            // Unlike the hierarchy walk, the options mapping is checked only when the ask has no
            // default text answer.
            if (leapAskParam.DefaultTextAnswer != null) {
                IdentifyMissingDependency(leapAskParam.DefaultTextAnswer.MappingType,
                                      leapAskParam.DefaultTextAnswer.Mapping,
                                      leapAskParam.DefaultTextAnswer.DisplayName,
                                      leapAskParam.Name);
            } else if(leapAskParam.IsMultipleChoices) {//options
                if (leapAskParam?.OptionsMapping != null) {
                    IdentifyMissingDependency(leapAskParam.OptionsMapping.MappingType,
                                  leapAskParam.OptionsMapping.Mapping,
                                  leapAskParam.OptionsMapping.DisplayName,
                                  leapAskParam.Name);
                }
            }
        }

        private void IdentifyMissingDependency(ElriZa.Content.Contracts.Models.MappingType mappingType,
                                               string mapping,
                                               string dependencyName,
                                               string parentName) {
            // Setting null to empty makes the value usable as a dictionary key, which would
            // otherwise throw on null.
            mapping = mapping ?? string.Empty;
            switch (mappingType) {
                case ElriZa.Content.Contracts.Models.MappingType.DependentLeapAsk:
                    // Missing means no loaded ask has this Id. A null or empty mapping is looked
                    // up the same way and, if absent, is reported under that key; a null mapping
                    // is treated as empty.
                    if (_asks.Where(a => a.Id == mapping).FirstOrDefault() == null) {
                        // Repeat references to the same missing Id add the parent only once and
                        // keep the display name from the first reference. Example: function F1 and
                        // ask Q1 both point at missing calculation "x" named "Tax". The first call
                        // records names["x"] = "Tax" and usedIn["x"] = [F1]. The second call adds
                        // Q1, giving [F1, Q1].
                        if (_missingQuestionsUsedIn.ContainsKey(mapping)) {
                            if (!_missingQuestionsUsedIn[mapping].Contains(parentName)) {
                                _missingQuestionsUsedIn[mapping].Add(parentName);
                            }
                        } else {
                            _missingQuestionsNames.Add(mapping, dependencyName);
                            _missingQuestionsUsedIn.Add(mapping, new List<string> { parentName });
                        }
                    }
                    break;
                case ElriZa.Content.Contracts.Models.MappingType.CalculationValue:
                    // Asks and functions are tracked in separate dictionaries, so the same Id can
                    // be reported once as a missing question and once as a missing calculation.
                    if (_functions.Where(a => a.Id == mapping).FirstOrDefault() == null) {
                        if (_missingFunctionsUsedIn.ContainsKey(mapping)) {
                            if (!_missingFunctionsUsedIn[mapping].Contains(parentName)) {
                                _missingFunctionsUsedIn[mapping].Add(parentName);
                            }
                        } else {
                            _missingFunctionsNames.Add(mapping, dependencyName);
                            _missingFunctionsUsedIn.Add(mapping, new List<string> { parentName });
                        }
                    }
                    break;
            }
        }

        private string BuildCombinedMissingDependenciesErrorMessage() {
            var messageFunctions = BuildMissingDependencyErrorMessage("calculation", _missingFunctionsNames, _missingFunctionsUsedIn);
            var messageAsks = BuildMissingDependencyErrorMessage("question", _missingQuestionsNames, _missingQuestionsUsedIn);

            // If there are no missing functions, the ask message is returned alone and may be
            // empty, meaning nothing is missing. If there are missing functions but no missing
            // asks, the result is the function message followed by one extra newline.
            if (string.IsNullOrEmpty(messageFunctions)) {
                return messageAsks;
            } else {
                return messageFunctions + Environment.NewLine + messageAsks;
            }
        }

        private string BuildMissingDependencyErrorMessage(string type, Dictionary<string, string> names, Dictionary<string, IList<string>> usedIn) {
            // Names and usedIn always receive their keys together in IdentifyMissingDependency, so
            // each usedIn lookup by a key taken from names finds an entry.
            var missingCount = names.Count();

            switch (missingCount) {
                case 0:
                    return string.Empty;

                case 1:
                    // Continuing the example, one missing entry gives: Cannot find calculation
                    // 'Tax' (referenced by 'F1', 'Q1'). followed by a newline. The "', '"
                    // separator puts quotes around each parent name.
                    return "Cannot find " + type + " '" + names.Values.First() + "'"
                           + " (referenced by '" + string.Join("', '", usedIn[names.Keys.First<string>()]) + "')." + Environment.NewLine;

                default:
                    // With two or more entries, the type is made plural ("calculations" or
                    // "questions"), a blank line follows the heading, and each entry goes on its
                    // own line in the dictionary's enumeration order.
                    var message = "Cannot find the following " + type + "s" + Environment.NewLine + Environment.NewLine;
                    foreach (KeyValuePair<string, string> entry in names) {
                        message += "'" + entry.Value + "'"
                        + " (referenced by '" + string.Join("', '", usedIn[entry.Key]) + "')." + Environment.NewLine;
                    }
                    return message;
            }
        }

        private void ResetCollections() {
            // Reloading here means each walk and each check uses the current content of the
            // services rather than the content when the service was built.
            _asks = _leapAskService.GetAsks();
            _functions = _leapFunctionService.getFunctions();

            _dependentAsks.Clear();
            _dependentFunctions.Clear();
            _missingQuestionsUsedIn.Clear();
            _missingFunctionsUsedIn.Clear();
            _missingQuestionsNames.Clear();
            _missingFunctionsNames.Clear();
        }
    }

    /// <summary>
    /// Carries the asks and functions produced by the retrieve methods, and is accepted back by
    /// GetMissingDependenciesMessage. The constructor fills Asks and Functions only.
    /// </summary>
    public class DependenciesClipboardData {
        public IList<LeapAsk> Asks { get; set; }
        /// <summary>
        /// The constructor does not set this, so it stays null unless a caller assigns it.
        /// </summary>
        public IList<LeapAskGroup> Groups { get; set; }
        public IList<LeapFunction> Functions { get; set; }

        public DependenciesClipboardData(IList<LeapAsk> questions, IList<LeapFunction> functions) {
            Asks = questions;
            Functions = functions;
        }
    }
}
