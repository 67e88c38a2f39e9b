using System.Windows;
using System.Windows.Controls;
namespace OUTPUT___FrequencyVisualizer.Controls
{
	/// <summary>
	/// Provides a select box item (user items control)
	/// </summary>
	public partial class SelectBoxItem : UserControl
	{
		/// <summary>
		/// Creates and initializes a new instance of the SelectBoxItem class
		/// </summary>
		public SelectBoxItem(string title, string strongName)
		{
			// Required to initialize variables
			InitializeComponent();

			this.Title = title;
			StrongName = strongName;
		}

		public static readonly DependencyProperty TitleProperty
    = DependencyProperty.Register("Title", typeof(string), typeof(SelectBoxItem),
        new PropertyMetadata("", new PropertyChangedCallback(OnTitleChanged)));

		/// <summary>
		/// Gets or sets the item title
		/// </summary>
		public string Title
		{
			get { return (string)GetValue(TitleProperty); }
			set { SetValue(TitleProperty, value); }
		}

		private static void OnTitleChanged(
			object sender, DependencyPropertyChangedEventArgs args)
		{
			SelectBoxItem control = (SelectBoxItem)sender;
			control.tblTitle.Text = (string)args.NewValue;

		}

		public static readonly DependencyProperty StrongNameProperty
			= DependencyProperty.Register("StrongName", typeof(string), typeof(SelectBoxItem), 
			new PropertyMetadata(""));

		/// <summary>
		/// Gets or sets the strong name of the item
		/// </summary>
		public string StrongName
		{
			get { return (string)GetValue(StrongNameProperty); }
			set { SetValue(StrongNameProperty, value); }
		}
	}
}
