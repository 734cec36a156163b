/*
 * Hosts the modify-precedent dialog. The constructor loads the module, copies the caller's input
 * into the container's context and subscribes to the close event, and only then builds the XAML.
 * The view model reads the context in its constructor. The close handler turns the event payload
 * into the dialog result.
 */
using AutoMapper;
using ElriZa.Robin.PrismCommon;
using Prism.Events;
using Prism.Ioc;
using Prism.Modularity;
using System.Windows.Controls;

namespace ElriZa.Robin.ModifyPrecedent
{
    /// <summary>
    /// Interaction logic for ModifyPrecedentWindow.xaml
    /// </summary>
    public partial class ModifyPrecedentWindow : PrismBootstrappedWindow
    {
        #region Constructors
        public ModifyPrecedentWindow(ModifyPrecedentInput modifyPrecedentInput)
              : base(typeof(ModifyPrecedentModule), modifyPrecedentInput)
        {
            moduleManager.LoadModule<ModifyPrecedentModule>();
            var context = bootstrapper.Container.Resolve(typeof(IContext)) as IContext;
            var mapper = bootstrapper.Container.Resolve(typeof(IMapper)) as IMapper;
            var eventAggregator = bootstrapper.Container.Resolve(typeof(IEventAggregator)) as IEventAggregator;
            mapper.Map(modifyPrecedentInput, context);
            eventAggregator.GetEvent<CloseWindowEvent>().Subscribe(WindowCloseEvent);
            InitializeComponent();
        }
        #endregion Constructors

        #region Private Methods
        /// <summary>
        /// Setting DialogResult requires the window to have been opened with ShowDialog; true comes
        /// from OK and false from cancel.
        /// </summary>
        private void WindowCloseEvent(bool status)
        {
            this.DialogResult = status;
            Close();
        }

        #endregion
    }
}
