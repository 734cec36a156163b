/*
 * Caller-supplied message box settings, passed to the window's constructor and copied by
 * AutoMapper onto the context, whose six members it mirrors one for one.
 */
using System;
using System.Windows;

namespace ElriZa.Robin.Common.CustomMessageBox
{
    public class CustomMessageBoxInput : PrismCommon.WindowInputBase, ICustomMessageBoxContext
    {
        public string WindowTitle { get; set; }

        public string Message { get; set; }

        public CustomMessageBoxButton Button { get; set; }

        public MessageBoxImage Icon { get; set; }

        public Action OKMethod { get; set; }

        public Action CancelMethod { get; set; }
    }
}
