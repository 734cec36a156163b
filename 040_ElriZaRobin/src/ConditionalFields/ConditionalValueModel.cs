/*
 * Edit model for one branch of a conditional field, pairing a stored ConditionalValue with a
 * ConditionalValueType. The stored Test string encodes the type: the markers "[DEFAULT]",
 * "[EMPTY]" and "[NOTEMPTY]" stand for Else, IsEmpty and IsNotEmpty, and any other text is a
 * Custom comparison or, with Inverse set, an IsNotEqualTo one. Changing the type rewrites Test,
 * and ConditionalFieldModel reads the type back when saving to set Inverse.
 */
using System.Collections.Generic;

using ElriZa.Content.Models;

using Prism.Mvvm;

namespace ElriZa.Robin.ConditionalFields
{
    public class ConditionalValueModel : BindableBase, System.IComparable<ConditionalValueModel>
    {
        public string Type { get; set; } = "ConditionalValueModel";

        /// <summary>
        /// Gives the Test setter a source to write to; Parent stays null.
        /// </summary>
        public ConditionalValueModel()
        {
            _source = new ConditionalValue();
        }

        public ConditionalValueModel(ConditionalValue source, ConditionalFieldModel parent)
        {
            Source = source;
            Parent = parent;

            // Goes through the setter so the cached _test, which IsSpecialTestString checks,
            // matches the source.
            Test = source.Test;
            switch (source.Test)
            {
                case "[DEFAULT]":
                    ConditionalValueType = ConditionalValueTypes.Else;
                    return;
                case "[EMPTY]":
                    ConditionalValueType = ConditionalValueTypes.IsEmpty;
                    return;
                case "[NOTEMPTY]":
                    ConditionalValueType = ConditionalValueTypes.IsNotEmpty;
                    return;
            }
            // Setting the field first makes the setter below see no change, so the stored test
            // text is kept rather than cleared.
            _conditionalValueType = source.Inverse ? ConditionalValueTypes.IsNotEqualTo : ConditionalValueTypes.Custom;
            ConditionalValueType = _conditionalValueType;
        }

        private ConditionalValueTypes _conditionalValueType;

        public ConditionalValueTypes ConditionalValueType
        {
            get => _conditionalValueType;

            set
            {
                var textControlOwningTypes = new List<ConditionalValueTypes> { ConditionalValueTypes.Custom, ConditionalValueTypes.IsNotEqualTo };
                // Switching between Custom and IsNotEqualTo keeps the typed text, since both use
                // the text box; for example Custom "abc" changed to IsNotEqualTo stays "abc".
                var settingToProgrammaticallyDerivedType = textControlOwningTypes.Contains(_conditionalValueType) && textControlOwningTypes.Contains(value);
                if (_conditionalValueType != value)
                {
                    if (SetProperty(ref _conditionalValueType, value) && !settingToProgrammaticallyDerivedType)
                    {
                        // Any other change rewrites Test to the type's marker, or to empty for the
                        // text types; for example IsEmpty changed to Custom turns "[EMPTY]" into
                        // an empty string.
                        var newTestString = _test;
                        switch (value)
                        {
                            case ConditionalValueTypes.Custom:
                                newTestString = string.Empty;
                                break;
                            case ConditionalValueTypes.IsNotEqualTo:
                                newTestString = string.Empty;
                                break;
                            case ConditionalValueTypes.IsEmpty:
                                newTestString = "[EMPTY]";
                                break;
                            case ConditionalValueTypes.IsNotEmpty:
                                newTestString = "[NOTEMPTY]";
                                break;
                            case ConditionalValueTypes.Else:
                                newTestString = "[DEFAULT]";
                                break;
                        }

                        Test = newTestString;
                        _source.Test = newTestString;
                        RaisePropertyChanged(nameof(Test));
                        RaisePropertyChanged(nameof(ShowTestControl));
                    }
                }
            }
        }

        /// <summary>
        /// True for the two types that compare against typed text; the type setter raises its
        /// change.
        /// </summary>
        public bool ShowTestControl
        {
            get
            {
                return _conditionalValueType == ConditionalValueTypes.Custom || _conditionalValueType == ConditionalValueTypes.IsNotEqualTo;
            }
        }

        public ConditionalFieldModel Parent { get; set; }

        private string _test;

        /// <summary>
        /// The getter reads through to Source, while IsSpecialTestString uses _test, which changes
        /// only through this setter; assigning a new Source does not update it.
        /// </summary>
        public string Test
        {
            get => _source?.Test;
            set
            {
                SetProperty(ref _test, value);
                _source.Test = value;
                RaisePropertyChanged(nameof(Test));
            }
        }

        private bool _isEnabled = true;

        public bool IsEnabled
        {
            get => _isEnabled;
            set => SetProperty(ref _isEnabled, value);
        }

        private ConditionalValue _source;

        public ConditionalValue Source
        {
            get => _source;
            set => SetProperty(ref _source, value);
        }

        private int _tagColor;

        public int TagColor
        {
            get => _tagColor;
            set => SetProperty(ref _tagColor, value);
        }

        /// <summary>
        /// Checks the cached test text for the three marker strings.
        /// </summary>
        public bool IsSpecialTestString
        {
            get { return _test == "[DEFAULT]" || _test == "[EMPTY]" || _test == "[NOTEMPTY]";}
        }


        private bool _isEmptyInline;
        public bool IsEmptyInline
        {
            get => _isEmptyInline;
            set => SetProperty(ref _isEmptyInline, value);
        }
        
        private bool _isEmptyBlock;

        public bool IsEmptyBlock
        {
            get => _isEmptyBlock;
            set => SetProperty(ref _isEmptyBlock, value);
        }

        /// <summary>
        /// A null assignedColors is passed on to ColorGenerator unchanged.
        /// </summary>
        public void SetTagColor(int index, List<int> assignedColors = null)
        {
            var color = ColorGenerator.GetColor(index, assignedColors);
            TagColor = color;
        }

        /// <summary>
        /// Orders rows by the enum value of their type; other must not be null.
        /// </summary>
        public int CompareTo(ConditionalValueModel other)
        {
            return ConditionalValueType.CompareTo(other.ConditionalValueType);
        }
    }
}
