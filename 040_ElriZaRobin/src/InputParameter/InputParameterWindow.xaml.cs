/*
 * Code-behind for the parameter-editing dialog. It sets the title and icon and passes the input to
 * the view model taken from its DataContext. It closes when the view model calls its CloseAction,
 * copying the view model's DialogResult onto the window first.
 */
using System.Windows;
using ElriZa.Robin.Common.Localisation;

namespace ElriZa.Robin.InputParameter
{
	public partial class InputParameterWindow : Window
	{
		private InputParameterWindowViewModel _viewModel;

		public InputParameterWindow()
		{
			InitializeComponent();
		}

		public InputParameterWindow(InputParameterInput inputParametersInput)
			: this()
		{
			var localisedTitle = LocalisationUtils.GetResource("inputParameterWindow_Title");
			// A null, empty or whitespace WindowTitle falls back to the localised default title.
			Title = string.IsNullOrWhiteSpace(inputParametersInput.WindowTitle) ? localisedTitle : inputParametersInput.WindowTitle;

			SetupViewModel(inputParametersInput);
		}

		private void SetupViewModel(InputParameterInput inputParametersInput)
		{
			_viewModel = DataContext as InputParameterWindowViewModel;

			// If the DataContext is not this view model type, no icon, close action or data is set
			// up.
			if (_viewModel != null)
			{
				Icon = _viewModel.BrandIconSource;
				_viewModel.CloseAction = () => { CloseWithResult(); };
				_viewModel.InitData(inputParametersInput);
			}
		}

		private void CloseWithResult()
		{
			var context = this.DataContext as InputParameterWindowViewModel;

			if (context != null)
			{
				this.DialogResult = context.DialogResult;
			}
			this.Close();
		}

		private void WindowCloseEvent(bool status)
		{
			DialogResult = status;
			Close();
		}

		private void MappingUserControl_SelectedMappingChanged(object sender, RoutedEventArgs e)
		{
			(DataContext as InputParameterWindowViewModel).MappingSelectionChangedCommand.Execute();
		}
	}
}
