/*
 * Button trigger action that sets the bound DatePicker to today's date and closes its drop-down.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using Microsoft.Xaml.Behaviors;

namespace ElriZa.Robin.Behaviors
{
    public class DatePickerTodayButtonBehavior : TriggerAction<Button>
    {
        /// <summary>
        /// Registered under the name "TodayTarget", so XAML sets it as TodayTarget while code
        /// reaches it through TargetProperty.
        /// </summary>
        private static readonly DependencyProperty _targetProperty;

        /// <summary>
        /// TodayTarget must be set before the button fires; DateTime.Today gives the local date at
        /// midnight.
        /// </summary>
        protected override void Invoke(object parameter)
        {
            TodayTarget.SelectedDate = DateTime.Today;
            TodayTarget.IsDropDownOpen = false;
        }

        static DatePickerTodayButtonBehavior()
        {
            _targetProperty =
                DependencyProperty.Register(
                    "TodayTarget",
                    typeof(DatePicker),
                    typeof(DatePickerTodayButtonBehavior),
                    new UIPropertyMetadata(null));
        }

        public static DependencyProperty TargetProperty
        {
            get
            {
                return _targetProperty;
            }
        }
        public DatePicker TodayTarget
        {
            get
            {
                return (DatePicker)GetValue(TargetProperty);
            }
            set
            {
                SetValue(TargetProperty, value);
            }
        }
    }
}
