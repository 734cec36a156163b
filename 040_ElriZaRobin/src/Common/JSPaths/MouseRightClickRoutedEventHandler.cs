/*
 * Declares a two-value item kind, Field or Column, and the handler signature for right-click
 * routed events.
 */
namespace ElriZa.Robin.Common.JSPaths
{
    using System.Windows;
    using System.Windows.Controls;

    public enum FieldItemType
    {
        Field,
        Column
    }

    public delegate void MouseRightClickRoutedEventHandler(object sender, MouseRightClickRoutedEventArgs e);
}
