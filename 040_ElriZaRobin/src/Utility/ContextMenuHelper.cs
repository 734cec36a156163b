using System.Windows;

namespace ElriZa.Robin.Utility
{
    public static class ContextMenuHelper
    {
        /// <summary>
        /// Returns the ContextMenu's horizontal offset from the mouse so the menu stays inside the
        /// parent's right edge minus indent.
        /// </summary>
        public static double ComputeHorizontalOffset(double mouseXCoordinate, double contextMenuActualWidth , double parentControlWidth, double indent)
        {
            //Indent the parent so the ContextMenu doesn't stick to the side of the control
            var parentRightEdge = parentControlWidth - indent;
            
            // True means menus open to the left of the cursor, which is why the menu width is
            // added to the offset below.
            var windowDropAlignment = SystemParameters.MenuDropAlignment;
            //Check if the ContextMenu will breach the right edge of the parent
            var isBreachingRight = mouseXCoordinate + contextMenuActualWidth > parentRightEdge;

            //If the context menu's width wasn't calculated yet, assume that the windowDropAlignment is false, and get its actual width
            if (contextMenuActualWidth == 0 && windowDropAlignment)
            {
                // This fallback comes after isBreachingRight, so the breach test still uses the
                // zero width.
                contextMenuActualWidth = 225;
            }

            double offset;

            if (isBreachingRight)
            {
                //Offset the ContextMenu so that it opens at the left of the parent control's right edge + margin 
                var breach = (int)(mouseXCoordinate + contextMenuActualWidth - parentRightEdge);
                offset = windowDropAlignment ? contextMenuActualWidth - breach : -breach;
            }
            else
            {
                //Offset = width of the user's dropalignement setting
                offset = windowDropAlignment ? contextMenuActualWidth : 0;

                //If the windowDropingAlignement is set to left, show the ContextMenu below the mouse (default behavior)
            }

            return offset;
        }

    }
}
