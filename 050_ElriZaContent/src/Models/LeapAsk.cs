/*
 * Models a question (LeapAsk) and a group header (LeapAskGroup) whose visibility, prompt text,
 * default answer and option list come from mapped LeapValues, together with a shared static
 * helper, LeapAskUtil. GetDependencies builds the list of mapping names a question waits on.
 * Evaluate then checks those names against ContentValues.ValueSources and, once all are resolved,
 * works out the display mode, rebuilds options from an options mapping, drops answers no longer
 * offered, sets the default, fills the prompt placeholders and sets the answer. GetPaths and
 * GetJsPaths collect the TemplateData and JavaScript mapping strings separately. The Copy methods
 * make detached duplicates, optionally with a new GUID id.
 */
using ElriZa.Content.Contracts.Models;
using ElriZa.Content.Extensions;
using ElriZa.Content.SelriTixter;
using ElriZa.Content.Models;
using ElriZa.JS.Contracts.Models;
using ElriZa.Utilities.Extensions;
using ValbeLio.Api.Model;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Xml.Serialization;

namespace ElriZa.Content.Models
{
    /// <summary>
    /// Serialized under the element name LEAPAsk; a question whose answer, options and visibility
    /// are worked out from mapped values each time Evaluate runs.
    /// </summary>
    [XmlType(TypeName = "LEAPAsk")]
    public class LeapAsk : IValueSource, IJsPathSource, ITemplateDataSource, ILeapValueSource, IValueEquatable<LeapAsk>, ILeapEntity
    {
        /// <summary>
        /// This is not serialized; together with Name it is passed into every Resolve call made for
        /// this question.
        /// </summary>
        [XmlIgnore]
        public string TypeName { get; set; } = "Question";
        [XmlElement]
        public string Id { get; set; }
        [XmlElement]
        public string Name { get; set; }
        [XmlElement]
        public string Prompt { get; set; }
        /// <summary>
        /// This is the template holding {ParameterName} placeholders; Evaluate rebuilds Prompt from
        /// it.
        /// </summary>
        [XmlElement]
        public string PromptWithParameters { get; set; }
        [XmlElement]
        public string Value { get; set; }
        [XmlElement]
        public LeapValue Condition { get; set; }
        /// <summary>
        /// This is the text the resolved condition must equal, or the marker [NOTEMPTY], which
        /// means any non-empty value.
        /// </summary>
        [XmlElement]
        public string ConditionTestValue { get; set; } = "";
        /// <summary>
        /// When this is null, ResolveDisplayMode and ForceDisable fall back to Disabled.
        /// </summary>
        [XmlElement]
        public AskDisplayMode? ConditionUnmetDisplay { get; set; } = AskDisplayMode.Disabled;
        [XmlElement]
        public bool Display { get; set; } = true;
        [XmlElement]
        public AskDisplayMode DisplayType { get; set; } = AskDisplayMode.Enabled;
        /// <summary>
        /// This is not serialized and is rebuilt by GetDependencies; it holds the keys that
        /// HasUnresolvedDependencies looks up.
        /// </summary>
        [XmlIgnore]
        public IList<string> Dependencies { get; set; } = new List<string>();
        [XmlElement]
        public string DefaultValue { get; set; } = "";
        /// <summary>
        /// In XML this is written as DefaultAnswer.
        /// </summary>
        [XmlElement("DefaultAnswer")]
        public LeapValue DefaultTextAnswer { get; set; }
        /// <summary>
        /// When its mapping type is not ConstantOption, Evaluate replaces Options with items parsed
        /// from the resolved JSON value.
        /// </summary>
        [XmlElement]
        public LeapValue OptionsMapping { get; set; } = null;
        /// <summary>
        /// Unknown makes DetermineUITypeForOldAsks infer a type from the mappings and options.
        /// </summary>
        [XmlElement]
        public LeapAskUIType UIType { get; set; } = LeapAskUIType.Unknown;
        [XmlElement]
        public LeapAskAnswerType AnswerType { get; set; } = LeapAskAnswerType.SingleValue;
        [XmlElement]
        public bool Resolved { get; set; }
        /// <summary>
        /// When true, the next Evaluate overwrites Value with the default; Copy sets it and
        /// Evaluate clears it.
        /// </summary>
        [XmlElement]
        public bool IsModified { get; set; } = false;
        [XmlArrayItem("PromptParameter")]
        public List<LeapAskPromptParameter> PromptParameters { get; set; } = new List<LeapAskPromptParameter>();
        [XmlArrayItem("Option")]
        public BindingList<OptionItem> Options { get; set; } = new BindingList<OptionItem>();

        [XmlIgnore]
        public bool IsMultipleChoices => Options.Count > 0 || HasOptionsMapping();

        [XmlElement]
        public string GroupId { get; set; }

        /// <summary>
        /// Returns false and changes nothing while any dependency is unresolved; otherwise it
        /// resolves everything, marks the question resolved and returns true.
        /// </summary>
        public bool Evaluate(ContentValues values, IValueProvider ScriptRunner, ISelriTixter fieldFormatter, IContext context, string token, string totp, string currencySymbol, bool isNew = false)
        {
            if (!HasUnresolvedDependencies(values.ValueSources))
            {
                // The mode from before this evaluation decides below whether the answer is reset
                // to the default.
                var oldDisplayMode = DisplayType;
                DisplayType = LeapAskUtil.ResolveDisplayMode(Name, TypeName, Condition, ConditionTestValue, ConditionUnmetDisplay, values, fieldFormatter, currencySymbol);

                if (HasOptionsMapping())
                {
                    OptionsMapping.Resolve(Name, TypeName, values, fieldFormatter, currencySymbol);
                    // The options must be rebuilt before RemoveInvalidAnswers runs, because that
                    // method checks Value against the new Options.
                    CreateOptionItemsFromJson(OptionsMapping.Value);
                    RemoveInvalidAnswers();
                }

                // This runs after the options are rebuilt, because the select-type defaults come
                // from the IsDefault flags of the current Options.
                ResolveDefaultValue(values, fieldFormatter, currencySymbol);

                Prompt = LeapAskUtil.ResolveQuestionText(Name, TypeName, PromptWithParameters, PromptParameters, values, fieldFormatter, currencySymbol);

                // The answer becomes the default when the question is new, was modified, or was
                // disabled or hidden before. A question that was Hidden and is now Enabled gets
                // the default, while an Enabled question that was not modified keeps the user's
                // answer.
                if ((isNew || IsModified || oldDisplayMode == AskDisplayMode.Disabled) || oldDisplayMode == AskDisplayMode.Hidden)
                {
                    Value = DefaultValue;
                }

                // A question that is disabled or hidden now never keeps an answer, even the
                // default just assigned.
                if (DisplayType == AskDisplayMode.Disabled || DisplayType == AskDisplayMode.Hidden)
                {
                    Value = string.Empty;
                }

                IsModified = false;
                // Resolved lets other sources that list this question as a dependency go ahead.
                Resolved = true;
                return true;

            }
            else return false;
        }

        /// <summary>
        /// Keeps only answers that are still among the current option values; an empty or
        /// whitespace Value is left as it is.
        /// </summary>
        private void RemoveInvalidAnswers()
        {
            if (!string.IsNullOrWhiteSpace(Value))
            {
                if (AnswerType == LeapAskAnswerType.List)
                {
                    // For List answers, Value must be a JSON array of objects with a Value
                    // property. With options a and b, [{"Value":"a"},{"Value":"z"}] becomes
                    // [{"Value":"a"}].
                    JArray arr = JArray.Parse(Value);
                    // An empty array is left as the original text and is not re-serialized.
                    if (arr.Count > 0)
                    {
                        List<JToken> resolvedActiveValues = new List<JToken>();
                        List<string> optionItemValues = Options.Select(a => a.Value).ToList();
                        foreach (JToken item in arr)
                        {
                            string value = item["Value"].ToString();
                            if (optionItemValues.Contains(value))
                            {
                                resolvedActiveValues.Add(item);
                            }
                        }
                        Value = JsonConvert.SerializeObject(resolvedActiveValues);
                    }
                }
                else
                {
                    var optionItemValues = Options.Select(a => a.Value).ToList();
                    // A single answer is cleared unless it exactly matches the Value of some
                    // option.
                    if (!optionItemValues.Contains(Value))
                    {
                        Value = string.Empty;
                    }
                }
            }

        }

        private string NormalizeValue(string value)
        {
            // Replacing \r\n first stops it from turning into two newlines; "a\r\nb\rc" becomes
            // "a\nb\nc".
            return value.Replace("\r\n", "\n").Replace("\r", "\n");
        }

        private bool HasDefaultTextAnswerMapping()
        {
            // A mapping counts only when its type is not ConstantOption.
            return DefaultTextAnswer != null && DefaultTextAnswer.MappingType != MappingType.ConstantOption;
        }

        private bool HasOptionsMapping()
        {
            return OptionsMapping != null && OptionsMapping.MappingType != MappingType.ConstantOption;
        }

        /// <summary>
        /// Returns UIType when it is set. For Unknown it returns Text if there is a default-answer
        /// mapping, then Select if there are options or an options mapping, and otherwise Text.
        /// </summary>
        public LeapAskUIType DetermineUITypeForOldAsks()
        {
            LeapAskUIType type;
            if (UIType == LeapAskUIType.Unknown)
            {
                if (HasDefaultTextAnswerMapping())
                {
                    type = LeapAskUIType.Text;
                }
                else
                if (IsMultipleChoices)
                {
                    type = LeapAskUIType.Select;
                }
                else
                {
                    type = LeapAskUIType.Text;
                }
            }
            else type = UIType;

            return type;
        }

        /// <summary>
        /// Sets DefaultValue according to the UI type that applies.
        /// </summary>
        private void ResolveDefaultValue(ContentValues values, ISelriTixter fieldFormatter, string currencySymbol)
        {
            LeapAskUIType type = DetermineUITypeForOldAsks();

            switch (type)
            {
                case LeapAskUIType.Text:
                case LeapAskUIType.Date:
                case LeapAskUIType.TextArea:
                    // Without a mapping, any DefaultValue already set is left unchanged.
                    if (HasDefaultTextAnswerMapping())
                    {
                        DefaultTextAnswer.Resolve(Name, TypeName, values, fieldFormatter, currencySymbol);
                        DefaultValue = DefaultTextAnswer.Value;
                    }
                    break;
                case LeapAskUIType.SingleCheckbox:
                    if (HasDefaultTextAnswerMapping())
                    {
                        DefaultTextAnswer.Resolve(Name, TypeName, values, fieldFormatter, currencySymbol);
                        // An empty resolved value becomes "false", so a checkbox default is never
                        // empty once a mapping exists.
                        DefaultValue = string.IsNullOrEmpty(DefaultTextAnswer.Value) ? "false" : DefaultTextAnswer.Value;
                    }
                    break;
                case LeapAskUIType.CheckboxList:
                case LeapAskUIType.MultiSelect:
                    // Options A (default), B and C (default) give
                    // [{"Text":"A","Value":"a"},{"Text":"C","Value":"c"}]; no defaults give [].
                    var selectedItems = Options.Where(a => a.IsDefault);
                    var isArray = type == LeapAskUIType.MultiSelect || type == LeapAskUIType.CheckboxList;
                    var optionValues = selectedItems.Select((a) => new OptionValue() { Text = a.Text, Value = a.Value });
                    DefaultValue = JsonConvert.SerializeObject(optionValues.ToArray(), Newtonsoft.Json.Formatting.None);

                    break;
                default:
                    // This takes the first option flagged IsDefault, or null when none is flagged.
                    DefaultValue = Options.Where(a => a.IsDefault).FirstOrDefault(a => a.IsDefault)?.Value;
                    break;
            }
        }

        /// <summary>
        /// Options are cleared first, so JSON that fails to parse leaves the question with no
        /// options.
        /// </summary>
        private void CreateOptionItemsFromJson(string jsonValue)
        {
            Options.Clear();
            JArray arr;
            if (jsonValue.TryParseJson(out arr))
            {
                foreach (JToken item in arr)
                {
                    OptionItem option = new OptionItem();

                    // A plain string item becomes an option whose Text and Value are both that
                    // string.
                    if (item.Type == JTokenType.String)
                    {
                        string value = item.ToString();
                        option.Text = value;
                        option.Value = value;
                    }
                    else
                    {
                        option.Value = item.SelectToken("Value") != null ? item.SelectToken("Value").ConvertToString() : string.Empty;
                        // Text falls back to the item's Value when the item has no Text property.
                        option.Text = item.SelectToken("Text") != null ? item.SelectToken("Text").ConvertToString() : option.Value;
                        // The token text is lower-cased before comparing, so both JSON true and
                        // the string "True" set IsDefault.
                        option.IsDefault = (item.SelectToken("IsDefault") != null) ? item.SelectToken("IsDefault").ToString().ToLower() == "true" : false;
                    }
                    option.Value = NormalizeValue(option.Value);
                    Options.Add(option);
                }
            }
        }

        /// <summary>
        /// Substitutes each parameter's current Value into the template without resolving mappings.
        /// "Hi {Name}" with Name = Ann gives "Hi Ann", and a null Value removes the placeholder.
        /// </summary>
        public string ReplaceParametersWithValue()
        {
            string value = PromptWithParameters;
            foreach (var parameter in PromptParameters)
            {
                value = value.Replace(parameter.ParameterNameDisplay, parameter.Value);
            }
            return value;
        }

        /// <summary>
        /// Returns true at the first dependency whose source is not resolved and false for an empty
        /// list. It throws ApplicationException when a dependency name is missing from
        /// ValueSources.
        /// </summary>
        public bool HasUnresolvedDependencies(Dictionary<string, IValueSource> ValueSources)
        {
            foreach (string dependency in Dependencies)
            {
                if (ValueSources.ContainsKey(dependency))
                {
                    IValueSource source = ValueSources[dependency];
                    if (!source.Resolved) return true;
                }
                else throw new System.ApplicationException("Dependency " + dependency + " not found in  ValueSources.");
            }
            return false;
        }

        /// <summary>
        /// Rebuilds Dependencies from the mapping names of the condition, default answer, options
        /// mapping and prompt parameters. JavaScript mappings are always left out, and TemplateData
        /// mappings are included only when requested.
        /// </summary>
        public void GetDependencies(bool includeTemplateData = false)
        {
            Dependencies.Clear();

            if (LeapAskUtil.HasCondition(Condition) && Condition.MappingType != MappingType.JavaScript && (includeTemplateData || Condition.MappingType != MappingType.TemplateData))
            {
                Dependencies.Add(Condition.Mapping);
            }
            if (HasDefaultTextAnswerMapping() && DefaultTextAnswer.MappingType != MappingType.JavaScript && (includeTemplateData || DefaultTextAnswer.MappingType != MappingType.TemplateData))
            {
                Dependencies.Add(DefaultTextAnswer.Mapping);
            }
            if (HasOptionsMapping() && OptionsMapping.MappingType != MappingType.JavaScript && (includeTemplateData || OptionsMapping.MappingType != MappingType.TemplateData))
            {
                Dependencies.Add(OptionsMapping.Mapping);
            }
            if (PromptParameters != null)
            {
                foreach (var parameter in PromptParameters)
                {
                    if (parameter.MappingType != MappingType.ConstantOption && parameter.MappingType != MappingType.JavaScript && (includeTemplateData || parameter.MappingType != MappingType.TemplateData))
                    {
                        Dependencies.Add(parameter.Mapping);
                    }
                }
            }
        }


        /// <summary>
        /// This holds the same marker as LeapAskUtil.TESTSTRING_NOTEMPTY, which is the one
        /// ResolveDisplayMode compares against.
        /// </summary>
        public const string TESTSTRING_NOTEMPTY = "[NOTEMPTY]";

        /// <summary>
        /// Collects the non-null mapping strings of JavaScript type, which are the ones
        /// GetDependencies leaves out.
        /// </summary>
        public IList<string> GetJsPaths()
        {
            var listPath = new List<string>();

            if (Condition != null && Condition.MappingType == MappingType.JavaScript)
            {
                if (Condition.Mapping != null)
                {
                    listPath.Add(Condition.Mapping);
                }
            }

            if (HasDefaultTextAnswerMapping())
            {
                if (DefaultTextAnswer.MappingType == MappingType.JavaScript)
                {
                    if (DefaultTextAnswer.Mapping != null)
                    {
                        listPath.Add(DefaultTextAnswer.Mapping);
                    }
                }
            }

            if (HasOptionsMapping())
            {
                if (OptionsMapping.MappingType == MappingType.JavaScript)
                {
                    if (OptionsMapping.Mapping != null)
                    {
                        listPath.Add(OptionsMapping.Mapping);
                    }
                }
            }

            LeapAskUtil.GetPromptParameterPaths(listPath, PromptParameters, MappingType.JavaScript);

            return listPath;
        }

        /// <summary>
        /// Collects the non-null TemplateData mapping strings of the condition, the default answer
        /// and the prompt parameters.
        /// </summary>
        public IList<string> GetPaths()
        {
            var listPath = new List<string>();

            if (Condition != null && Condition.MappingType == MappingType.TemplateData)
            {
                if (Condition.Mapping != null)
                {
                    listPath.Add(Condition.Mapping);
                }
            }

            if (DefaultTextAnswer != null && DefaultTextAnswer.MappingType == MappingType.TemplateData)
            {
                if (DefaultTextAnswer.Mapping != null)
                {
                    listPath.Add(DefaultTextAnswer.Mapping);
                }
            }

            LeapAskUtil.GetPromptParameterPaths(listPath, PromptParameters, MappingType.TemplateData);
            return listPath;
        }

        public void Reset()
        {
            Value = null;
        }

        /// <summary>
        /// Copies settings and mappings. The copy's Value is this question's DefaultValue, not its
        /// current answer, and IsModified is true, so its first Evaluate resets the answer to the
        /// default. Resolved keeps its default of false.
        /// </summary>
        public LeapAsk Copy(bool generateNewId)
        {
            var newValue = new LeapAsk()
            {
                Id = generateNewId ? Guid.NewGuid().ToString() : this.Id,
                Name = this.Name,
                Prompt = this.Prompt,
                PromptWithParameters = this.PromptWithParameters,
                Display = this.Display,
                DisplayType = this.DisplayType,
                DefaultValue = this.DefaultValue,
                Value = DefaultValue,
                ConditionTestValue = this.ConditionTestValue,
                ConditionUnmetDisplay = this.ConditionUnmetDisplay,
                AnswerType = this.AnswerType,
                UIType = this.UIType,
                Options = new BindingList<OptionItem>(),
                PromptParameters = new List<LeapAskPromptParameter>(),
                Condition = Condition?.Copy(),
                DefaultTextAnswer = DefaultTextAnswer?.Copy(),
                OptionsMapping = OptionsMapping?.Copy(),
                IsModified = true,
                GroupId = GroupId
            };

            // Options are copied item by item, so editing the copy's options leaves the source's
            // options unchanged.
            foreach (var option in this.Options)
            {
                var optionCopy = new OptionItem()
                {
                    Text = option.Text,
                    Value = option.Value,
                    IsDefault = option.IsDefault
                };
                newValue.Options.Add(optionCopy);
            }

            foreach (var promptParameter in PromptParameters)
            {
                // Clone is a memberwise copy, so a MappingValue the source has already built is
                // shared with the clone.
                var promptParameterCopy = (LeapAskPromptParameter)promptParameter.Clone();
                newValue.PromptParameters.Add(promptParameterCopy);
            }


            return newValue;
        }

        /// <summary>
        /// Returns the live LeapValue objects themselves, so resolving them changes this question.
        /// </summary>
        public IList<LeapValue> GetLeapValues()
        {
            var listLeapValues = new List<LeapValue>();
            if (HasOptionsMapping()) listLeapValues.Add(OptionsMapping);
            if (LeapAskUtil.HasCondition(Condition)) listLeapValues.Add(Condition);
            if (HasDefaultTextAnswerMapping()) listLeapValues.Add(DefaultTextAnswer);
            if (PromptParameters.Count > 0)
            {
                foreach (var promptParameter in PromptParameters)
                {
                    listLeapValues.Add(promptParameter.MappingValue);
                }
            }
            return listLeapValues;
        }

        public bool ValueEquals(LeapAsk other)
        {
            // Options are compared through LeapAskUtil.OptionsAreEqual, which serializes both
            // lists.
            return this.Value == other.Value
                && this.Prompt == other.Prompt
                && this.DisplayType == other.DisplayType
                && LeapAskUtil.OptionsAreEqual(this, other);
        }

        public void ForceDisable()
        {
            // The question takes the same mode as an unmet condition and its answer is cleared.
            this.DisplayType = ConditionUnmetDisplay ?? AskDisplayMode.Disabled;
            this.Value = string.Empty;
        }
    }

    /// <summary>
    /// This is one choice: Text is shown, Value is what gets stored, and IsDefault marks a
    /// preselected choice.
    /// </summary>
    public class OptionItem
    {
        public string Text { get; set; }
        public string Value { get; set; }
        public bool IsDefault { get; set; }
    }

    /// <summary>
    /// This is the Text/Value pair written into the JSON defaults of multi-select and checkbox-list
    /// questions.
    /// </summary>
    public class OptionValue
    {
        public string Text { get; set; }
        public string Value { get; set; }
    }


    /// <summary>
    /// ValueSources is keyed by the dependency names from GetDependencies; all three dictionaries
    /// are handed to LeapValue.Resolve.
    /// </summary>
    public class ContentValues
    {
        public Dictionary<string, IValueSource> ValueSources { get; set; }
        public Dictionary<string, string> MatterValues { get; set; }
        public Dictionary<string, string> TemplateDataValues { get; set; }
    }

    public static class LeapAskUtil
    {
        public const string TESTSTRING_NOTEMPTY = "[NOTEMPTY]";

        /// <summary>
        /// Returns Enabled when there is no condition. Otherwise it resolves the condition and
        /// compares it to the test value: "Yes" against "Yes" gives Enabled, while "No" gives the
        /// unmet mode, or Disabled when that is null.
        /// </summary>
        public static AskDisplayMode ResolveDisplayMode(string questionName, string typeName, LeapValue condition, string conditionTestValue, AskDisplayMode? conditionUnmetDisplayMode, ContentValues values, ISelriTixter fieldFormatter, string currencySymbol)
        {
            AskDisplayMode displayMode = AskDisplayMode.Enabled;

            if (HasCondition(condition))
            {
                condition.Resolve(questionName, typeName, values, fieldFormatter, currencySymbol);
                // With [NOTEMPTY], an empty resolved value falls through to the literal comparison
                // below and so counts as unmet.
                if (conditionTestValue == TESTSTRING_NOTEMPTY && !String.IsNullOrEmpty(condition.Value))
                {
                    displayMode = AskDisplayMode.Enabled;
                }
                else if (condition.Value == conditionTestValue)
                {
                    displayMode = AskDisplayMode.Enabled;
                }
                else displayMode = conditionUnmetDisplayMode ?? AskDisplayMode.Disabled;
            }
            else displayMode = AskDisplayMode.Enabled;

            return displayMode;
        }

        public static bool OptionsAreEqual(LeapAsk ask1, LeapAsk ask2)
        {
            // The count check is a quick exit; the JSON comparison that follows also makes option
            // order, Text, Value and IsDefault all significant.
            if (ask1.Options.Count != ask2.Options.Count) return false;

            var options1 = JsonConvert.SerializeObject(ask1.Options);
            var options2 = JsonConvert.SerializeObject(ask2.Options);

            return options1 == options2;
        }

        /// <summary>
        /// Resolves every non-constant parameter and then fills the placeholders. Constant
        /// parameters keep their stored Value, and with no parameters the template is returned
        /// unchanged.
        /// </summary>
        public static string ResolveQuestionText(string questionName, string typeName, string questionTextTemplate, List<LeapAskPromptParameter> promptParameters, ContentValues values, ISelriTixter fieldFormatter, string currencySymbol)
        {
            string textValue = questionTextTemplate;

            if (promptParameters?.Count > 0)
            {
                foreach (var parameter in promptParameters)
                {
                    if (parameter.MappingType != MappingType.ConstantOption)
                    {
                        parameter.MappingValue.Resolve(questionName, typeName, values, fieldFormatter, currencySymbol);
                        // Storing the resolved value on the parameter is what the placeholder
                        // substitution below reads.
                        parameter.Value = parameter.MappingValue.Value;
                    }
                }

                textValue = ReplaceParametersWithValue(questionTextTemplate, promptParameters);
            }
            return textValue;
        }

        public static bool HasCondition(LeapValue condition)
        {
            // A condition counts only if it exists, is not ConstantOption and names a mapping.
            return condition != null && condition.MappingType != MappingType.ConstantOption && condition.Mapping != null;
        }

        /// <summary>
        /// Appends to the caller's list; a null parameter list adds nothing.
        /// </summary>
        public static void GetPromptParameterPaths(List<string> listPath, List<LeapAskPromptParameter> promptParameters, MappingType mappingType)
        {
            if (promptParameters != null)
            {
                foreach (var param in promptParameters)
                {
                    if (param.MappingType == mappingType)
                    {
                        if (param.Mapping != null)
                        {
                            listPath.Add(param.Mapping);
                        }
                    }
                }
            }
        }

        private static string ReplaceParametersWithValue(string questionTextTemplate, List<LeapAskPromptParameter> promptParameters)
        {
            string value = questionTextTemplate;
            foreach (var parameter in promptParameters)
            {
                value = value.Replace(parameter.ParameterNameDisplay, parameter.Value);
            }

            return value;
        }
    }

    /// <summary>
    /// This is a group header with a conditional display mode and parameterized text but no answer
    /// or options. SetValue resolves it without any dependency check, so the values it reads must
    /// already be in place.
    /// </summary>
    public class LeapAskGroup : ITemplateDataSource, ILeapValueSource, IJsPathSource, IValueEquatable<LeapAskGroup>, ILeapEntity
    {
        public string TypeName { get; set; } = "Group";
        public string Id { get; set; }
        public string Name { get; set; }
        public string TextWithParameters { get; set; }
        public List<LeapAskPromptParameter> PromptParameters { get; set; } = new List<LeapAskPromptParameter>();
        public LeapValue Condition { get; set; }
        public string ConditionTestValue { get; set; }
        public AskDisplayMode? ConditionUnmetDisplay { get; set; } = AskDisplayMode.Disabled;
        public AskDisplayMode DisplayType { get; set; } = AskDisplayMode.Enabled;
        public string Text { get; set; }
        public int Index { get; set; }


        public IList<string> GetJsPaths()
        {
            var listPath = new List<string>();

            if (Condition != null && Condition.MappingType == MappingType.JavaScript)
            {
                if (Condition.Mapping != null)
                {
                    listPath.Add(Condition.Mapping);
                }
            }

            LeapAskUtil.GetPromptParameterPaths(listPath, PromptParameters, MappingType.JavaScript);

            return listPath;
        }

        public IList<LeapValue> GetLeapValues()
        {
            var listLeapValues = new List<LeapValue>();
            // This uses the same condition test as LeapAsk, followed by every prompt parameter's
            // live mapping value.
            if (LeapAskUtil.HasCondition(Condition))
            {
                listLeapValues.Add(Condition);
            }
            if (PromptParameters.Count > 0)
            {
                foreach (var promptParameter in PromptParameters)
                {
                    listLeapValues.Add(promptParameter.MappingValue);
                }
            }
            return listLeapValues;
        }

        public IList<string> GetPaths()
        {
            var listPath = new List<string>();

            if (Condition != null && Condition.MappingType == MappingType.TemplateData)
            {
                if (Condition.Mapping != null)
                {
                    listPath.Add(Condition.Mapping);
                }
            }

            LeapAskUtil.GetPromptParameterPaths(listPath, PromptParameters, MappingType.TemplateData);

            return listPath;
        }

        /// <summary>
        /// The display mode and the text are set in one call; there is no dependency gate as there
        /// is in LeapAsk.Evaluate.
        /// </summary>
        public void SetValue(ISelriTixter fieldFormatter, ContentValues values, string currencySymbol)
        {
            DisplayType = LeapAskUtil.ResolveDisplayMode(Name, TypeName, Condition, ConditionTestValue, ConditionUnmetDisplay, values, fieldFormatter, currencySymbol);
            Text = LeapAskUtil.ResolveQuestionText(Name, TypeName, TextWithParameters, PromptParameters, values, fieldFormatter, currencySymbol);
        }

        public bool ValueEquals(LeapAskGroup other)
        {
            // Only the resolved text and the display mode take part in the comparison.
            return this.Text == other.Text && this.DisplayType == other.DisplayType;
        }

        /// <summary>
        /// Copies the id (or a new GUID), Name, the display settings and cloned prompt parameters;
        /// every other property keeps its constructor default.
        /// </summary>
        public LeapAskGroup Copy(bool generateNewId)
        {
            LeapAskGroup newValue = new LeapAskGroup();

            newValue.Id = generateNewId ? Guid.NewGuid().ToString() : this.Id;
            newValue.Name = this.Name;
            newValue.DisplayType = this.DisplayType;
            newValue.ConditionTestValue = this.ConditionTestValue;
            newValue.ConditionUnmetDisplay = this.ConditionUnmetDisplay;
            newValue.PromptParameters = new List<LeapAskPromptParameter>();
            foreach (var promptParameter in PromptParameters)
            {
                var promptParameterCopy = (LeapAskPromptParameter)promptParameter.Clone();
                newValue.PromptParameters.Add(promptParameterCopy);
            }

            return newValue;
        }
    }

    /// <summary>
    /// This is a placeholder in prompt text. Its flat properties mirror a LeapValue, which is built
    /// on demand by MappingValue.
    /// </summary>
    public class LeapAskPromptParameter : ICloneable
    {
        public string ParameterNameDisplay
        {
            get
            {
                // A ParameterName of Client gives {Client}.
                return "{" + ParameterName + "}";
            }
        }
        public string ParameterName { get; set; }
        public string Value { get; set; }
        public string Mapping { get; set; }
        public string DisplayName { get; set; }
        public MappingType MappingType { get; set; }
        public string FieldId { get; set; }
        public string TableId { get; set; }
        public string FileOrder { get; set; }
        public string Format { get; set; }

        /// <summary>
        /// The cached LeapValue is filled once from the flat properties; changes made to those
        /// properties afterwards do not reach it.
        /// </summary>
        private void SetMappingValue()
        {
            if (_mappingValue == null) _mappingValue = new LeapValue();
            _mappingValue.Value = Value;
            _mappingValue.Mapping = Mapping;
            _mappingValue.MappingType = MappingType;
            _mappingValue.DisplayName = DisplayName;
            _mappingValue.FieldId = FieldId;
            _mappingValue.TableId = TableId;
            _mappingValue.FileOrder = FileOrder;
            _mappingValue.Format = Format;
        }

        /// <summary>
        /// Being private, this cache is not written by XmlSerializer.
        /// </summary>
        private LeapValue _mappingValue { get; set; }

        [XmlIgnore]
        public LeapValue MappingValue
        {
            get
            {
                if (_mappingValue == null) SetMappingValue();
                return _mappingValue;
            }
            // The setter copies each field back onto the flat properties and keeps the given
            // object itself as the cache.
            set
            {
                Value = value.Value;
                Mapping = value.Mapping;
                MappingType = value.MappingType;
                DisplayName = value.DisplayName;
                FieldId = value.FieldId;
                TableId = value.TableId;
                FileOrder = value.FileOrder;
                Format = value.Format;
                _mappingValue = value;
            }
        }

        public object Clone()
        {
            // A memberwise copy shares the cached LeapValue if one exists, so resolving either
            // parameter's MappingValue then affects both.
            var prompt = (LeapAskPromptParameter)this.MemberwiseClone();
            return prompt;
        }
    }
}
