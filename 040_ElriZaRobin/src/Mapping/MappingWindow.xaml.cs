/*
 * Dialog window for choosing a data source mapping. Its constructor loads MappingModule and
 * resolves a context, an input contract, a mapper and an event aggregator from the bootstrapper's
 * container. It then copies the caller's MappingInput through the context into the input contract.
 * A CloseWindowEvent carries the dialog result and closes the window.
 */
using ElriZa.Robin.Common.Mapping;
using ElriZa.Robin.PrismCommon;
using AutoMapper;
using Prism.Events;
using Prism.Ioc;
using Prism.Modularity;
using System.Windows;

namespace ElriZa.Robin.Mapping
{
    public partial class MappingWindow : PrismBootstrappedWindow
    {
        public MappingWindow(MappingInput mappingInput) : base(typeof(MappingModule), mappingInput)
        {
            moduleManager.LoadModule<MappingModule>();

            IContext context = this.bootstrapper.Container.Resolve(typeof(IContext)) as IContext;
            ElriZa.Robin.Common.Mapping.IMappingInputContract inputContract = this.bootstrapper.Container.Resolve(typeof(ElriZa.Robin.Common.Mapping.IMappingInputContract)) as ElriZa.Robin.Common.Mapping.IMappingInputContract;
            IMapper mapper = this.bootstrapper.Container.Resolve(typeof(IMapper)) as IMapper;
            IEventAggregator eventAggregator = this.bootstrapper.Container.Resolve(typeof(IEventAggregator)) as IEventAggregator;
            eventAggregator.GetEvent<CloseWindowEvent>().Subscribe(CloseWindow);
            // Order matters: the second map reads the context values the first one just wrote from
            // mappingInput.
            mapper.Map(mappingInput, context);
            mapper.Map(context, inputContract);
            // A null or empty title from the caller falls back to "Select Data Source".
            this.Title = string.IsNullOrEmpty(mappingInput.WindowTitle) ? "Select Data Source" : mappingInput.WindowTitle;
            InitializeComponent();
        }

        private void CloseWindow(bool? result)
        {
            // A result already set is kept; only the first one sticks.
            if (!this.DialogResult.HasValue)
            {
                this.DialogResult = result;
            }
            this.Close();
        }
    }
}
