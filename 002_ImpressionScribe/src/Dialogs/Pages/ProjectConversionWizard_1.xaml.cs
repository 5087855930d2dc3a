/*
 * First page of the project conversion wizard. It offers to convert the project's storyboards to
 * template layouts, or to skip conversion. The page can be built from a content database or from a
 * properties collection alone. It passes whichever it has on to the second page, together with the
 * shared queue of converted storyboards and the parent wizard.
 */
using Impression.Persistence;
using System;
using System.Collections.Concurrent;
using System.Windows;
using System.Windows.Controls;
using DB = Impression.DB;

namespace ImpressionScribe.Dialogs.Pages
{
    /// <summary>
    /// Interaction logic for ProjectConversionWizard_1.xaml
    /// </summary>
    public partial class ProjectConversionWizard_1 : Page
    {
        private DB.ContentDatabase _database;
        private PersistedPropertiesCollection _projectProps;
        private ConcurrentQueue<ConvertedStoryboardInfo> _convertedStoryboards;
        private ProjectConversionWizard _parent;

        public ProjectConversionWizard_1(PersistedPropertiesCollection projectProps, ConcurrentQueue<ConvertedStoryboardInfo> convertedStoryboards, ProjectConversionWizard parent)
        {
            InitializeComponent();
            this._projectProps = projectProps;
            this._convertedStoryboards = convertedStoryboards;
            this._parent = parent;

        }

        /// <summary>
        /// Reads the project properties from the database. The other constructor leaves _database
        /// null, which is how OnContinueClick tells the two cases apart.
        /// </summary>
        public ProjectConversionWizard_1(DB.ContentDatabase db, ConcurrentQueue<ConvertedStoryboardInfo> convertedStoryboards, ProjectConversionWizard parent)
        {
            InitializeComponent();
            this._database = db;
            this._projectProps = _database.Course.GetProjectProperties();

            this._convertedStoryboards = convertedStoryboards;
            this._parent = parent;

        }

        // Converts the project to a template project.
        void OnContinueClick(object sender, EventArgs e)
        {
            try
            {
                // Chooses the matching ProjectConversionWizard_2 constructor; only the database
                // one lets that page go on to convert storyboard data.
                if (_database != null)
                {
                    NavigationService.Navigate(new ProjectConversionWizard_2(_database, _convertedStoryboards, _parent));
                }
                else
                {
                    NavigationService.Navigate(new ProjectConversionWizard_2(_projectProps, _convertedStoryboards, _parent));
                }
            }
            catch (Exception ex)
            {
                DatabaseFailure.Report("load the project conversion settings", ex, true);
            }
        }

        // Does not convert the project or the storyboards to template mode, to allow viewing historical projects without updated storyboard layouts.
        void OnContinueNoConversionClick(object sender, EventArgs e)
        {
            // Ends the wizard by navigating to the parent's end signal with true as the extra
            // data, without running any conversion.
            NavigationService.Navigate(ProjectConversionWizard.EndWizardSignal, true);
        }
    }

}
