/*
 * Drives the last step of the lesson import wizard. It shows a preview of what the import will do
 * and, on request, applies the ImportSettings gathered earlier to the current lesson and saves it.
 * The constructor builds the preview list and sets the ready status. The Import button then runs
 * ImportLesson, which takes one of three paths: insert into the current lesson, overwrite it, or
 * replace it as a template. ImportLesson normalizes maps where needed, saves through the settings'
 * database and tells the wizard about the change. Bound properties raise PropertyChanged so the
 * page's bindings follow the status and completion.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using Impression.Persistence;
using Impression.Components;
using DB = Impression.DB;

using System.Collections.ObjectModel;
using System.ComponentModel;

namespace ImpressionScribe.Dialogs.Pages
{
    /// <summary>
    /// Interaction logic for ImportLessonWizard3.xaml
    /// </summary>
    public partial class ImportLessonWizard3 : Page, INotifyPropertyChanged
    {

        #region Fields

        protected LessonMapCollection _lmc;
        protected StoryboardCollection _sc;
        protected bool _isComplete;
        /// <summary>
        /// Supplied by the caller. Every step of the import reads its choices from here, and
        /// ImportLesson writes the result back into its CurrentLesson, which is what gets saved.
        /// </summary>
        protected ImportSettings _importSettings;

        protected List<string> _importActionsList = new List<string>();
        protected string _importStatus = string.Empty;
        /// <summary>
        /// An ObservableCollection, so each Add in ImportLesson shows up in bound views without the
        /// collection being replaced.
        /// </summary>
        protected ObservableCollection<string> _currentImportAction = new();

        protected readonly string STATUS_READY = "Ready to import";
        protected readonly string STATUS_COMPLETE = " Import complete";
        protected readonly string STATUS_FAILED = " Import failed";

        #endregion

        #region Constructor

        public ImportLessonWizard3(ImportSettings importSettings)
        {
            InitializeComponent();

            // Bindings in the XAML resolve against this page's own properties.
            DataContext = this;
            _importSettings = importSettings;
            // Computed once, from the settings as they stand at construction; later changes to the
            // settings do not refresh the preview.
            ImportActionsList = GetImportActionsList(importSettings);
            ImportStatus = STATUS_READY;

        }

        #endregion

        #region Properties
        public string ImportPath
        {
            get
            {
                // Returns an empty string rather than null when no settings are present, so a
                // bound text field shows nothing.
                if (_importSettings != null)
                {
                    return _importSettings.LessonPath;
                }
                return "";
            }
        }
        public string TargetLessonTitle
        {
            get
            {
                if (_importSettings.CurrentLesson != null)
                    return _importSettings.CurrentLesson.Title;
                return "";
            }
        }

        public List<string> ImportActionsList
        {
            get { return _importActionsList; }
            set { _importActionsList = value; NotifyPropertyChanged("ImportActionsList"); }
        }
        public string ImportStatus
        {
            get { return _importStatus; }
            set { _importStatus = value; NotifyPropertyChanged("ImportStatus"); }
        }
        public ObservableCollection<string> CurrentImportAction
        {
            get { return _currentImportAction; }
            set { _currentImportAction = value; NotifyPropertyChanged("CurrentImportAction"); }
        }
        public bool IsComplete
        {
            get { return _isComplete; }
            set { _isComplete = value; NotifyPropertyChanged("IsComplete"); }
        }
        #endregion




        #region Events

        #region INotifyPropertyChanged Events
        public event PropertyChangedEventHandler? PropertyChanged;
        protected void NotifyPropertyChanged(string info)
        {
            if (PropertyChanged != null)
            {
                PropertyChanged(this, new PropertyChangedEventArgs(info));
            }
        }
        #endregion

        #endregion

        #region Button Events
        private void OnBackClick(object sender, RoutedEventArgs e)
        {
            // GoBack throws when there is no back entry, so it is called only when history exists.
            if(NavigationService.CanGoBack)
                NavigationService.GoBack();
        }
        /// <summary>
        /// Handles the click event for the Close button in the WPF wizard page.
        /// </summary>
        /// <param name="sender">The button that raised the event.</param>
        /// <param name="e">Event data for the click event.</param>
        private void OnCloseClick(object sender, RoutedEventArgs e)
        {
            var window = Window.GetWindow(this);
            window.Close();
        }
        private void OnImportClick(object sender, RoutedEventArgs e)
        {
            try
            {
                // Save failures are caught inside ImportLesson and reported there. Exceptions
                // thrown before the save, such as while cloning or rearranging maps, reach the
                // handler below instead.
                ImportLesson();
            }
            catch (Exception ex)
            {
                DatabaseFailure.Report("import the lesson", ex, true);
            }
        }
        #endregion

        #region Public Methods
        #endregion


        #region Protected Methods

        /// <summary>
        /// Builds the imported lesson from the settings, merges or replaces the current lesson
        /// according to ImportMethod, then saves. The backup is cloned before anything changes, so
        /// the wizard event at the end can receive both the state before the import and the state
        /// after it. If the user declines the overwrite warning, the method returns with nothing
        /// changed and the status left at ready.
        /// </summary>
        private void ImportLesson()
        {
            Lesson backupLesson = (Lesson)_importSettings.CurrentLesson.Clone();

            Lesson newLesson = (Lesson)_importSettings.ImportLesson.Clone();
            // When the user picked specific maps, only those replace the clone's maps; otherwise
            // all of the imported lesson's maps are kept.
            if (_importSettings.SelectedMaps != null)
            {
                newLesson.Maps = _importSettings.SelectedMaps;
            }
            // Runs after the map substitution, so storyboards referenced only by unselected maps
            // are dropped from the import.
            newLesson.Storyboards = MappedStoryboards(newLesson);

            // Captured before CurrentLesson is replaced, so IdentifyAndNormalizeLesson can put the
            // target lesson's title and IDs back onto the imported content.
            string currentLessonTitle = _importSettings.CurrentLesson.Title;
            string currentLessonId = _importSettings.CurrentLesson.LessonID;
            string currentLessonIdentifier = _importSettings.CurrentLesson.Identifier;

            switch (_importSettings.ImportMethod)
            {
                case ImportMethods.Insert:
                    // Check if we need to add a milestone here...
                    if (_importSettings.CreateMilestone)
                    {
                        // The milestone is taken from the lesson before any import change is
                        // applied to it.
                        CurrentImportAction.Add("Creating milestone");
                        CreateLessonMilestone(_importSettings.CurrentLesson);
                    }

                    CurrentImportAction.Add("Importing lesson");

                    _importSettings.CurrentLesson = (Lesson)_importSettings.CurrentLesson.Clone();

                    // Make a duplicate of the lesson.
                    newLesson = newLesson.Duplicate();
                    // Only the imported lesson's DefaultMap is inserted below, so content in its
                    // other maps is first folded into it as containers. Identifiers come from the
                    // target lesson's ID, since that is the lesson the storyboards will join.
                    newLesson = CombineMaps(newLesson, currentLessonId);

                    switch (_importSettings.ImportLocation)
                    {

                        case ImportLocations.Beginning: // Insert the imported lesson at the start of current lesson
                            // Places the imported default map before the first storyboard of the
                            // current default map.
                            _importSettings.CurrentLesson.Maps.DefaultMap.InsertBefore(
                                _importSettings.CurrentLesson.Maps.DefaultMap.FirstStoryboard(_importSettings.CurrentLesson.Storyboards), newLesson.Maps.DefaultMap);

                            break;

                        case ImportLocations.End: // Insert the imported lesson at the end of the current lesson
                            _importSettings.CurrentLesson.Maps.DefaultMap.Append(newLesson.Maps.DefaultMap);
                            break;

                        case ImportLocations.Container: // Inserts a container into the start of the main container
                            // A fixed en-US culture keeps the timestamp format in the container
                            // title the same whatever the machine's locale.
                            CultureInfo provider = new CultureInfo("en-US");
                            Storyboard containerStoryboard = new Storyboard();
                            containerStoryboard.Title = "Import - " + DateTime.Now.ToString(provider);
                            containerStoryboard.SBType = "container";
                            containerStoryboard.Identifier = new IdentifierGenerator(currentLessonId, _importSettings.Database).GetNextIdentifier(containerStoryboard.SBID);

                            // The container is inserted and registered in Storyboards first; the
                            // imported map then becomes its children, so the whole import sits
                            // under this one entry.
                            _importSettings.CurrentLesson.Maps.DefaultMap.InsertBefore(_importSettings.CurrentLesson.Maps.DefaultMap.FirstStoryboard(_importSettings.CurrentLesson.Storyboards), containerStoryboard);
                            _importSettings.CurrentLesson.Storyboards.Add(containerStoryboard);

                            _importSettings.CurrentLesson.Maps.DefaultMap.AppendChild(containerStoryboard, newLesson.Maps.DefaultMap);
                            break;
                    }

                    // The maps above only hold placement. The storyboard objects, including any
                    // containers CombineMaps created, are added to the current lesson's collection
                    // here.
                    foreach (Storyboard sb in newLesson.Storyboards)
                    {
                        _importSettings.CurrentLesson.Storyboards.Add(sb);
                    }
                    break;

                case ImportMethods.Overwrite:
                    // Count the number of storyboards we'll be deleting...
                    int storyboardCount = 0;
                    // Sums Length over every map. With a total of zero the lesson has nothing to
                    // lose, and the confirmation is skipped.
                    foreach (LessonMap lessonMap in _importSettings.CurrentLesson.Maps)
                    {
                        storyboardCount += lessonMap.Length;
                    }

                    // Check if we have anything to overwrite, and confirm with the user if necessary...
                    if (storyboardCount > 0)
                    {
                        if (MessageBox.Show(string.Format("The current lesson contains {0} storyboards." + "\n\nThese storyboards will be ERASED and overwritten with the imported data.  Are you sure you want to proceed?", storyboardCount), "Import Warning", MessageBoxButton.YesNo, MessageBoxImage.Exclamation) == MessageBoxResult.No)
                        {
                            // Declining leaves the lesson untouched: no milestone has been created
                            // yet and nothing has been saved.
                            return;
                        }
                    }

                    // Check if we need to add a milestone here...
                    if (_importSettings.CreateMilestone)
                    {
                        CurrentImportAction.Add("Creating milestone");
                        CreateLessonMilestone(_importSettings.CurrentLesson);
                    }

                    CurrentImportAction.Add("Importing lesson");


                    // Prepare the render whether we're including the SBIDs of the imported lesson or not
                    var includeIDs = _importSettings.GenerateSBIDs;

                    // Storyboard IDs are globally unique within a project (counter is project-wide), so the
                    // imported storyboards must not carry IDs already in use. A copy or update of this lesson
                    // reuses the same IDs anywhere, so matching LessonID means they can be kept.
                    if (!includeIDs && !string.Equals(newLesson.LessonID, currentLessonId, StringComparison.OrdinalIgnoreCase))
                    {
                        MessageBox.Show("Storyboard IDs can be kept only when the imported lesson is a copy of this lesson. The imported storyboards get new IDs, because storyboard IDs must be unique in the project.", "Import", MessageBoxButton.OK, MessageBoxImage.Information);
                        // Forcing this on sends the import down the Duplicate path instead of
                        // Clone.
                        includeIDs = true;
                    }

                    if (includeIDs)
                    {
                        _importSettings.CurrentLesson = newLesson.Duplicate();
                    }
                    else
                    {
                        // Duplicates the design of the lesson, but not the SBIDs
                        _importSettings.CurrentLesson = (Lesson)newLesson.Clone();
                    }

                    // Restores the target lesson's title, LessonID and Identifier, and turns maps
                    // not named in the project settings into containers.
                    IdentifyAndNormalizeLesson(currentLessonTitle, currentLessonId, currentLessonIdentifier);

                    if (_importSettings.GenerateIdentifiers)
                    {
                        // One generator serves the whole lesson, so identifiers are handed out in
                        // sequence, map by map, in each map's storyboard order.
                        IdentifierGenerator identifierGenerator = new IdentifierGenerator(_importSettings.CurrentLesson, _importSettings.Database);
                        foreach (LessonMap lessonMap in _importSettings.CurrentLesson.Maps)
                        {
                            Storyboard[] storyboards = lessonMap.ToArray(_importSettings.CurrentLesson.Storyboards);

                            if (storyboards != null)
                            {

                                foreach (Storyboard sb in storyboards)
                                {
                                    sb.Identifier = identifierGenerator.GetNextIdentifier(sb.SBID);
                                }
                            }
                        }
                    }



                    break;



                case ImportMethods.Template:
                    // Check if we need to add a milestone here...
                    if (_importSettings.CreateMilestone)
                    {
                        CurrentImportAction.Add("Creating milestone");
                        CreateLessonMilestone(_importSettings.CurrentLesson);
                    }

                    CurrentImportAction.Add("Importing lesson");
                    // The template path always takes the Duplicate route and never asks for
                    // confirmation, whatever the current lesson holds.
                    _importSettings.CurrentLesson = newLesson.Duplicate();

                    IdentifyAndNormalizeLesson(currentLessonTitle, currentLessonId, currentLessonIdentifier);

                    break;

            }


            // Snapshot of the imported result taken before saving; it is passed with the
            // pre-import backup to RaiseLessonOverwritten.
            Lesson curBackupLesson = (Lesson)_importSettings.CurrentLesson.Clone();
            try
            {
                _importSettings.Database.Lessons.SaveData(_importSettings.CurrentLesson, true);

                // The shared state and the wizard learn of the new lesson only after the save
                // succeeds.
                StateData.Lesson = _importSettings.CurrentLesson;
                _importSettings.importExportWizard.RaiseLessonOverwritten(curBackupLesson, backupLesson);

                IsComplete = true;
                ImportStatus = STATUS_COMPLETE;
            }
            catch (Exception persistanceException)
            {
                MessageBox.Show(string.Format("Could not save lesson to database.\n\nError: {0}", persistanceException.Message), "Lesson Save Error", MessageBoxButton.OK, MessageBoxImage.Error);
                // On a failed save the wizard is told not to reload, and IsComplete is set to
                // false so the page does not show completion.
                _importSettings.importExportWizard.ShouldReload = false;
                IsComplete = false;
                ImportStatus = STATUS_FAILED;
            }
        }

        /// <summary>
        /// Folds every non-default map that has storyboards into the default map. Each such map
        /// becomes a container storyboard titled with the map's name, appended to the default map
        /// and registered in the lesson, with the map's content as its children. Empty maps are
        /// skipped, and the non-default maps themselves stay in the collection. Example: maps
        /// Default, Review (3 storyboards) and Extra (0) give one new container "Review" holding
        /// three storyboards. Returns the same lesson object it was given.
        /// </summary>
        private Lesson CombineMaps(Lesson lesson, string targetLessonID)
        {
            LessonMapCollection collection = lesson.Maps;
            LessonMap defaultMap = collection.DefaultMap;
            for (int num = 0; num < collection.Length; num++)
            {
                if (collection[num] != defaultMap)
                {
                    LessonMap lessonMap = collection[num];
                    if (lessonMap.Length != 0)
                    {
                        Storyboard storyboard = new Storyboard();
                        storyboard.Title = lessonMap.Name;
                        storyboard.SBType = "container";
                        storyboard.Identifier = new IdentifierGenerator(targetLessonID, _importSettings.Database).GetNextIdentifier(storyboard.SBID);

                        lesson.Maps.DefaultMap.Append(storyboard);
                        lesson.Storyboards.Add(storyboard);

                        lesson.Maps.DefaultMap.AppendChild(storyboard, lessonMap);
                    }
                }
            }
            return lesson;
        }

        // Reduces the storyboard library to the storyboards the imported selection maps actually reference.
        private static StoryboardCollection MappedStoryboards(Lesson lesson)
        {
            // Case-insensitive, so an SBID in a map matches a storyboard whose SBID differs only
            // in letter case.
            var mappedIds = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            foreach (LessonMap lessonMap in lesson.Maps)
            {
                // A null result is skipped rather than unioned.
                string[] ids = lessonMap.ToArray();
                if (ids != null)
                {
                    mappedIds.UnionWith(ids);
                }
            }

            // Example: maps listing A and B, with a library of A, B and C, return a collection of
            // A and B only.
            var mapped = new StoryboardCollection();
            foreach (Storyboard storyboard in lesson.Storyboards)
            {
                if (mappedIds.Contains(storyboard.SBID))
                {
                    mapped.Add(storyboard);
                }
            }
            return mapped;
        }

        private void CreateLessonMilestone(Lesson lesson)
        {
            // Without a database no milestone is written, and the import carries on without one.
            if (_importSettings.Database == null)
                return;

            _importSettings.Database.Milestones.Add(lesson, lesson.Title + " Milestone");
        }

        /// <summary>
        /// Builds the preview lines shown before importing: an optional milestone line, an optional
        /// identifier line for overwrites, then one line describing the main action with a
        /// storyboard count. The count sums Length over the selected maps, or over all of the
        /// imported lesson's maps when none were selected. Example: Insert at End with selected
        /// maps of 3 and 2 storyboards gives "Insert 5 storyboards into the end of the lesson".
        /// </summary>
        private List<string> GetImportActionsList(ImportSettings importSettings)
        {
            List<string> actionsList = new List<string>();
            string actionMessage = string.Empty;

            if (importSettings.CreateMilestone)
                actionsList.Add("Create milestone");

            var selected = importSettings.SelectedMaps ?? importSettings.ImportLesson.Maps;
            int storyboardCount = 0;
            foreach (LessonMap lessonMap in selected)
            {
                storyboardCount += lessonMap.Length;
            }

            switch (importSettings.ImportMethod)
            {
                case ImportMethods.Insert:
                    string location = string.Empty;
                    // An ImportLocation not listed here leaves location empty, so the message ends
                    // with "into ".
                    switch (importSettings.ImportLocation)
                    {
                        case ImportLocations.Beginning: location = "the beginning of the lesson"; break;
                        case ImportLocations.End: location = "the end of the lesson"; break;
                        case ImportLocations.Container: location = "a container that is inserted at the beginning of the lesson"; break;
                    }

                    actionMessage = string.Format("Insert {0} storyboards into {1}", storyboardCount, location);

                    break;
                case ImportMethods.Overwrite:
                    actionMessage = string.Format("Overwrite existing data with {0} storyboards", storyboardCount);

                    // This line is added before the main action message, which is appended after
                    // the switch.
                    if (importSettings.GenerateIdentifiers)
                        actionsList.Add("Generate new storyboard ID and identifiers");

                    break;

                case ImportMethods.Template:
                    actionMessage = string.Format("Remove any existing data and import {0} storyboards as template.", storyboardCount);
                    break;
            }

            actionsList.Add(actionMessage);

            return actionsList;
        }

        /// <summary>
        /// Puts the target lesson's title, LessonID and Identifier on the newly assigned
        /// CurrentLesson, then makes its maps match the semicolon-separated LessonMaps project
        /// setting. Every map other than "primary" (in any case) whose name is not in the setting,
        /// compared case-sensitively, becomes a container storyboard in the default map holding
        /// that map's content, and the map is removed. Every name in the setting with no map yet
        /// gets an empty one. Example: setting "Primary;Review" with maps Primary, Review and Extra
        /// leaves Primary and Review, plus an "Extra" container in the default map.
        /// </summary>
        private void IdentifyAndNormalizeLesson(string lessonTitle, string lessonid, string lessonIdentifier)
        {
            _importSettings.CurrentLesson.Title = lessonTitle;
            _importSettings.CurrentLesson.LessonID = lessonid;
            _importSettings.CurrentLesson.Identifier = lessonIdentifier;

            // Make sure we have a default container here by replacing any 
            // implicit maps at the top level with storyboard containers.
            string[] maps = ProjectProperties.General.GetString("LessonMaps", "").Split(';');

            if (maps.Length > 0)
            {
                List<LessonMap> removeList = new();
                foreach (LessonMap lessonMap in _importSettings.CurrentLesson.Maps)
                {
                    if (lessonMap.Name.ToLower() != "primary")
                    {
                        bool mapExists = false;
                        foreach (string mapName in maps)
                        {
                            if (lessonMap.Name == mapName)
                            {
                                mapExists = true;
                                break;
                            }
                        }
                        if (!mapExists)
                        {
                            Storyboard contStoryboard = new Storyboard();
                            contStoryboard.Title = lessonMap.Name;
                            contStoryboard.SBType = "container";
                            contStoryboard.Identifier = new IdentifierGenerator(_importSettings.CurrentLesson, _importSettings.Database).GetNextIdentifier(contStoryboard.SBID);

                            _importSettings.CurrentLesson.Maps.DefaultMap.Append(contStoryboard);
                            _importSettings.CurrentLesson.Storyboards.Add(contStoryboard);

                            _importSettings.CurrentLesson.Maps.DefaultMap.AppendChild(contStoryboard, lessonMap);
                            removeList.Add(lessonMap);
                        }
                    }
                }
                // Removal is deferred until the loop over Maps has finished, so the collection is
                // not changed while it is being enumerated.
                foreach (LessonMap lessonMap in removeList)
                {
                    _importSettings.CurrentLesson.Maps.Remove(lessonMap);
                }
                foreach (string mapName in maps)
                {
                    // Looked up by name; only names with no existing map get a new, empty
                    // LessonMap.
                    if (_importSettings.CurrentLesson.Maps[mapName] == null)
                        _importSettings.CurrentLesson.Maps.Add(new LessonMap(mapName));
                }
            }
        }

        #endregion



    }


    /// <summary>
    /// Treats two LessonMap objects as equal when their names match ignoring case.
    /// </summary>
    internal class LessonMapComparer : IEqualityComparer<LessonMap>
    {
        public bool Equals(LessonMap x, LessonMap y)
        {

            if (string.Equals(x.Name, y.Name, StringComparison.OrdinalIgnoreCase))
            {
                return true;
            }
            return false;

        }

        public int GetHashCode(LessonMap obj)
        {
            return obj.Name.GetHashCode();
        }
    }
}
