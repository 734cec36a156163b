// Standard Framework.
using System.Windows;
using System.Windows.Controls;

namespace ElriZa.Robin.Common
{
	/// <summary>
	/// Interaction logic for TextboxWithPlaceholder.xaml
	/// </summary>
	public partial class TextboxWithPlaceholder : UserControl
	{
		/// <summary>
		/// Called on initialisation to set up the view UX via Xaml.
		/// </summary>
		public TextboxWithPlaceholder()
		{
			// Set up main view Xaml.
			this.InitializeComponent();
		}

		/// <summary>
		/// Defines the text property.
		/// </summary>
		public static readonly DependencyProperty TextProperty =
			DependencyProperty.Register("Text", typeof(string), typeof(TextboxWithPlaceholder));

		/// <summary>
		/// Returns or sets the text content of this control.
		/// </summary>
		public string Text
		{
			// The get and set accessors only call GetValue and SetValue, since bindings and styles
			// write the dependency property directly and bypass this wrapper.
			get { return (string)GetValue(TextProperty); }
			set { SetValue(TextProperty, value); }
		}

		/// <summary>
		/// Defines the PlaceholderText dependency property.
		/// </summary>
		public static readonly DependencyProperty PlaceholderTextProperty =
			DependencyProperty.Register("PlaceholderText", typeof(string), typeof(TextboxWithPlaceholder));

		/// <summary>
		/// Returns or sets the hint text to be shown when the control is empty.
		/// </summary>
		public string PlaceholderText
		{
			// Like the other wrappers here, this passes straight to the dependency property, so
			// all logic belongs in the view or in property metadata.
			get { return (string)GetValue(PlaceholderTextProperty); }
			set { SetValue(PlaceholderTextProperty, value); }
		}

		/// <summary>
		/// Defines the IsReadOnly dependency property.
		/// </summary>
		public static readonly DependencyProperty IsReadOnlyProperty =
			DependencyProperty.Register("IsReadOnly", typeof(bool), typeof(TextboxWithPlaceholder));

		/// <summary>
		/// Returns or sets a value that determines whether the user can edit the content of this control.
		/// </summary>
		public bool IsReadOnly
		{
			get { return (bool)GetValue(IsReadOnlyProperty); }
			set { SetValue(IsReadOnlyProperty, value); }
		}

		/// <summary>
		/// Defines the AcceptsReturn dependency property.
		/// </summary>
		public static readonly DependencyProperty AcceptsReturnProperty =
			DependencyProperty.Register("AcceptsReturn", typeof(bool), typeof(TextboxWithPlaceholder));

		/// <summary>
		/// Gets or sets a value that indicates whether the ENTER key adds a line break.
		/// </summary>
		public bool AcceptsReturn
		{
			get { return (bool)GetValue(AcceptsReturnProperty); }
			set { SetValue(AcceptsReturnProperty, value); }
		}

		/// <summary>
		/// Defines the TextWrapping dependency property.
		/// </summary>
		public static readonly DependencyProperty TextWrappingProperty =
			DependencyProperty.Register("TextWrapping", typeof(TextWrapping), typeof(TextboxWithPlaceholder));

		/// <summary>
		/// Gets or sets how the text wraps.
		/// </summary>
		public TextWrapping TextWrapping
		{
			get { return (TextWrapping)GetValue(TextWrappingProperty); }
			set { SetValue(TextWrappingProperty, value); }
		}

		/// <summary>
		/// Defines the VerticalScrollBarVisibility dependency property.
		/// </summary>
		public static readonly DependencyProperty VerticalScrollBarVisibilityProperty =
			DependencyProperty.Register("VerticalScrollBarVisibility", typeof(ScrollBarVisibility), typeof(TextboxWithPlaceholder));

		/// <summary>
		/// Returns a value that indicates the visibility of the vertical scroll bar.
		/// </summary>
		public ScrollBarVisibility VerticalScrollBarVisibility
		{
			get { return (ScrollBarVisibility)GetValue(VerticalScrollBarVisibilityProperty); }
			set { SetValue(VerticalScrollBarVisibilityProperty, value); }
		}

		/// <summary>
		/// Defines the ContentStyle dependency property.
		/// </summary>
		public static readonly DependencyProperty ContentStyleProperty =
			DependencyProperty.Register("ContentStyle", typeof(Style), typeof(TextboxWithPlaceholder));

		/// <summary>
		/// Manages a specified Style and applies it to an element.
		/// </summary>
		public Style ContentStyle
		{
			get { return (Style)GetValue(ContentStyleProperty); }
			set { SetValue(ContentStyleProperty, value); }
		}
	}
}
