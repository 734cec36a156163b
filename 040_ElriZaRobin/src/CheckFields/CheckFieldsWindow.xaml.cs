/*
 * Shows a window that copies the caller's CheckFieldsInput into the container's context, runs the
 * view model's field check once the window has loaded, then closes itself. Closing is guarded by
 * _closingInProgress: a close requested while the check runs is cancelled and passed to the view
 * model's cancel command. Only the path after the check sets the flag that lets Close go through.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Threading;
using System.Windows;
using AutoMapper;
using ElriZa.Robin.PrismCommon;
using Prism.Ioc;
using Prism.Modularity;

namespace ElriZa.Robin.CheckFields
{
    public class CheckFieldsInput
    {
        public ElriZa.Services.TalveRexumentInfo CurrentDocument { get; set; }
        public string Region { get; set; }

        public string CurrencyCode { get; set; }

        public System.Drawing.Bitmap WindowIcon { get; set; }
    }

    public class CheckFieldsOutput
    {
        /// <summary>
        /// Starts as an empty list, so callers get no null when nothing changed.
        /// </summary>
        public List<string> ChangedFields { get; set; } = new List<string>();
    }

    /// <summary>
    /// Interaction logic for CheckFieldsWindow.xaml
    /// </summary>
    public partial class CheckFieldsWindow : PrismBootstrappedWindow
    {
        CheckFieldsWindowViewModel _dataContext;

        bool _closingInProgress; // TRUE == We're closing the window so allow the Close event to work, otherwise cancel Close event

        public CheckFieldsWindow(CheckFieldsInput checkFieldsInput) :
            base(typeof(CheckFieldsWindowModule), null)
        {
            moduleManager.LoadModule<CheckFieldsWindowModule>();

            var context = bootstrapper.Container.Resolve(typeof(IContext)) as IContext;
            var mapper = bootstrapper.Container.Resolve(typeof(IMapper)) as IMapper;

            // Copies the input's properties onto the context resolved just above, before
            // InitializeComponent builds the window.
            mapper.Map<CheckFieldsInput, IContext>(checkFieldsInput, context);

            InitializeComponent();
        }

        private async void Windows_Loaded(object sender, RoutedEventArgs e)
        {
            _dataContext = this.DataContext as CheckFieldsWindowViewModel;

            // The work goes to the thread pool, which posts it back to the UI dispatcher, so the
            // check starts after Loaded has returned.
            ThreadPool.QueueUserWorkItem((_) =>
            {
                this.Dispatcher.BeginInvoke(new Action(async () =>
                {
                    await _dataContext.StartCheckFields();

                    // Closes the window
                    _closingInProgress = true;

                    // The flag is set before Close so Window_Closing lets this close through; the
                    // one-second sleep runs on the UI thread before the window closes.
                    Thread.Sleep(1000);

                    this.Close();
                }));
            });
        }

        private void Window_Closing(object sender, CancelEventArgs e)
        {
            // Any other close, such as one the user starts, is cancelled and handed to the view
            // model's cancel command.
            if (!_closingInProgress)
            {
                e.Cancel = true;
                _dataContext.CancelCommand.Execute();
            }
        }
    }
}
