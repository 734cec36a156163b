/*
 * Prism dialog host window that opens centred on the application's main window, taken from the
 * shared context. It meets IDialogWindow by passing each explicitly implemented member to the
 * matching Window member, which lets Prism's dialog service show it, close it, bind it and hook
 * its events. Result is plain storage that the service reads and writes.
 */
using Prism.Services.Dialogs;
using System;
using System.ComponentModel;
using System.Windows;

namespace ElriZa.Robin.AssignToMatter.FolderSelection
{
    public partial class FolderSelectionWindow : Window, IDialogWindow
    {
        public FolderSelectionWindow(IContext context)
        {
            InitializeComponent();
            // The owner set here is only a starting value; Prism can replace it through
            // IDialogWindow.Owner.
            Owner = context.MainWindow;
            WindowStartupLocation = WindowStartupLocation.CenterOwner;
        }

        IDialogResult result;
        public IDialogResult Result
        {
            get => result;
            set => result = value;
        }

        /// <summary>
        /// Explicit implementations keep these members off the window's public surface; Prism
        /// reaches them through the interface.
        /// </summary>
        void IDialogWindow.Close()
        {
            Close();
        }

        Window IDialogWindow.Owner
        {
            get => Owner;
            set => Owner = value;
        }
      
        void IDialogWindow.Show()
        {
            Show();
        }

        bool? IDialogWindow.ShowDialog()
        {
           return ShowDialog();
        }

        object IDialogWindow.DataContext
        {
            get => DataContext;
            set => DataContext = value;
        }

        event RoutedEventHandler IDialogWindow.Loaded
        {
            add => Loaded += value;
            remove => Loaded -= value;
        }

        event EventHandler IDialogWindow.Closed
        {
            add => Closed += value;
            remove => Closed -= value;
        }

        event CancelEventHandler IDialogWindow.Closing
        {
            add => Closing += value;
            remove => Closing -= value;
        }

        Style IDialogWindow.Style
        {
            get => Style;
            set => Style = value;
        }
    }
}
