/*
 * Sets up the settings window through a Prism bootstrapper: the constructor loads the settings
 * module, gets the context, mapper and event aggregator from its container, and copies the given
 * input onto the context. When a CloseWindowEvent is published, the window closes with the event's
 * value as its dialog result.
 */
using AutoMapper;
using ElriZa.Robin.PrismCommon;
using Prism.Events;
using Prism.Modularity;
using Prism.Regions;
using System;
using System.Reflection;
using System.Windows;

namespace ElriZa.Robin.Settings
{
	/// <summary>
	/// Interaction logic for SettingsWindow.xaml
	/// </summary>
	public partial class SettingsWindow : PrismBootstrappedWindow
	{
		private readonly IContext _context;
		private readonly SettingsInput _settingsInput;

		public SettingsWindow(SettingsInput settingsInput) : base(typeof(SettingsModule), settingsInput)
		{
			moduleManager.LoadModule<SettingsModule>();
			this._context = bootstrapper.Container.Resolve(typeof(IContext)) as IContext;
			var mapper = bootstrapper.Container.Resolve(typeof(IMapper)) as IMapper;
			var eventAggregator = bootstrapper.Container.Resolve(typeof(IEventAggregator)) as IEventAggregator;
			eventAggregator.GetEvent<CloseWindowEvent>().Subscribe(WindowCloseEvent);
			// Mapping runs before InitializeComponent, so the context already holds the input
			// values when the XAML is built.
			mapper.Map<SettingsInput, IContext>(settingsInput, _context);
			InitializeComponent();
			_settingsInput = settingsInput;
		}

		/// <summary>
		/// Enclose the event method 
		/// </summary>
		/// <param name="result"></param>
		private void WindowCloseEvent(bool result)
		{
			// The value goes back to the caller of ShowDialog.
			this.DialogResult = result;
			this.Close();
		}

        private void aboutButton_Click(object sender, RoutedEventArgs e)
        {
			AboutWindow aboutWindow = new AboutWindow(_settingsInput);
			// With this window as owner, the about box stays above it.
			aboutWindow.Owner = Window.GetWindow(this);
			aboutWindow.ShowDialog();
        }
    }
}
