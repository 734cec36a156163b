/*
 * Code-behind for the questions panel, built on a control that owns its own Prism container. The
 * constructor loads QuestionsModule so its registrations exist, then fills the shared context from
 * the caller's input. It next copies the context into the mapping input and only then builds the
 * XAML. The handlers open the button's context menu aligned to the button and pass paste actions
 * to the list view model.
 */
using AutoMapper;
using ElriZa.Robin.Common.QuestionsList;
using ElriZa.Robin.Mapping;
using ElriZa.Robin.PrismCommon;
using Prism.Ioc;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace ElriZa.Robin.Questions
{
    public partial class QuestionsUserControl : PrismBootstrappedUserControl
    {
        public QuestionsUserControl(QuestionsUserControlInput questionsUserControlInput) : base(typeof(QuestionsModule))
        {
            // The name matches the ModuleName registered by Bootstrapper; loading it runs
            // QuestionsModule.RegisterTypes and OnInitialized, so the resolves below succeed.
            moduleManager.LoadModule(nameof(QuestionsModule));

            var context = bootstrapper.Container.Resolve(typeof(IContext)) as IContext;

            var mappingInput = bootstrapper.Container.Resolve(typeof(MappingInput)) as Mapping.IContext;

            var mappingUtil = bootstrapper.Container.Resolve(typeof(IMapper)) as IMapper;

            // Copies the caller's values into the singleton context, including CurrentDocument and
            // EventAggregator, which the view model reads in its constructor.
            mappingUtil.Map(questionsUserControlInput, context);

            mappingUtil.Map(context, mappingInput);

            // Runs last, so any view model built for this control sees the filled context.
            InitializeComponent();
        }

        /// <summary>
        /// Opens the button's menu under the button, overriding the default placement.
        /// </summary>
        private void OnContextMenuOpening(object sender, RoutedEventArgs e)
        {
            var button = sender as Button;

            if (button != null)
            {
                ContextMenu cm = button.ContextMenu;

                cm.PlacementTarget = button;
                // MenuDropAlignment false means left-aligned menus; here the menu's right edge is
                // lined up with the button's right edge instead.
                if (!SystemParameters.MenuDropAlignment)
                {
                    // Example: button 40 wide and menu 160 wide gives an offset of -120. Before
                    // the menu has been shown its ActualWidth is 0, so a width stored as a double
                    // in Tag is used instead. If Tag is not a double, no offset is set.
                    if (cm.ActualWidth != 0)
                    {
                        // shift to the left 
                        cm.HorizontalOffset = button.ActualWidth - cm.ActualWidth;
                    }

                    else if (button.Tag is double tag)
                    {
                        // shift using Tag
                        cm.HorizontalOffset = button.ActualWidth - tag;
                    }
                }
                cm.IsOpen = true;
                // Marks the event handled so other handlers on the route do not act on it.
                e.Handled = true;
            }
        }

        private void pasteMenu_Click(object sender, RoutedEventArgs e)
        {
            (DataContext as QuestionsUserControlViewModel).QuestionsListUserControlDataContext.PasteCommand.Execute();
        }

        /// <summary>
        /// The preview event fires on the right-button press, so paste visibility is updated before
        /// a context menu is shown.
        /// </summary>
        private void Grid_PreviewMouseRightButtonDown(object sender, MouseButtonEventArgs e)
        {
            (this.DataContext as QuestionsUserControlViewModel).QuestionsListUserControlDataContext.SetPasteMenuVisibility();
        }
    }
}
