/*
 * Code-behind that starts the module's Prism container and copies the pane's input onto the shared
 * context before loading the XAML.
 */
using System.Windows.Controls;

using ElriZa.Robin.Common;
using ElriZa.Robin.PrismCommon;

using Prism.Ioc;
using Prism.Modularity;


namespace ElriZa.Robin.ConditionalFields
{
    /// <summary>
    /// Interaction logic for ConditionalFieldsUserControl.xaml
    /// </summary>
    public partial class ConditionalFieldsUserControl : PrismBootstrappedUserControl
    {
        public ConditionalFieldsUserControl(ConditionalFieldsPaneInput conditionalFieldsPaneInput)
            : base(typeof(ConditionalFieldsModule))
        {
            moduleManager.LoadModule(nameof(ConditionalFieldsModule));
            var context = bootstrapper.Container.Resolve(typeof(IContext)) as IContext;
            var mapper = bootstrapper.Container.Resolve<AutoMapper.IMapper>();
            // Maps into the existing singleton, so everything resolving IContext sees the
            // document, and does so before InitializeComponent builds the view.
            _ = mapper.Map(conditionalFieldsPaneInput, context);

            InitializeComponent();
        }
    }
}
