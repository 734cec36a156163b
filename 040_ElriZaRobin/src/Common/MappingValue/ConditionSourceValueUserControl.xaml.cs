namespace ElriZa.Robin.Common.MappingValue
{
    using ElriZa.Content.Models;
    using ElriZa.Robin.Common.Localisation;
    using System.Windows;
    using System.Windows.Controls;

    /// <summary>
    /// Interaction logic for ConditionSourceValueUserControl.xaml
    /// </summary>
    public partial class ConditionSourceValueUserControl : UserControl
    {
        /// <summary>
        /// DP that holds the information about the condition source mapping.
        /// </summary>
        public static readonly DependencyProperty SelectedMappingProperty = DependencyProperty.Register(nameof(SelectedMapping), typeof(LeapValue), typeof(ConditionSourceValueUserControl));

        /// <summary>
        /// Constructor
        /// </summary>
        public ConditionSourceValueUserControl()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Conditon source mapping information selected by the user.
        /// </summary>
        public LeapValue SelectedMapping
        {
            get { return (LeapValue)GetValue(SelectedMappingProperty); }
            set { SetValue(SelectedMappingProperty, value); }
        }

        /// <summary>
        /// Localised placeholder text for the combobox of source conditions.
        /// </summary>
        public string ConditionSourcePlaceholderResource => LocalisationUtils.GetResource("conditionSourceValueUserControl_ConditionSourcePlaceholder_Label");
    }
}
