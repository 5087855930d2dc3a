/*
 * Confirmation window for deleting a lesson, owned by and centered over either the main window or
 * a given window; continuing sets a true dialog result and closes.
 */
using System;
using System.Windows;

namespace ImpressionScribe.Dialogs {
    /// <summary>
    /// Interaction logic for ConfirmLessonDeleteDialog.xaml
    /// </summary>
    public partial class ConfirmLessonDeleteDialog : Window {
        public ConfirmLessonDeleteDialog()
        {
            this.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterOwner;
            this.Owner = Application.Current.MainWindow;
            InitializeComponent();
        }

        public ConfirmLessonDeleteDialog(Window owner)
        {
            this.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterOwner;
            this.Owner = owner;
            InitializeComponent();
        }

        private void OnContinueClick(object sender, RoutedEventArgs e)
        {
            try
            {
                // Setting DialogResult throws if the window was not opened with ShowDialog; the
                // message is then shown and the window still closes.
                DialogResult = true;
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, " Error");
            }
            Close();
        }
    }
}
