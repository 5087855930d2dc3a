/*
 * Hosts a page-based import/export wizard in the ImportExportMain frame, starting at
 * ImportExportSelect with this window passed in. A page ends the wizard by navigating to the
 * EndWizardSignal string with a bool? as ExtraData. The Navigating handler cancels that
 * navigation, sets DialogResult from it and closes the window. Pages can report a replaced lesson
 * through RaiseLessonOverwritten, which raises DataChanged.
 */
using ImpressionScribe.Dialogs.Pages;
using Impression.DB;
using Impression.Editors.DataEditors;
using Impression.Persistence;
using Impression.Components;
using System;
using System.Windows;
using System.Windows.Navigation;

namespace ImpressionScribe.Dialogs
{
    /// <summary>
    /// Interaction logic for ImportExportWizard.xaml
    /// </summary>
    public partial class ImportExportWizard : Window
    {
        #region Consturctors

        public ImportExportWizard()
        {
            InitializeComponent();

            // Setup for window
            WindowStartupLocation = WindowStartupLocation.CenterOwner;
            Owner = Application.Current.MainWindow;

            // Attach method which handles page closing
            ImportExportMain.NavigationService.Navigating += NavigationService_Navigating;

            // Add an import/ export select page as the first page
            ImportExportMain.NavigationService.Navigate(new ImportExportSelect(this));
        }

        #endregion
        #region Public Methods

        internal void RaiseLessonOverwritten(Lesson newLesson, Lesson oldLesson)
        {
            // With no subscribers the event is simply not raised.
            if (DataChanged != null)
                this.DataChanged(this, new DataChangedEventArgs("Lesson", newLesson, oldLesson, DataChangeTypes.Overwrite));
        }

        public event EventHandler<DataChangedEventArgs> DataChanged;


        #endregion

        #region Private Members Variables

        /// <summary>
        /// Sentinel navigation content; navigating to this string closes the wizard instead of
        /// showing a page.
        /// </summary>
        public static readonly string EndWizardSignal = "END_WIZARD";

        #endregion


        #region Public properties
        public bool ShouldReload { get; set; }
        #endregion

        #region Private Methods

        private void NavigationService_Navigating(object sender, NavigatingCancelEventArgs e)
        {
            // String equality with the navigation content, so page objects never match.
            if (ImportExportWizard.EndWizardSignal.Equals(e.Content))
            {
                // Cancelling keeps the frame from trying to display the sentinel string.
                e.Cancel = true;

                try
                {
                    // If ExtraData is not a bool, the cast yields null and DialogResult is left
                    // unset.
                    DialogResult = (e.ExtraData as bool?);
                }
                catch (Exception ex)
                {
                    MessageBox.Show(ex.Message, " Error");
                    // May fail if not shown as dialog
                }

                this.Close();
            }
        }
        #endregion






    }
}
