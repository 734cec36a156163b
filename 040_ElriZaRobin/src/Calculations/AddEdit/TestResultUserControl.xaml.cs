using System.Windows;
using System.Windows.Controls;

namespace ElriZa.Robin.Calculations.AddEdit
{
	/// <summary>
	/// Interaction logic for TestResultUserControl.xaml
	/// </summary>
	public partial class TestResultUserControl : UserControl
	{
		public TestResultUserControl()
		{
			// Builds the visual tree from the XAML.
			InitializeComponent();
		}
	}
}
