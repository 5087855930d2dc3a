using System.Windows;

namespace ImpressionScribe.Dialogs
{
	/// <summary>
	/// Interaction logic for ProjectConverter.xaml
	/// </summary>
	public partial class ProjectConverter : Window
	{
		/// <summary>
		/// Window with no code behind beyond its markup.
		/// </summary>
		public ProjectConverter()
		{
			InitializeComponent();
		}
	}
}
