/*
 * Wraps a prompt parameter so its name and mapping value can be bound with change notification.
 * Setters write straight into the wrapped object, and ToLeapAskPromptParameter returns that same
 * object, so the edits are already present in it. Changing the mapping value also notifies
 * ParameterNameDisplay, so bindings re-read the display text.
 */
using ElriZa.Content.Models;
using System.ComponentModel;
using System.Runtime.CompilerServices;

namespace ElriZa.Robin.Questions.AddEdit
{
    public class PromptParameterFacade : INotifyPropertyChanged
    {
        LeapAskPromptParameter _param;
        public PromptParameterFacade(LeapAskPromptParameter leapAskPromptParameter)
        {
            _param = leapAskPromptParameter;
        }

        public string ParameterName
        {
            get
            {
                return _param.ParameterName;
            }
            set
            {
                _param.ParameterName = value;
                // CallerMemberName fills in "ParameterName" here.
                NotifyPropertyChanged();
            }
        }

        public string ParameterNameDisplay
        {
            get
            {
                return _param.ParameterNameDisplay;
            }
        }

        public LeapValue MappingValue
        {
            get
            {
                return _param.MappingValue;
            }
            set
            {
                _param.MappingValue = value;
                // The display name is read from the wrapped object, so it is re-announced whenever
                // the mapping value changes.
                NotifyPropertyChanged(nameof(ParameterNameDisplay));
                NotifyPropertyChanged(nameof(MappingValue));
            }
        }

        public event PropertyChangedEventHandler PropertyChanged;
        private void NotifyPropertyChanged([CallerMemberName] string propertyName = "")
        {
            // Skips raising when nobody is subscribed.
            if (PropertyChanged != null)
            {
                PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
            }
        }

        public LeapAskPromptParameter ToLeapAskPromptParameter()
        {
            // Returns the wrapped instance itself, not a copy.
            return _param;
        }
    }
}
