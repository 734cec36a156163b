/*
 * Hosts the assign-to-matter dialog on a Prism bootstrapper, copies the caller's input into the
 * shared context and closes itself when a CloseWindowEvent arrives.
 */
using System;
using System.ComponentModel;
using System.Windows;
using ElriZa.Robin.Common;
using ElriZa.Robin.PrismCommon;
using Microsoft.Extensions.Caching.Memory;
using Prism.Ioc;
using Prism.Modularity;
using AutoMapper;
using Prism.Events;
using ElriZa.Robin.Common.Localisation;
using static ElriZa.Robin.AssignToMatter.MatterList.MatterListView;
using System.ComponentModel;

namespace ElriZa.Robin.AssignToMatter;

public partial class AssignToMatterWindow : PrismBootstrappedWindow
{
    private readonly AssignToMatterWindowViewModel viewModel;

    /// <summary>
    /// Order matters here. The module is loaded before its services are resolved. The close
    /// subscription and MainWindow are set up front. The input is mapped onto the context before
    /// InitializeComponent, so the context already holds those values when the view is built, and
    /// the view model is then read from the DataContext.
    /// </summary>
    public AssignToMatterWindow(AssignToMatterInput assignToMatterInputParams) : base(typeof(AssignToMatterModule), assignToMatterInputParams)
    {
        moduleManager.LoadModule<AssignToMatterModule>();
        IContext context = bootstrapper.Container.Resolve(typeof(IContext)) as IContext;
        IEventAggregator eventAggregator = bootstrapper.Container.Resolve(typeof(IEventAggregator)) as IEventAggregator;
        IMapper mapper = bootstrapper.Container.Resolve(typeof(IMapper)) as IMapper;
        eventAggregator.GetEvent<CloseWindowEvent>().Subscribe(WindowClosedEvent);
        context.MainWindow = this;
        mapper.Map(assignToMatterInputParams, context);
        InitializeComponent();
        viewModel = DataContext as AssignToMatterWindowViewModel;
        viewModel.PropertyChanged += onPropertyChanged;
        // A null or empty WindowTitle on the input falls back to the localised save-to-matter
        // title.
        Title = string.IsNullOrEmpty(assignToMatterInputParams.WindowTitle)
            ? LocalisationUtils.GetResource("customMessageBox_SaveToMatter_Title")
            : assignToMatterInputParams.WindowTitle;
    }

    /// <summary>
    /// Reacts only to the attachments panel collapsing. The matter list column then takes a star
    /// width of 80, and the splitter and attachments columns shrink to their content.
    /// </summary>
    private void onPropertyChanged(object sender, PropertyChangedEventArgs e)
    {
        if (e.PropertyName == nameof(viewModel.AttachmentsViewExpanded) && !viewModel.AttachmentsViewExpanded)
        {
            matterListColumn.Width = new GridLength(80, GridUnitType.Star);
            splitterColumn.Width = GridLength.Auto;
            attachmentsColumn.Width = GridLength.Auto;
        }
    }

    /// <summary>
    /// Receives the status published on CloseWindowEvent, sets it as the dialog result and then
    /// closes.
    /// </summary>
    private void WindowClosedEvent(bool status)
    {
        DialogResult = status;
        Close();
    }

    /// <summary>
    /// The down arrow in the search view moves focus into the matter list and selects its first
    /// item.
    /// </summary>
    private void SearchMatterView_DownArrowKey(object sender, RoutedEventArgs e)
    {
        matterList.FocusListViewAndSelectFirstItem();
    }

}
