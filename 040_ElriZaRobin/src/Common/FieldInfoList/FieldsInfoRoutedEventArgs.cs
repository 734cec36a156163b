/*
 * Carries the property or field node a field list event concerns; each raise sets one of them.
 */
using System.Windows;

namespace ElriZa.Robin.Common.FieldInfoList
{
    public class FieldsInfoRoutedEventArgs : RoutedEventArgs
    {
        public FieldsInfoRoutedEventArgs(RoutedEvent routedEvent)
            : base(routedEvent)
        {
        }

        public FieldPropertyTreeNode SelectedFieldProperty { get; set; }

        public FieldInfoTreeNode SelectedFieldInfo { get; set; }
    }
}
