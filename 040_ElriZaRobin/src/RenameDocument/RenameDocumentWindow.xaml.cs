/*
 * Rename dialog window that boots its own Prism module, then fills the shared context from the
 * input and closes when the view model publishes CloseWindowEvent. The constructor order matters:
 * the module is loaded first, then the container is used, and the context is filled before
 * InitializeComponent, because the view model copies the context once when it is created.
 */
using AutoMapper;
using ElriZa.Robin.PrismCommon;
using Prism.Events;
using Prism.Modularity;
using Prism.Mvvm;
using Prism.Regions;
using System;
using System.Windows;
using System.Windows.Controls;

namespace ElriZa.Robin.RenameDocument
{
    public partial class RenameDocumentWindow : PrismBootstrappedWindow
    {
        public RenameDocumentWindow(RenameDocumentInput renameDocInput) : base(typeof(RenameDocumentModule), renameDocInput)
        {
            // The module must be loaded before resolving, since its RegisterTypes provides
            // IContext and IMapper.
            moduleManager.LoadModule<RenameDocumentModule>();

            var context = bootstrapper.Container.Resolve(typeof(IContext)) as IContext;
            var mapper = bootstrapper.Container.Resolve(typeof(IMapper)) as IMapper;

            var eventAggregator = (IEventAggregator)bootstrapper.Container.Resolve(typeof(Prism.Events.IEventAggregator));
            // Subscribing before the view exists ensures the OK or Cancel result always reaches
            // this window.
            eventAggregator.GetEvent<CloseWindowEvent>().Subscribe(WindowCloseEvent);

            // Copies the input's name and description into the context instance the view model
            // will read.
            mapper.Map(renameDocInput, context);

            InitializeComponent();
        }

        private void WindowCloseEvent(bool status)
        {
            // DialogResult can only be set on a window shown with ShowDialog; true means the
            // rename was confirmed.
            this.DialogResult = status;
            Close();
        }

        private void RenameDocumentWindow_Loaded(object sender, RoutedEventArgs e)
        {
            // Focusing the name box on load also triggers its GotFocus handler, so the current
            // name starts fully selected.
            documentName.Focus();
        }

        private void documentName_GotFocus(object sender, RoutedEventArgs e)
        {
            var tb = (TextBox)sender;
            // Deferring SelectAll lets the focus change finish first, so the mouse click that gave
            // focus does not clear the selection.
            tb.Dispatcher.BeginInvoke(new Action(() => { tb.SelectAll(); }));
        }
    }
}
