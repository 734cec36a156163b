/*
 * Plain holder of message box settings and OK/Cancel callbacks; the module maps an input onto it
 * and the view model reads it.
 */
using System;
using System.Windows;

namespace ElriZa.Robin.Common.CustomMessageBox
{
    public class CustomMessageBoxContext : ICustomMessageBoxContext
    {
        public string WindowTitle { get; set; }

        public string Message { get; set; }

        public CustomMessageBoxButton Button { get; set; }

        public MessageBoxImage Icon { get; set; }

        public Action OKMethod { get; set; }

        public Action CancelMethod { get; set; }
    }
}
