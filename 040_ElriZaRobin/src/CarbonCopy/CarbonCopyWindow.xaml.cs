/*
 * Hosts the carbon-copy window: the constructor loads CarbonCopyModule, resolves its services,
 * copies the input onto the context, and closes the window when CloseWindowEvent is published.
 */
using Prism.Events;
using ElriZa.Robin.PrismCommon;
using Prism.Ioc;
using System;
using AutoMapper;
using Prism.Modularity;

namespace ElriZa.Robin.CarbonCopy
{
    /// <summary>
    /// Interaction logic for CarbonCopyWindow.xaml
    /// </summary>
    public partial class CarbonCopyWindow : PrismBootstrappedWindow
    {
        public CarbonCopyWindow(CarbonCopyInput carbonCopyInput) : base(typeof(CarbonCopyModule), carbonCopyInput)
        {
            moduleManager.LoadModule<CarbonCopyModule>();

            var context = bootstrapper.Container.Resolve(typeof(IContext)) as IContext;
            var mapper = bootstrapper.Container.Resolve(typeof(IMapper)) as IMapper;
            var eventAggregator = bootstrapper.Container.Resolve(typeof(IEventAggregator)) as IEventAggregator;
            
            // Maps into the resolved context instance before InitializeComponent, so the XAML
            // loads with the input already in place.
            mapper.Map(carbonCopyInput, context);
            eventAggregator.GetEvent<CloseWindowEvent>().Subscribe(WindowCloseEvent);
            InitializeComponent();
        }

        private void WindowCloseEvent(bool status)
        {
            // Passes the event's status back as the window's dialog result.
            this.DialogResult = status;
            this.Close();
        }
    }
}
