/*
 * Hosts a multi-page packaging wizard in MainFrame, starting at PackageLessonWizard_1 with the
 * given database and lesson. A page ends the wizard by navigating to the EndWizardSignal string
 * with a bool? in ExtraData. The Navigating handler cancels that navigation, uses the value as
 * DialogResult and closes the window. Closing also assigns the public Success field to
 * DialogResult.
 */
using Impression.DB;
using Impression.Persistence;
using ImpressionScribe.Dialogs.Pages;
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Navigation;

namespace ImpressionScribe.Dialogs
{
    /// <summary>
    /// Interaction logic for PackageLessonWizard.xaml
    /// </summary>
    public partial class PackageLessonWizard : Window
    {
        public static readonly string EndWizardSignal = "END_WIZARD";

        public bool Success = false;

        public PackageLessonWizard(ContentDatabase db, Lesson lesson)
        {
            InitializeComponent();

            WindowStartupLocation = WindowStartupLocation.CenterOwner;
            Owner = Application.Current.MainWindow;

            MainFrame.NavigationService.Navigating += NavigationService_Navigating;

            MainFrame.NavigationService.Navigate(new PackageLessonWizard_1(db, lesson));
        }

        private void NavigationService_Navigating(object sender, NavigatingCancelEventArgs e)
        {
            if (PackageLessonWizard.EndWizardSignal.Equals(e.Content))
            {
                // Cancelling keeps the signal string from being shown as page content in the
                // frame.
                e.Cancel = true;

                try
                {
                    // A non-bool ExtraData becomes null through the as-cast; setting DialogResult
                    // throws if the window was not opened with ShowDialog, hence the try.
                    this.DialogResult = e.ExtraData as bool?;
                }
                catch (Exception ex)
                {
                    System.Windows.MessageBox.Show(ex.Message, " Error");
                }

                this.Close();
            }

        }

        private void OnWindowClosing(object sender, System.ComponentModel.CancelEventArgs e)
        {
            try
            {
                this.DialogResult = Success;
            }
            catch (Exception ex)
            {
                System.Windows.MessageBox.Show(ex.Message, " Error");
            }
        }


    }



}
