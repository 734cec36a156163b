/*
 * Settings for a custom message box: title, message, button set and WPF icon, plus actions for OK
 * and cancel. The possible button sets and results are given as enums.
 */
using System;
using System.Windows;

namespace ElriZa.Robin.Common.CustomMessageBox
{
    public enum CustomMessageBoxButton
    {
        OK,
        OKCancel,
        YesNoCancel,
        YesNo,
        LearnMoreClose
    }

    public enum CustomMessageBoxResult
    {
        None,
        OK,
        Cancel,
        Yes,
        No
    }
    public interface ICustomMessageBoxContext
    {
        string WindowTitle { get; set; }
        string Message { get; set; }
        CustomMessageBoxButton Button { get; set; }
        MessageBoxImage Icon { get; set; }
        Action OKMethod { get; set; }
        Action CancelMethod { get; set; }
    }
}
