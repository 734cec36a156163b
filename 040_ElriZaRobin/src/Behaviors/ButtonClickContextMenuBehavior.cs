/*
 * Lets a UIElement open its own ContextMenu on a left click, through an attached bool property.
 * Setting the property to true subscribes one shared handler: to Click for ButtonBase elements and
 * to MouseLeftButtonUp for other elements. Setting it to false removes that handler. When the
 * handler runs, it binds the menu's DataContext to the element's Tag if the menu has none. It then
 * copies the element's ContextMenuService placement, targets the element and opens the menu.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;

namespace ElriZa.Robin.Behaviors
{
    public class ButtonClickContextMenuBehavior
    {
        /// <summary>
        /// The default is false, so nothing is hooked until true is set. WPF calls the callback
        /// only when the value actually changes, so assigning true again does not add a second
        /// handler.
        /// </summary>
        public static readonly DependencyProperty IsLeftClickEnabledProperty =
            DependencyProperty.RegisterAttached("IsLeftClickEnabled", typeof(bool), typeof(ButtonClickContextMenuBehavior),
                new UIPropertyMetadata(false, OnIsLeftClickEnabledChanged));

        public static bool GetIsLeftClickEnabled(DependencyObject obj)
        {
            return (bool) obj.GetValue(IsLeftClickEnabledProperty);
        }

        public static void SetIsLeftClickEnabled(DependencyObject obj, bool value)
        {
            obj.SetValue(IsLeftClickEnabledProperty, value);
        }

        private static void OnIsLeftClickEnabledChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            if (sender is UIElement _element)
            {
                if (e.NewValue is bool && (bool) e.NewValue)
                {
                    if (_element is ButtonBase)
                        (_element as ButtonBase).Click += OnMouseLeftButtonUp;
                    else
                        _element.MouseLeftButtonUp += OnMouseLeftButtonUp;
                }
                else
                {
                    if (_element is ButtonBase)
                        (_element as ButtonBase).Click -= OnMouseLeftButtonUp;
                    else
                        _element.MouseLeftButtonUp -= OnMouseLeftButtonUp;
                }
            }
        }

        private static void OnMouseLeftButtonUp(object sender, RoutedEventArgs e)
        {
            if (sender is FrameworkElement _frameworkElement)
            {
                // Only a null DataContext is replaced, so a menu that was given its own
                // DataContext keeps it.
                if (_frameworkElement.ContextMenu.DataContext == null)
                {
                    _frameworkElement.ContextMenu.SetBinding(FrameworkElement.DataContextProperty,
                        new System.Windows.Data.Binding
                        {
                            Source = _frameworkElement.Tag
                        });
                }

                _frameworkElement.ContextMenu.Placement = ContextMenuService.GetPlacement(_frameworkElement);
                // The placement and target are set before IsOpen so the menu opens at the clicked
                // element rather than at a default position.
                _frameworkElement.ContextMenu.PlacementTarget = _frameworkElement;
                _frameworkElement.ContextMenu.IsOpen = true;
            }
        }
    }
}
