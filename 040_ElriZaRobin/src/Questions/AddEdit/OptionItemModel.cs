/*
 * Editable view of one choice option that supports change notification and WPF data-error
 * validation, and converts to and from the content OptionItem model. Only Text is validated: an
 * empty Text yields a localised error message. Typing a Text while Value is still empty copies
 * that text into Value.
 */
using ElriZa.Robin.Common.Localisation;
using Prism.Mvvm;
using System;
using System.ComponentModel;

namespace ElriZa.Robin.Questions.AddEdit
{
    public class OptionItemModel : BindableBase, IDataErrorInfo
    {
        private string _Text;
        private string _Value;
        private bool _IsDefault;

        public OptionItemModel()
        {

        }

        /// <summary>
        /// Copies fields directly, so the Text-to-Value rule and change notifications do not run
        /// for loaded options.
        /// </summary>
        public OptionItemModel(Content.Models.OptionItem optionItem)
        {
            _Text = optionItem.Text;
            _Value = optionItem.Value;
            _IsDefault = optionItem.IsDefault;
        }

        public string Text
        {
            get
            {
                return _Text;
            }
            // Example: on a new option, setting Text to "Yes" first sets Value to "Yes". Later
            // changing Text to "Yes please" leaves Value as "Yes", because Value is no longer
            // empty.
            set
            {
                if (false == String.IsNullOrEmpty(value) && String.IsNullOrEmpty(_Value))//if value is empty set it to the same as the text.
                {
                    // Goes through the Value property, so a change notification for Value is
                    // raised before the one for Text.
                    Value = value;
                }

                this.SetProperty(ref _Text, value);
            }
        }

        public string Value
        {
            get
            {
                return _Value;
            }
            set
            {
                this.SetProperty(ref _Value, value);
            }
        }

        public bool IsDefault
        {
            get
            {
                return _IsDefault;
            }
            set
            {
                this.SetProperty(ref _IsDefault, value);
            }
        }

        public string Error
        {
            // Null means the option as a whole never reports an error; validation is per property
            // through the indexer.
            get { return null; }
        }

        /// <summary>
        /// WPF calls this for each bound property. Only Text returns a message, and only when it is
        /// null or empty; every other name returns null.
        /// </summary>
        public string this[string columnName]
        {
            get
            {
                string msg = null;

                if (columnName == nameof(Text))
                {
                    if (String.IsNullOrEmpty(Text))
                    {
                        msg = LocalisationUtils.GetResource("addEditQuestionWindow_OptionsChoiceTextError_Tooltip");
                    }
                }

                return msg;
            }
        }

        /// <summary>
        /// Builds a new content OptionItem from the current three fields, so later edits here do
        /// not affect it.
        /// </summary>
        public Content.Models.OptionItem ToOptionItem()
        {
            return new Content.Models.OptionItem
            {
                Text = _Text,
                Value = _Value,
                IsDefault = _IsDefault
            };
        }
    }
}
