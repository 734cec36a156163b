/*
 * Works out which value sources, question groups and document fields must be re-evaluated after a
 * list of changes. Each public method first sorts the change list by prefix into mappings and
 * Matter paths. It then finds value sources whose Id is a changed mapping or that depend on one,
 * directly or transitively. Groups are chosen from those source ids plus the raw mappings, and
 * questions of affected conditional groups are pulled in with their dependents. Fields are matched
 * last against all of these ids and paths, so the order of steps matters: each step reads what the
 * one before produced.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ElriZa.Content.Models;
using ElriZa.Core.DTOs;

namespace ElriZa.Content.Evaluator
{
    public class ChangeFieldsService : IChangeFieldsService
    {
        /// <summary>
        /// Full pass: value sources, then groups, then group child questions, then fields. Fields
        /// come last so that questions added for conditional groups also select their fields.
        /// Groups are not recomputed after those questions are added.
        /// </summary>
        public AffectedFieldsAndValueSources GetAffectedFieldsAndValueSources(CustomXmlFieldsCollections customXmlFields,
            List<IValueSource> allValueSources, IList<string> changedFields)
        {
            var affectedFields = new AffectedFieldsAndValueSources();

            var mappingsFromChangeList = new List<string>();
            var jsPaths = new List<string>();

            ParseChangeList(changedFields, mappingsFromChangeList, jsPaths);

            affectedFields.ValueSources = GetAffectedValueSources(allValueSources, mappingsFromChangeList);
            affectedFields.Groups = GetAffectedGroups(customXmlFields, affectedFields.ValueSources, mappingsFromChangeList);
            IncludeGroupChildQuestionsAndTheirDependents(allValueSources, customXmlFields.listLeapAsk, affectedFields);

            affectedFields.Fields = GetAffectedFields(customXmlFields, affectedFields.ValueSources, mappingsFromChangeList, jsPaths);

            // Matter paths are returned with the prefix already removed; they also took part in
            // the field match above.
            affectedFields.JsPaths = jsPaths;

            return affectedFields;
        }

        /// <summary>
        /// Uses the same parsing as the full pass but returns only the matched and dependent value
        /// sources; Matter paths are parsed and then dropped.
        /// </summary>
        public List<IValueSource> GetAffectedValueSourcesOnly(List<IValueSource> allValueSources,
            IList<string> changedFields)
        {
            var mappingsFromChangeList = new List<string>();
            var jsPaths = new List<string>();

            ParseChangeList(changedFields, mappingsFromChangeList, jsPaths);

            return GetAffectedValueSources(allValueSources, mappingsFromChangeList);
        }

        /// <summary>
        /// Same steps as GetAffectedFieldsAndValueSources but stops before field matching, so
        /// Fields and JsPaths are not set here.
        /// </summary>
        public AffectedFieldsAndValueSources GetAffectedGroupsAndValueSources(CustomXmlFieldsCollections customXmlFields,
            List<IValueSource> allValueSources, IList<string> changedFields)
        {
            var affectedFields = new AffectedFieldsAndValueSources();

            var mappingsFromChangeList = new List<string>();
            var jsPaths = new List<string>();

            ParseChangeList(changedFields, mappingsFromChangeList, jsPaths);

            affectedFields.ValueSources = GetAffectedValueSources(allValueSources, mappingsFromChangeList);
            affectedFields.Groups = GetAffectedGroups(customXmlFields, affectedFields.ValueSources, mappingsFromChangeList);
            IncludeGroupChildQuestionsAndTheirDependents(allValueSources, customXmlFields.listLeapAsk, affectedFields);

            return affectedFields;
        }

        /// <summary>
        /// For each affected group that has a condition per LeapAskUtil.HasCondition, collects
        /// questions whose GroupId equals the group Id and that are not already affected. Their ids
        /// then go through GetAffectedValueSources, which yields the questions themselves (when
        /// present in allValueSources) and every source depending on them. The result is appended
        /// to ValueSources.
        /// </summary>
        private void IncludeGroupChildQuestionsAndTheirDependents(List<IValueSource> allValueSources, IList<LeapAsk> listLeapAsk, AffectedFieldsAndValueSources affectedList)
        {
            var questionToAdds = new List<LeapAsk>();
            foreach (var grp in affectedList.Groups)
            {
                if (LeapAskUtil.HasCondition(grp.Condition))
                {
                    var questionsRepeatingOnGroup = listLeapAsk.Where(a => a.GroupId == grp.Id);
                    foreach (var item in questionsRepeatingOnGroup)
                    {
                        if (!affectedList.ValueSources.Contains(item))
                        {
                            questionToAdds.Add(item);
                        }
                    }
                }
            }

            if (questionToAdds.Count > 0)
            {
                var idsToAdd = questionToAdds.Select(a => a.Id).ToList();
                var changeToAdd = GetAffectedValueSources(allValueSources, idsToAdd);
                affectedList.ValueSources.AddRange(changeToAdd);
            }
        }

        /// <summary>
        /// Matches groups against both affected source ids and raw changed mappings, so a group
        /// whose own Id was changed is included even when no source depends on it.
        /// </summary>
        private List<LeapAskGroup> GetAffectedGroups(CustomXmlFieldsCollections customXmlFields, List<IValueSource> affectedValueSources, List<string> changedFieldsMappings)
        {
            var allAffected = affectedValueSources.Select(a => a.Id).ToList();
            allAffected.AddRange(changedFieldsMappings);
            return GetGroupsContainingAffectedMappings(customXmlFields.listLeapAskGroup, allAffected);
        }

        /// <summary>
        /// A group is taken when its Id is in the list, or else when any of its LeapValues has a
        /// matching Mapping; the break keeps each group to one entry. Example: list [q1] and a
        /// group whose values map q1 and q2 gives that group once.
        /// </summary>
        private List<LeapAskGroup> GetGroupsContainingAffectedMappings(IList<LeapAskGroup> groups, IList<string> affectedMappings)
        {
            var affectedGroups = new List<LeapAskGroup>();
            foreach (var group in groups)
            {
                if (affectedMappings.Contains(group.Id))
                {
                    affectedGroups.Add(group);
                }
                else
                {
                    foreach (var value in group.GetLeapValues())
                    {
                        if (affectedMappings.Contains(value.Mapping))
                        {
                            affectedGroups.Add(group);
                            break;
                        }
                    }
                }
            }

            return affectedGroups;
        }

        /// <summary>
        /// Builds one match list from affected source ids, changed mappings and Matter paths, then
        /// selects three kinds of field by different rules, concatenated as AlbeRel, table, then
        /// conditional fields.
        /// </summary>
        private List<IField> GetAffectedFields(CustomXmlFieldsCollections customXmlFields,
            List<IValueSource> affectedValueSources, List<string> changedFieldsMappings, List<string> jsPaths)
        {
            var affectedMappings = affectedValueSources.Select(a => a.Id).ToList();
            affectedMappings.AddRange(changedFieldsMappings);
            affectedMappings.AddRange(jsPaths);

            var albeRels = new List<IField>();

            // Prefix match, not equality: the entry Client selects fields mapped Client or
            // Client/Name.
            var listAlbeRel = customXmlFields.listAlbeRel
                .Where(field => affectedMappings.Any(b => field.Mapping.StartsWith(b)))
                .ToList();

            // Table fields need an exact mapping match.
            var listLeapTableField = customXmlFields.listLeapTableField
                .Where(a => affectedMappings.Contains(a.Mapping))
                .ToList();

            // Conditional fields are keyed on their condition's mapping rather than their own;
            // fields with no condition are skipped.
            var listLeapConditionalField = customXmlFields.listLeapConditionalField
                .Where(a => a.Condition != null && affectedMappings.Contains(a.Condition.Mapping))
                .ToList();

            albeRels.AddRange(listAlbeRel);
            albeRels.AddRange(listLeapTableField);
            albeRels.AddRange(listLeapConditionalField);

            return albeRels;
        }

        /// <summary>
        /// Starts with sources whose Id is itself a changed mapping, then for each mapping adds
        /// every source listing it in Dependencies plus that source's transitive dependents.
        /// Contains checks keep each source to one entry. Example: changes [a], with b depending on
        /// a and c on b, gives [a, b, c] when a is a source and [b, c] otherwise.
        /// </summary>
        private List<IValueSource> GetAffectedValueSources(List<IValueSource> allValueSources,
            List<string> changedFieldMappings)
        {
            var affectedValueSources = new List<IValueSource>();

            var allQuestionsAndMatterCardsAndFunctions = allValueSources
                .Where(a => changedFieldMappings.Contains(a.Id)).ToList();

            affectedValueSources.AddRange(allQuestionsAndMatterCardsAndFunctions);

            foreach (var mapping in changedFieldMappings)
            {
                foreach (var valueSource in allValueSources)
                {
                    // Called with true here and with false in GetDependents; Dependencies is read
                    // only after this call.
                    valueSource.GetDependencies(true);

                    if (valueSource.Dependencies.Contains(mapping))
                    {
                        if (!affectedValueSources.Contains(valueSource))
                        {
                            affectedValueSources.Add(valueSource);
                        }

                        // Recurses through every source that depends on this one. Each source is
                        // walked at most once per call, so a dependency cycle ends.
                        GetDependents(allValueSources, valueSource, affectedValueSources);
                    }
                }
            }

            return affectedValueSources;
        }

        /// <summary>
        /// Entry to the recursive walk: the visited set starts with the source itself, so the walk
        /// never re-enters it.
        /// </summary>
        private void GetDependents(List<IValueSource> allValueSources, IValueSource currentValueSource,
            List<IValueSource> affectedValueSources)
        {
            GetDependents(allValueSources, currentValueSource, affectedValueSources,
                new HashSet<IValueSource> { currentValueSource });
        }

        /// <summary>
        /// Adds each source whose Dependencies contain currentValueSource.Id, and recurses into it
        /// only the first time it is seen. If a depends on b and b on a, the walk stops once
        /// visited.Add returns false.
        /// </summary>
        private void GetDependents(List<IValueSource> allValueSources, IValueSource currentValueSource,
            List<IValueSource> affectedValueSources, HashSet<IValueSource> visited)
        {
            foreach (var valueSource in allValueSources)
            {
                valueSource.GetDependencies(false);
                if (valueSource.Dependencies.Contains(currentValueSource.Id))
                {
                    if (!affectedValueSources.Contains(valueSource))
                    {
                        affectedValueSources.Add(valueSource);
                    }
                    
                    if (visited.Add(valueSource))
                    {
                        GetDependents(allValueSources, valueSource, affectedValueSources, visited);
                    }
                }
            }
        }

        /// <summary>
        /// Template-data entries become full XPaths; LEAPAsk, LEAPFunction and LEAPAskGroup entries
        /// lose their prefix and go to mappings; Matter entries lose their prefix and go to
        /// jsPaths. Entries with any other prefix are dropped, and prefix checks are
        /// case-sensitive.
        /// </summary>
        private void ParseChangeList(IList<string> changedFields, List<string> mappings, List<string> jsPaths)
        {
            foreach (var field in changedFields)
            {
                // Convert the psuedo-xpath to an actual xpath
                if (field.StartsWith("LeapTemplateData/"))
                {
                    mappings.Add(TransformToTemplateDataXpath(field));
                }
                else if (field.StartsWith("LEAPAsk/"))
                {
                    // Replace removes every occurrence of the text, not just the leading one:
                    // LEAPAsk/q1 becomes q1.
                    mappings.Add(field.Replace("LEAPAsk/", string.Empty));
                }
                else if (field.StartsWith("LEAPFunction/"))
                {
                    mappings.Add(field.Replace("LEAPFunction/", string.Empty));
                }
                else if (field.StartsWith("LEAPAskGroup/"))
                {
                    mappings.Add(field.Replace("LEAPAskGroup/", string.Empty));
                }
                else if (field.StartsWith("Matter/"))
                {
                    jsPaths.Add(field.Replace("Matter/", string.Empty));
                }
            }
        }

        private string TransformToTemplateDataXpath(string pseudoXpath)
        {
            var elements = pseudoXpath.Split('/');

            var xpath = string.Empty;
            for (var i = 0; i < elements.Length; i++)
            {
                if (i < elements.Length - 1)
                {
                    xpath += $"/ns0:{elements[i]}[1]";
                }
                else
                {
                    if (elements[i].StartsWith("@"))
                    {
                        xpath += $"/{elements[i]}";
                    }
                    else
                    {
                        xpath += $"/ns0:{elements[i]}";
                    }
                }
            }

            return xpath;
        }
    }
}
