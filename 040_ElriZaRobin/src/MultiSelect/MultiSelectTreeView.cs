using System;
using System.Collections;
using System.Windows;
using System.Windows.Input;
using ElriZa.Robin.CustomTreeListView;

namespace ElriZa.Robin.MultiSelect
{
    /// <summary>
    /// A tree list that keeps several rows selected: a click selects one row, Ctrl+click adds the
    /// row to the selection. SelectedItems is handed back as a new list of the bound list's type,
    /// so a two-way binding reaches the view model's setter on every change.
    /// </summary>
    public class MultiSelectTreeView : TreeListViewV2
    {
        public static readonly DependencyProperty SelectedItemsProperty =
            DependencyProperty.Register(nameof(SelectedItems), typeof(IList), typeof(MultiSelectTreeView),
                new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault));

        public IList SelectedItems
        {
            get { return (IList)GetValue(SelectedItemsProperty); }
            set { SetValue(SelectedItemsProperty, value); }
        }

        protected override void OnSelectedItemChanged(RoutedPropertyChangedEventArgs<object> e)
        {
            base.OnSelectedItemChanged(e);

            var current = SelectedItems;
            var selection = current != null ? (IList)Activator.CreateInstance(current.GetType()) : new ArrayList();
            if (Keyboard.Modifiers == ModifierKeys.Control && current != null)
            {
                foreach (var item in current)
                {
                    selection.Add(item);
                }
            }
            if (e.NewValue != null && !selection.Contains(e.NewValue))
            {
                selection.Add(e.NewValue);
            }
            SelectedItems = selection;
        }
    }
}
