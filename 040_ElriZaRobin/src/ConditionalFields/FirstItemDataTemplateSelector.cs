/*
 * Chooses a DataGrid cell template by row position, giving the first row FirstItem and every other
 * row OtherItem.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

using DataGridRow = System.Windows.Controls.DataGridRow;

namespace ElriZa.Robin.ConditionalFields
{
    public class FirstItemDataTemplateSelector : DataTemplateSelector
    {
        public DataTemplate FirstItem
        {
            get;
            set;
        }

        public DataTemplate OtherItem
        {
            get;
            set;
        }

        public override DataTemplate SelectTemplate(object item, DependencyObject container)
        {
            // Walks up the visual tree from the cell to its DataGridRow; if none is found,
            // OtherItem is used.
            while (container != null && !(container is DataGridRow))
            {
                container = VisualTreeHelper.GetParent(container);
            }
            if (container is DataGridRow row)
            {
                var presenter = ItemsControl.ItemsControlFromItemContainer(container);
                // The row's position comes from the grid's item container generator.
                var index = presenter.ItemContainerGenerator.IndexFromContainer(container);
                return index == 0 ? FirstItem : OtherItem;
            }
            return OtherItem;
        }
    }
}
