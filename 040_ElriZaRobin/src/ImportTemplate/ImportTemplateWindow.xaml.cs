/*
 * Hosts the template import window. It loads its module, copies the caller's input into the shared
 * context, preselects and scrolls to the current template in the list, and closes with a dialog
 * result when CloseWindowEvent is published.
 */
using ElriZa.Robin.PrismCommon;
using System.Windows;
using AutoMapper;
using ElriZa.Robin.Common.CustomMessageBox;
using Prism.Events;
using Prism.Ioc;
using Prism.Modularity;

namespace ElriZa.Robin.ImportTemplate
{
    /// <summary>
    /// Interaction logic for ImportTemplateWindow.xaml
    /// </summary>
    public partial class ImportTemplateWindow : PrismBootstrappedWindow
    {
        public ImportTemplateWindow(ImportTemplateInput importTemplateInput): base(typeof(ImportTemplateModule), importTemplateInput)
        {
            // The module must be loaded before the container can resolve the context, mapper and
            // event aggregator below.
            moduleManager.LoadModule<ImportTemplateModule>();

            var context = bootstrapper.Container.Resolve(typeof(IContext)) as IContext;
            var mapper = bootstrapper.Container.Resolve(typeof(IMapper)) as IMapper;

            var eventAggregator = bootstrapper.Container.Resolve(typeof(IEventAggregator)) as IEventAggregator;
            eventAggregator.GetEvent<CloseWindowEvent>().Subscribe(WindowCloseEvent);

            mapper.Map(importTemplateInput, context);

            InitializeComponent();

            // DataContext must already be an ImportTemplateWindowViewModel here or this call
            // throws. It returns true only when the context's current template was found among the
            // entries.
            if ((DataContext as ImportTemplateWindowViewModel).SelectCurrentTemplate())
            {
                if (lvContentApps.Items.Count > 0)
                {
                    //Bottom to top algorithm
                    lvContentApps.ScrollIntoView(lvContentApps.Items[lvContentApps.Items.Count - 1]);
                    // UpdateLayout applies the scroll to the last item, so the next ScrollIntoView
                    // moves up from the bottom and leaves the selected item near the top of the
                    // view.
                    lvContentApps.UpdateLayout();
                    lvContentApps.ScrollIntoView(lvContentApps.SelectedItem);
                }
            }
            // Focus goes to the search box whether or not a template was preselected.
            txtSearch.Focus();
        }

        private void WindowCloseEvent(bool success)
        {
            this.DialogResult = success;
            Close();
        }
    }
}
