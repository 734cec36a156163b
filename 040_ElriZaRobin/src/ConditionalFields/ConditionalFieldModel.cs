/*
 * Wraps a stored conditional field for editing: InitData copies its name, description and
 * condition and builds one ConditionalValueModel per stored value, plus a trailing row tagged
 * "[DEFAULT]" when the default value is non-empty. Edits stay in the wrapper until
 * UpdateSourceConditionalField writes them back and splits the default row out again. The index
 * methods translate between a stored value index, where -1 means the default, and a row position
 * in ConditionalValueModels.
 */
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;

using ElriZa.Content.Models;
using ElriZa.Services.Extensions;

using Prism.Mvvm;

namespace ElriZa.Robin.ConditionalFields
{
    public class ConditionalFieldModel : BindableBase
    {
        private string _color;
        private string _name;
        private string _description;
        private LeapValue _condition;
        private ConditionalValueModel _selectedConditionalValueModel;
        private ObservableCollection<ConditionalValueModel> _conditionalValueModels = new ObservableCollection<ConditionalValueModel>();
        private bool _isEnabled = true;

        public string Type { get; set; } = "ConditionalFieldModel";

        public bool IsExpanded { get; set; } = true;

        public ConditionalFieldModel()
        {
        }

        public ConditionalFieldModel(LeapConditionalField sourceConditionalField)
        {
            InitData(sourceConditionalField);
        }

        /// <summary>
        /// Shared by the constructor and UpdateModel; it rebuilds the existing collection in place,
        /// so bindings to ConditionalValueModels keep working, and each row gets this model as its
        /// parent.
        /// </summary>
        private void InitData(LeapConditionalField sourceConditionalField)
        {
            Source = sourceConditionalField;
            Name = sourceConditionalField.Name;
            Description = sourceConditionalField.Description;
            Condition = sourceConditionalField.Condition;
            _conditionalValueModels.Clear();
            foreach (var conditionalValue in Source.ConditionalValues)
            {
                _conditionalValueModels.Add(new ConditionalValueModel(conditionalValue, this));
            }
            // An empty or null default value produces no default row.
            if (!string.IsNullOrEmpty(Source.DefaultValue))
            {
                var defaultValue = new ConditionalValue { Test = "[DEFAULT]", Value = Source.DefaultValue };
                _conditionalValueModels.Add(new ConditionalValueModel(defaultValue, this));
            }
            UpdateTagColors();
        }

        public LeapConditionalField Source { get; set; }

        public string Color
        {
            get => _color;
            set => SetProperty(ref _color, value);
        }

        public string Name
        {
            get => _name;
            set => SetProperty(ref _name, value);
        }

        public string Description
        {
            get => _description;
            set => SetProperty(ref _description, value);
        }

        /// <summary>
        /// Reads Source rather than the editable Condition, so a changed condition shows here only
        /// after UpdateSourceConditionalField; a null condition gives an empty string.
        /// </summary>
        public string PreviewText
        {
            get
            {
                var previewText = string.Empty;
                if (Source.Condition != null)
                {
                    var mappingType = LeapValueUtil.GetMappingType(Source.Condition);
                    var mappingName = LeapValueUtil.GetMappingName(Source.Condition);
                    previewText = mappingType + " " + mappingName;
                }
                return previewText;
            }
        }

        public ObservableCollection<ConditionalValueModel> ConditionalValueModels
        {
            get => _conditionalValueModels;
            set => SetProperty(ref _conditionalValueModels, value);
        }

        public LeapValue Condition
        {
            get => _condition;
            set => SetProperty(ref _condition, value);
        }

        public ConditionalValueModel SelectedConditionalValueModel
        {
            get => _selectedConditionalValueModel;
            set => SetProperty(ref _selectedConditionalValueModel, value);
        }

        public bool IsEnabled
        {
            get => _isEnabled;
            set => SetProperty(ref _isEnabled, value);
        }

        /// <summary>
        /// Writes the edits back to Source. Rows whose test is "[DEFAULT]" or null are left out of
        /// the stored list, and each kept row's Inverse flag is set from whether its type is
        /// IsNotEqualTo.
        /// </summary>
        public void UpdateSourceConditionalField()
        {
            Source.Name = Name;
            Source.Description = Description;
            Source.Condition = Condition;
            Source.ValueIndex = GetValueIndexFromSelectedConditionalValue();
            Source.ConditionalValues = ConditionalValueModels
                .Where(model => model.Source.Test != "[DEFAULT]" && model.Source.Test != null)
                .Select(model =>
                {
                    model.Source.Inverse = model.ConditionalValueType == ConditionalValueTypes.IsNotEqualTo;
                    return model.Source;
                })
                .ToList();
            // SingleOrDefault leaves DefaultValue null when there is no default row and throws if
            // there is more than one.
            Source.DefaultValue = ConditionalValueModels.SingleOrDefault(model => model.Source.Test == "[DEFAULT]")?.Source.Value;
        }

        private bool HasDefaultValue()
        {
            return !string.IsNullOrEmpty(Source.DefaultValue);
        }

        /// <summary>
        /// Shallow copy: the copy shares Source and the same ConditionalValueModel instances, whose
        /// Parent is not changed, so an edit to a row shows in both models.
        /// </summary>
        public ConditionalFieldModel Copy()
        {
            var copy = new ConditionalFieldModel
            {
                Name = Name,
                Description = Description,
                Condition = Condition,
                ConditionalValueModels = new ObservableCollection<ConditionalValueModel>(),
                Source = Source,
                SelectedConditionalValueModel = SelectedConditionalValueModel
            };
            foreach (var conditionalValueModel in ConditionalValueModels)
            {
                copy.ConditionalValueModels.Add(conditionalValueModel);
            }
            return copy;
        }

        /// <summary>
        /// Rows are visited in descending TagColor order, so rows that already have a positive
        /// colour are recorded in assignedColors before any uncoloured row (0) asks ColorGenerator
        /// for one. For colours 5, 0, 0 the 5 is recorded first, the next row gets GetColor(1, [5])
        /// and the last GetColor(2, [5, that colour]).
        /// </summary>
        public void UpdateTagColors()
        {
            var assignedColors = new List<int>();
            foreach (var conditionalValueModel in ConditionalValueModels.OrderByDescending(x => x.TagColor).ToList())
            {
                if (conditionalValueModel.TagColor == 0)
                {
                    conditionalValueModel.SetTagColor(assignedColors.Count, assignedColors);
                }
                assignedColors.Add(conditionalValueModel.TagColor);
            }
        }

        /// <summary>
        /// Discards the current edits and rebuilds this model from the other model's Source, not
        /// from its unsaved properties.
        /// </summary>
        public void UpdateModel(ConditionalFieldModel other)
        {
            InitData(other.Source);
        }

        /// <summary>
        /// Rows are matched by reference, so only that exact instance stays enabled; passing null
        /// disables every row.
        /// </summary>
        public void DisableAllTestValueExcept(ConditionalValueModel conditionalValue)
        {
            foreach (var conditionalValueModel in ConditionalValueModels)
            {
                conditionalValueModel.IsEnabled = conditionalValueModel == conditionalValue;
            }
        }

        public void EnableAllTestValues()
        {
            foreach (var conditionalValueModel in ConditionalValueModels)
            {
                conditionalValueModel.IsEnabled = true;
            }
        }

        /// <summary>
        /// The default row is added after the stored values, so a stored index is the row's index;
        /// a stored index of -1 maps to the default row, or to the first row when there is none.
        /// </summary>
        public int GetUIValueIndexFromValueIndex()
        {
            // Example: stored values A and B plus a default give three rows, so a stored -1 maps
            // to row 2; without a default it maps to row 0, and an empty list always gives 0.
            if (!ConditionalValueModels.Any())
            {
                return 0;
            }
            var valueIndex = Source.ValueIndex;
            if (valueIndex == -1)
            {
                return HasDefaultValue() ? ConditionalValueModels.Count - 1 : 0;
            }
            return valueIndex;
        }

        /// <summary>
        /// Returns -1 when nothing or the default row is selected, as GetUIValueIndexFromValueIndex
        /// reads it back.
        /// </summary>
        public int GetValueIndexFromSelectedConditionalValue()
        {
            if (SelectedConditionalValueModel == null)
            {
                return -1;
            }
            // A selected row that is not in the collection gives IndexOf's -1.
            var index = ConditionalValueModels.IndexOf(SelectedConditionalValueModel);
            return SelectedConditionalValueModel.Source.Test == "[DEFAULT]" ? -1 : index;
        }
    }
}
