/*
 * A XAML Behaviors trigger action for a Button that clears a DatePicker: when the trigger fires,
 * the DatePicker in ClearTarget loses its selected date and its drop-down closes.
 */
using System.Windows;
using System.Windows.Controls;
using Microsoft.Xaml.Behaviors;

namespace ElriZa.Robin.Behaviors
{
    public class DatePickerClearButtonBehavior : TriggerAction<Button>
    {
        private static readonly DependencyProperty _targetProperty;

        protected override void Invoke(object parameter)
        {
            ClearTarget.SelectedDate = null;
            ClearTarget.IsDropDownOpen = false;
        }

        static DatePickerClearButtonBehavior()
        {
            // Registered under the name ClearTarget with no default value and no change callback,
            // so the target has to be set before the trigger fires.
            _targetProperty = DependencyProperty.
                Register(nameof(ClearTarget), typeof(DatePicker), typeof(DatePickerClearButtonBehavior),
                    new UIPropertyMetadata((PropertyChangedCallback) null));
        }


        #region DependencyProperties 

        public static DependencyProperty TargetProperty
        {
            get { return _targetProperty; }
        }

        public DatePicker ClearTarget
        {
            get { return (DatePicker)GetValue(TargetProperty); }
            set { SetValue(TargetProperty, value); }
        }

        #endregion
    }

}
