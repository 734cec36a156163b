/*
 * Modal window that starts its own Prism module, copies the caller's input into the resolved
 * context, and closes with the result its view model publishes.
 */
using AutoMapper;
using ElriZa.Robin.PrismCommon;
using Prism.Events;
using System.Windows.Controls;

namespace ElriZa.Robin.DeleteDocument
{
    /// <summary>
    /// Interaction logic for DeleteDocumentWindow.xaml
    /// </summary>
    public partial class DeleteDocumentWindow : PrismBootstrappedWindow
    {
        public DeleteDocumentWindow(DeleteDocumentInput deleteDocumentInput) : base(typeof(DeleteDocumentModule), deleteDocumentInput)
        {
            this.moduleManager.LoadModule(nameof(DeleteDocumentModule));

            var context = bootstrapper.Container.Resolve(typeof(IContext)) as IContext;
            var mapper = bootstrapper.Container.Resolve(typeof(IMapper)) as IMapper;
            var eventAggregator = bootstrapper.Container.Resolve(typeof(IEventAggregator)) as IEventAggregator;

            // Runs before InitializeComponent, so the context already holds the caller's values
            // when the view is built.
            mapper.Map(deleteDocumentInput, context);

            // Subscribing here lets a CloseWindowEvent from the view model reach this window.
            eventAggregator.GetEvent<CloseWindowEvent>().Subscribe(WindowCloseEvent);
            InitializeComponent();
        }

        /// <summary>
        /// DialogResult is true for OK and false for Cancel, so callers check it before reading any
        /// output.
        /// </summary>
        private void WindowCloseEvent(bool status)
        {
            this.DialogResult = status;
            Close();
        }
    }
}
