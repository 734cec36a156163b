/*
 * When a value source is renamed, this updates every function, question and question group that
 * refers to it by Id, saves each changed item, and returns "LEAPFunction/", "LEAPAsk/" or
 * "LEAPAskGroup/" keys joined to the changed item's Id. RenameReferences loads the functions, asks
 * and ask groups into fields and then runs six rename steps in a fixed order over those shared
 * lists. The same ask or group can be added more than once if several of its parts point at the
 * source. RenamedPromptParameters reloads asks and groups on its own and gathers the prompt
 * parameters bound to the source.
 */
using ElriZa.Content;
using ElriZa.Content.Models;
using ElriZa.Services.Interfaces;
using ElriZa.Services.Utils;
using ElriZa.Utilities.Extensions;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;

namespace ElriZa.Services
{
    /// <summary>
    /// The loaded lists and the change list live in fields, so the private rename steps rely on
    /// RenameReferences having filled them first.
    /// </summary>
    public class ParameterRenamingService : IParameterRenamingService
    {
        private readonly ILeapFunctionService _leapFunctionService;
        private readonly IDocumentCalculationSessionService _documentCalculationSessionService;
        private readonly ILeapAskService _leapAskService;
        private IList<LeapFunction> _leapFunctionList;
        private IList<LeapAsk> _leapAskList;
        private IList<LeapAskGroup> _leapAskGroupList;
        /// <summary>
        /// The list RenameReferences returns is this field, so the next RenameReferences call
        /// clears a list the caller may still hold.
        /// </summary>
        private List<string> _changedFields = new List<string>();

        public ParameterRenamingService(ILeapFunctionService leapFunctionService, IDocumentCalculationSessionService documentCalculationSessionService, ILeapAskService leapAskService)
        {
            _leapFunctionService = leapFunctionService;
            _documentCalculationSessionService = documentCalculationSessionService;
            _leapAskService = leapAskService;
        }

        public List<string> RenameReferences(IValueSource valueSource)
        {
            // Clearing and reloading on each call keeps keys and items from an earlier rename out
            // of this one.
            _changedFields.Clear();
            _leapFunctionList = _leapFunctionService.getFunctions();
            _leapAskList = _leapAskService.GetAsks();
            _leapAskGroupList = _leapAskService.GetLeapAskGroups();

            RenameFunctionParameterReferences(valueSource);
            RenameQuestionConditionReferences(valueSource);
            RenameQuestionPromptParameterReferences(valueSource);
            RenameQuestionDefaultAnswerReferences(valueSource);
            RenameQuestionGroupConditionReferences(valueSource);
            RenameQuestionGroupPromptParameterReferences(valueSource);

            return _changedFields;
        }

        /// <summary>
        /// Returns prompt parameters from asks first, then from groups, whose FieldId equals the
        /// source Id; an empty list if none match.
        /// </summary>
        public List<LeapAskPromptParameter> RenamedPromptParameters(IValueSource valueSource)
        {
            _leapAskList = _leapAskService.GetAsks();
            _leapAskGroupList = _leapAskService.GetLeapAskGroups();


            List<LeapAskPromptParameter> returnList = new List<LeapAskPromptParameter>();


            // Each ask yields its own list of matches, and SelectMany flattens those lists into
            // one.
            returnList.AddRange((_leapAskList.Select(q => q.PromptParameters.Where(p => p.FieldId == valueSource.Id).ToList()).ToList()).SelectMany(x => x).ToList());

            returnList.AddRange((_leapAskGroupList.Select(q => q.PromptParameters.Where(p => p.FieldId == valueSource.Id).ToList()).ToList()).SelectMany(x => x).ToList());


            return returnList;

        }

        private void RenameFunctionParameterReferences(IValueSource valueSource)
        {
            foreach (LeapFunction leapFunction in _leapFunctionList)
            {
                // Find returns only the first parameter whose default value points at the source;
                // functions with no default value are skipped by the null check.
                LeapFunctionParameter functionParameter = leapFunction.Parameters.Find(p => p.DefaultValue?.FieldId == valueSource.Id);

                if (functionParameter != null)
                {
                    // Code and parameter name are rewritten only while the name still equals the
                    // name generated from the old display name; a name set by hand is kept, and
                    // only the display name changes.
                    if (functionParameter.Name.Equals(ParameterNaming.Generate(functionParameter.DefaultValue.DisplayName)))
                    {
                        string sourceCode = leapFunction.Code.Base64Decode();
                        // The lookarounds need a non-word character on both sides, so "total" is
                        // matched in "x = total + 1;" but not inside "subtotal", and not at the
                        // very start or end of the code.
                        string functionCode = Regex.Replace(sourceCode, @"(?<=[^\w\d])(" + functionParameter.Name + @")(?=[^\w\d])", ParameterNaming.Generate(valueSource.Name));
                        leapFunction.Code = functionCode.Base64Encode();
                        functionParameter.Name = ParameterNaming.Generate(valueSource.Name);
                    }
                    // Done in both branches, so the shown label follows the rename even when the
                    // parameter name was kept.
                    functionParameter.DefaultValue.DisplayName = valueSource.Name;

                    _leapFunctionService.AddOrUpdate(leapFunction, -1);
                    // The stored function and the calculation in the document session are both
                    // updated, keyed by the function name.
                    _documentCalculationSessionService.UpdateCalculation(leapFunction, leapFunction.Name);
                    _changedFields.Add("LEAPFunction/" + leapFunction.Id);
                }
            }
        }

        private void RenameQuestionConditionReferences(IValueSource valueSource)
        {
            // Asks without a condition are skipped by the null check.
            foreach (LeapAsk question in _leapAskList.Where(q => q.Condition?.FieldId == valueSource.Id))
            {
                question.Condition.DisplayName = valueSource.Name;

                _leapAskService.AddOrUpdate(question, -1);
                _changedFields.Add("LEAPAsk/" + question.Id);
            }
        }


        private void RenameQuestionPromptParameterReferences(IValueSource valueSource)
        {
            // The new name is the same for every parameter, so it is generated once.
            string newName = ParameterNaming.Generate(valueSource.Name);
            string oldName = string.Empty;

            foreach (LeapAsk question in _leapAskList.Where(q => q.PromptParameters.Any(p => p.FieldId == valueSource.Id)))
            {
                foreach (LeapAskPromptParameter questionPromptParameter in question.PromptParameters.Where(p => p.FieldId == valueSource.Id))
                {
                    // The old name must be generated before the display name is overwritten below,
                    // or it would equal the new name.
                    oldName = ParameterNaming.Generate(questionPromptParameter.DisplayName);

                    questionPromptParameter.DisplayName = valueSource.Name;
                    questionPromptParameter.MappingValue.DisplayName = valueSource.Name;

                    // Prompt text is changed only when the parameter name holds the old generated
                    // name; every match is replaced.
                    if (questionPromptParameter.ParameterName.Contains(oldName))
                    {
                        questionPromptParameter.ParameterName = Regex.Replace(questionPromptParameter.ParameterName, oldName, newName);
                        // Placeholders in the prompt are the parameter name wrapped in braces, so
                        // "{old}" becomes "{new}".
                        question.PromptWithParameters = Regex.Replace(question.PromptWithParameters, $"{{{oldName}}}", $"{{{newName}}}");
                    }
                }

                // Each matching ask is saved once, after all its parameters have been updated.
                _leapAskService.AddOrUpdate(question, -1);
                _changedFields.Add("LEAPAsk/" + question.Id);
            }
        }

        private void RenameQuestionDefaultAnswerReferences(IValueSource valueSource)
        {
            // Asks without a default text answer are skipped by the null check.
            foreach (LeapAsk question in _leapAskList.Where(q => q.DefaultTextAnswer?.FieldId == valueSource.Id))
            {
                question.DefaultTextAnswer.DisplayName = valueSource.Name;

                _leapAskService.AddOrUpdate(question, -1);
                _changedFields.Add("LEAPAsk/" + question.Id);
            }
        }

        private void RenameQuestionGroupConditionReferences(IValueSource valueSource)
        {
            foreach (LeapAskGroup questionGroup in _leapAskGroupList.Where(q => q.Condition?.FieldId == valueSource.Id))
            {
                questionGroup.Condition.DisplayName = valueSource.Name;

                // Groups are saved through SaveAskGroup, which writes the whole group list, rather
                // than one item at a time.
                SaveAskGroup(questionGroup);
                _changedFields.Add("LEAPAskGroup/" + questionGroup.Id);
            }
        }

        private void RenameQuestionGroupPromptParameterReferences(IValueSource valueSource)
        {
            string newName = ParameterNaming.Generate(valueSource.Name);
            string oldName = string.Empty;

            // Follows the ask prompt step, but rewrites TextWithParameters of the group.
            foreach (LeapAskGroup questionGroup in _leapAskGroupList.Where(q => q.PromptParameters.Any(p => p.FieldId == valueSource.Id)))
            {
                foreach (LeapAskPromptParameter questionGroupPromptParameter in questionGroup.PromptParameters.Where(p => p.FieldId == valueSource.Id))
                {
                    // Read before the display name is replaced below, as in the ask step.
                    oldName = ParameterNaming.Generate(questionGroupPromptParameter.DisplayName);

                    questionGroupPromptParameter.DisplayName = valueSource.Name;
                    questionGroupPromptParameter.MappingValue.DisplayName = valueSource.Name;

                    if (questionGroupPromptParameter.ParameterName.Contains(oldName))
                    {
                        questionGroupPromptParameter.ParameterName = Regex.Replace(questionGroupPromptParameter.ParameterName, oldName, newName);
                        questionGroup.TextWithParameters = Regex.Replace(questionGroup.TextWithParameters, $"{{{oldName}}}", $"{{{newName}}}");
                    }
                }

                SaveAskGroup(questionGroup);
                _changedFields.Add("LEAPAskGroup/" + questionGroup.Id);
            }
        }

        /// <summary>
        /// Each call reloads every group and saves the full list, so renaming N groups means N full
        /// saves.
        /// </summary>
        private void SaveAskGroup(LeapAskGroup questionGroup)
		{
            //This method takes care of adding a questionGroup or updating an existing questionGroup.

            IList<LeapAskGroup> allQuestionGroups = _leapAskService.GetLeapAskGroups();

            // Groups are matched by Id, not by reference.
            var existingQuestionGroup = allQuestionGroups.FirstOrDefault(a => a.Id == questionGroup.Id);

            if (existingQuestionGroup != null)
            {
                //Remove the question group from the list, which will be saved.
                allQuestionGroups.Remove(existingQuestionGroup);
            }

            // The replaced group is appended, so it moves to the end of the saved list.
            allQuestionGroups.Add(questionGroup);

            _leapAskService.SaveGroups(allQuestionGroups);
        }
    }
}
