/*
 * Sizes a combo box to its widest item: it measures the popup's content with unlimited space, then
 * adds the horizontal padding and the width of a vertical scroll bar.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;

namespace ElriZa.Robin.Extensions
{
    public static class ComboBoxExtensionMethods
    {
        public static void SetWidthFromItems(this ComboBox comboBox)
        {
            // Does nothing unless the template has a Popup named PART_Popup whose child is a
            // FrameworkElement.
            if (comboBox.Template.FindName("PART_Popup", comboBox) is Popup popup && popup.Child is FrameworkElement child)
            {
                child.Measure(new Size(double.PositiveInfinity, double.PositiveInfinity));
                var comboBoxPadding = comboBox.Padding.Left + comboBox.Padding.Right;
                comboBox.Width = SystemParameters.VerticalScrollBarWidth + comboBoxPadding + child.DesiredSize.Width;
            }
        }
    }
}
