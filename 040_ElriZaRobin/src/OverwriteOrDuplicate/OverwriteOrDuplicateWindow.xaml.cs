/*
 * Hosts the overwrite-or-duplicate dialog. It loads its module, copies the input onto the shared
 * context, and closes with whatever result the view model publishes on CloseWindowEvent.
 */
using AutoMapper;
using Prism.Events;
using Prism.Modularity;
using System.Windows;
using ElriZa.Robin.PrismCommon;

namespace ElriZa.Robin.OverwriteOrDuplicate
{
    public partial class OverwriteOrDuplicateWindow : PrismBootstrappedWindow
    {
        public OverwriteOrDuplicateWindow(OverwriteOrDuplicateInput input)
            : base(typeof(OverwriteOrDuplicateModule), input)
        {
            moduleManager.LoadModule(nameof(OverwriteOrDuplicateModule));

            // The module is loaded first so that IContext and IMapper are registered. The view
            // model's constructor reads from the context, so the context must be filled before
            // that view model is created.
            var context = bootstrapper.Container.Resolve(typeof(IContext)) as IContext;

            (bootstrapper.Container.Resolve(typeof(IMapper)) as IMapper).Map(input, context);

            (bootstrapper.Container.Resolve(typeof(IEventAggregator)) as IEventAggregator).GetEvent<CloseWindowEvent>().Subscribe(WindowCloseEvent);

            InitializeComponent();
        }

        private void WindowCloseEvent(bool status)
        {
            DialogResult = status;
            Close();
        }
    }
}
