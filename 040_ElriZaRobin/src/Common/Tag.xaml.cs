// Standard Framework.
using System.Windows;
using System.Windows.Controls;

namespace ElriZa.Robin.Common
{
	/// <summary>
	/// Handles WPF and code interactions for the Tag view.
	/// </summary>
	public partial class Tag : UserControl
	{
		/// <summary>
		/// Called on initialisation to set up the view UX via Xaml.
		/// </summary>
		public Tag()
		{
			// Set up main view Xaml.
			this.InitializeComponent();
		}
	}
}
