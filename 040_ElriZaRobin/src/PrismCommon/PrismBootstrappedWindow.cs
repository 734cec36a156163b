/*
 * Base window that gives each derived window its own Prism bootstrapper and container for the
 * module type it is given. The constructor first migrates user settings when a flag requests it.
 * It then runs the bootstrapper, resolves the module manager for subclasses, and applies the
 * background, icon and title from the input. Derived constructors run after all of this, so they
 * can resolve services and load modules straight away.
 */
using ElriZa.Robin.Extensions;
using Prism.Regions;
using Prism.Unity;
using System;
using System.Runtime.ExceptionServices;
using System.Windows;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using ReactiveUI;
using Prism.Ioc;
using Prism.Modularity;
using Prism;


namespace ElriZa.Robin.PrismCommon
{
	public class PrismBootstrappedWindow : Window
	{
		protected Bootstrapper bootstrapper;
		protected IModuleManager moduleManager;
		private readonly Services.Logging.ILogger _logger;

		public PrismBootstrappedWindow(Type moduleType, WindowInputBase windowInputBase)
		{
			_logger = Services.Logging.LoggerFactory.Create<PrismBootstrappedWindow>();
			LoadCurrentSettingsOnUpgrade();
			bootstrapper = new Bootstrapper(moduleType);
			bootstrapper.Run();

			this.moduleManager = bootstrapper.Container.Resolve(typeof(IModuleManager)) as IModuleManager;
			SetWindowMeta(windowInputBase);
		}
		private void LoadCurrentSettingsOnUpgrade()
		{
			try
			{
				// When the flag is true, Upgrade pulls in previously saved settings. Saving the
				// flag as false stops later windows from repeating this. A failure is only logged,
				// so the window still opens.
				if (Properties.Settings.Default.UpdateSettingsFile)
				{
					Properties.Settings.Default.Upgrade();
					Properties.Settings.Default.Reload();
					Properties.Settings.Default.UpdateSettingsFile = false;
					Properties.Settings.Default.Save();
				}
			}
			catch (Exception e)
			{
				_logger.Error(e, null);
			}
		}
		private void SetWindowMeta(WindowInputBase windowInputBase)
		{
			var converter = new BrushConverter();
			this.Background = (Brush)converter.ConvertFrom("#F0F0F0");

			// With no input, the window keeps the WPF defaults for its icon and title.
			if (windowInputBase != null)
			{
				if (windowInputBase.WindowIcon != null)
				{
					this.Icon = windowInputBase.WindowIcon.ToImageSource();
				}
				else
				{
					//Set default Icon
					BitmapImage bmp = new BitmapImage();
					bmp.BeginInit();
					bmp.UriSource = new Uri("pack://application:,,,/ElriZa.Robin;component/Resources/favicon.ico");
					bmp.EndInit();
					this.Icon = bmp;
				}

				// A blank or missing title falls back to a fixed default.
				this.Title = string.IsNullOrWhiteSpace(windowInputBase.WindowTitle) ? "LEAP" : windowInputBase.WindowTitle;
			}
		}

	}

	/// <summary>
	/// Base for window inputs: an optional icon and title that SetWindowMeta applies.
	/// </summary>
	public class WindowInputBase
	{
		public System.Drawing.Icon WindowIcon { get; set; }
		public string WindowTitle { get; set; }
	}
}
