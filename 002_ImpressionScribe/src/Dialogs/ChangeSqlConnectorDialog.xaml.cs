/*
 * Dialog window that makes the application's main window its owner and centers over it, setting
 * both before its XAML-defined content is loaded.
 */
using System.Windows;

namespace ImpressionScribe.Dialogs {
    /// <summary>
    /// Interaction logic for ChangeSqlConnectorDialog.xaml
    /// </summary>
    public partial class ChangeSqlConnectorDialog : Window {
        public ChangeSqlConnectorDialog()
        {
            this.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterOwner;
            this.Owner = Application.Current.MainWindow;

            InitializeComponent();
        }

        private void Cancel_Click(object sender, RoutedEventArgs e)
        {

        }
    }
}
