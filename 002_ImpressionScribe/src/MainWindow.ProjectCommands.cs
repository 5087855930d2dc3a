/*
 * Handles the main window's project-level commands: button clicks that open settings, editors and
 * wizards, launch helper applications through the Connect server manager, open Access or SQL
 * projects, close and save lessons, and register hosted help. Modeless tool windows are kept in
 * fields and reused; each window's Closed handler drops its event subscriptions and clears its
 * field, so a later click builds a fresh one. Storyboard updates from the content assistant are
 * moved onto the dispatcher, written into StateData and then merged into one background canvas
 * refresh. Helper launches set _ReportGeneratorMode before AddApplication, and the window hook
 * answers a custom message with that value. Project loading disables the window while it runs and
 * restores the previous IsEnabled value in finally blocks.
 */
#pragma warning disable CS8595
using ImpressionScribe.Licensing;
using cytaRio;
using Impression.Connect;
using Impression.Editors.DataEditors;
using Impression.Persistence;
using System;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Forms.Integration;
using System.IO.Compression;
using System.Linq.Expressions;
using System.Text;
using System.Threading.Tasks;
using System.Windows.Media;
using System.Windows.Navigation;
using System.Windows.Shapes;
using ImageTypes = cytaRio.ImageTypes;
using ImpressionScribe.Dialogs;
using Microsoft.Web.WebView2.Core;
using Microsoft.Web.WebView2.Wpf;
using XmlIntelliSense.App;
using Button = System.Windows.Controls.Button;
using CheckBox = System.Windows.Controls.CheckBox;
using Size = System.Drawing.Size;

namespace ImpressionScribe
{
    partial class MainWindow
    {
        /// <summary>
        /// Renders the FontAwesome glyph at size 100 with a fixed colour. The brush is frozen,
        /// which makes it unmodifiable and usable from any thread, so the returned image can be
        /// shared by several tabs.
        /// </summary>
        static System.Windows.Media.ImageSource CreateTabIcon(FontAwesome.WPF.FontAwesomeIcon icon)
        {
            System.Windows.Media.SolidColorBrush b = new System.Windows.Media.SolidColorBrush(
                System.Windows.Media.Color.FromRgb(47, 93, 109));
            b.Freeze();
            return FontAwesome.WPF.ImageAwesome.CreateImageSource(icon, b, 100.0);
        }

        /// <summary>
        /// The event may be raised off the UI thread, so BeginInvoke queues the work on the
        /// dispatcher. There the lesson map is updated, then StateData and the open canvas, and
        /// then the server is told. With no lesson loaded the server receives an empty lesson ID.
        /// </summary>
        void SmartContentAssistant_StoryboardUpdatedInLesson(object sender, StoryboardUpdatedEventArgs e)
        {
            Dispatcher.BeginInvoke(new Action(() =>
            {
                MainLessonMap.UpdateStoryboard(e.Sbid);
                RefreshCurrentStoryboardFromLesson(e.Sbid);
                Components.ConnectServerManager.StoryboardDataUpdated(StateData.Lesson?.LessonID ?? "", e.Sbid);
            }));
        }

        /// <summary>
        /// Swaps in the lesson's copy of a storyboard only when the update is for the storyboard
        /// that is currently open. A null or empty updatedSbid means "refresh whatever is current".
        /// </summary>
        void RefreshCurrentStoryboardFromLesson(string updatedSbid = null)
        {
            // StateData's storyboard wins; the editor's CurrentStoryboard is the fallback. If
            // neither has an ID there is nothing to refresh.
            string currentSbid = StateData.Storyboard?.SBID ?? CurrentStoryboard?.SBID;
            if (string.IsNullOrEmpty(currentSbid))
                return;

            string targetSbid = string.IsNullOrEmpty(updatedSbid) ? currentSbid : updatedSbid;
            // Updates for other storyboards are ignored. The comparison ignores case, so an update
            // for "sb01" still refreshes an open "SB01".
            if (!string.Equals(currentSbid, targetSbid, StringComparison.OrdinalIgnoreCase))
                return;

            // The null-conditional chain gives null when no lesson or no storyboard collection is
            // loaded, and the method then leaves StateData unchanged.
            Impression.Persistence.Storyboard storyboard = StateData.Lesson?.Storyboards?[targetSbid];
            if (storyboard == null)
                return;

            StateData.Storyboard = storyboard;
            QueueOpenCanvasRefresh();
        }

        /// <summary>
        /// Merges refresh requests. The flag stays set while one refresh is queued, so ten calls
        /// before it runs add a single dispatcher item. Nothing is queued when no canvas editor is
        /// open.
        /// </summary>
        void QueueOpenCanvasRefresh()
        {
            if (_canvasRefreshPending || ActiveWindows.CanvasEditor == null)
                return;

            _canvasRefreshPending = true;
            Dispatcher.BeginInvoke(new Action(() =>
            {
                // The flag is cleared before Refresh runs, so a request made during the refresh
                // queues another pass instead of being lost.
                _canvasRefreshPending = false;
                var editor = ActiveWindows.CanvasEditor;
                // The editor may have closed or been replaced after the item was queued, so it is
                // read again and must still be loaded.
                if (editor != null && editor.IsLoaded)
                    editor.Refresh();
            }), System.Windows.Threading.DispatcherPriority.Background);
        }

        void OnProjectSettingsClick(object sender, EventArgs e)
        {
            ShowProjectSettings();
        }

        /// <summary>
        /// Shows the settings dialog modally. It can optionally open on a given section, and the
        /// opened callback runs once the dialog has loaded. The LessonChanged subscription lasts
        /// only as long as the dialog.
        /// </summary>
        void ShowProjectSettings(string section = null, Action opened = null)
        {
            ProjectSettings dlg = new ProjectSettings { Owner = this };
            if (section != null)
                dlg.SelectSection(section);
            if (opened != null)
                dlg.Loaded += (s, e) => opened();
            dlg.LessonChanged += OnLessonDataChanged;
            try
            {
                dlg.ShowDialog();
            }
            finally
            {
                // The finally block removes the handler and updates the welcome tab even if
                // ShowDialog throws, so no subscription outlives the dialog.
                dlg.LessonChanged -= OnLessonDataChanged;
                UpdateWelcomeTabVisibility();
            }
        }

        void OnCanvasSettingsClick(object sender, EventArgs e)
        {
            CanvasActionsEditorDialog dlg = new CanvasActionsEditorDialog();
            dlg.ShowDialog();
        }

        void OnCourseEditorClick(object sender, EventArgs e)
        {
            ShowCourseEditor();
        }

        /// <summary>
        /// ShowDialog blocks until the course editor closes. The recent list is refreshed only when
        /// the caller allows it and the dialog returned true. ProjectTitle is raised after every
        /// close so its bindings read the title again.
        /// </summary>
        void ShowCourseEditor(Action opened = null, bool refreshRecent = true)
        {
            CourseEditorDialog dlg = new CourseEditorDialog();
            if (opened != null)
                dlg.Loaded += (s, arg) => opened();
            dlg.ShowDialog();
            if (refreshRecent && dlg.DialogResult == true)
                RecentListDisplay.Refresh();
            NotifyPropertyChanged("ProjectTitle");
        }

        /// <summary>
        /// The action is chosen by the sender's Name, so the sender must be a Fluent.Button; any
        /// other sender leaves the cast null and reading Name throws.
        /// </summary>
        void OnImportAssetClick(object sender, EventArgs e)
        {
            switch ((sender as Fluent.Button).Name)
            {
                case "btnImportStoryboardTemplate":
                    // Template import is gated on the template-administrator check; if the check
                    // fails the case ends and nothing is imported.
                    if (!AssetImporter.RequireTemplateAdministrator())
                        break;
                    bool retValue = AssetImporter.ImportStoryboardTemplate();

                    if (retValue)
                    {
                        // The storyboard list is read again after a successful import so the bound
                        // list includes the new template.
                        StoryboardsList = ProjectProperties.StoryboardList;
                        var result = MessageBox.Show("Storyboard imported successfully. Would you like to export the configuration file? (recommended)", "Import Status", MessageBoxButton.YesNo, MessageBoxImage.Asterisk);
                        if (result == MessageBoxResult.Yes)
                        {
                            try
                            {
                                // Only an ArgumentException from the export is caught and shown
                                // here; any other exception leaves the handler.
                                HelperFunctions.ExportConfigurationFile();
                                MessageBox.Show("Configuration Export successful.", "", MessageBoxButton.OK, MessageBoxImage.Information);
                            }
                            catch (ArgumentException ae)
                            {
                                MessageBox.Show(ae.Message, "Export Failed", MessageBoxButton.OK, MessageBoxImage.Error);
                            }
                        }
                    }
                    break;
                case "btnImportAssets":
                // Any button name not listed falls into this asset-import path along with
                // btnImportAssets. Any exception from ImportAssets is shown as a warning.
                default:
                    try
                    {
                        AssetImporter.ImportAssets();
                    }
                    catch (Exception ex)
                    {
                        MessageBox.Show(this, ex.Message, "Import Error", MessageBoxButton.OK, MessageBoxImage.Warning);
                    }
                    break;

                case "btnImportPackage":
                    // The package dialog is modeless and not kept in a field, so each click opens
                    // another instance.
                    ImportMediaPackageDialog impDlg = new ImportMediaPackageDialog();
                    impDlg.Show();
                    break;
            }
        }

        void OnShowStoryboardData(object sender, EventArgs e)
        {
            // A new window is created when none exists or the previous one is no longer loaded.
            // Otherwise the existing window is restored and brought forward.
            if (_storyboardDataQuickView == null || !_storyboardDataQuickView.IsLoaded)
            {
                _storyboardDataQuickView = new StoyboardDataQuickView();
                _storyboardDataQuickView.DataChanged += OnDataChanged;
                // On close the handler unsubscribes DataChanged and clears the field, so the next
                // click builds a fresh window with no leftover handlers.
                _storyboardDataQuickView.Closed += (s, args) => { _storyboardDataQuickView.DataChanged -= OnDataChanged; _storyboardDataQuickView = null; };

                _storyboardDataQuickView.Owner = Application.Current.MainWindow;
                _storyboardDataQuickView.Show();
            }
            else
            {
                // A minimized window is set back to Normal first so activating it brings it into
                // view.
                if (_storyboardDataQuickView.WindowState == System.Windows.WindowState.Minimized)
                    _storyboardDataQuickView.WindowState = System.Windows.WindowState.Normal;

                _storyboardDataQuickView.Activate();
            }
        }


        void OnLaunchTemplateEditorClick(object sender, RoutedEventArgs e)
        {
            // The same administrator gate as template import; without it no editor is created or
            // activated.
            if (!AssetImporter.RequireTemplateAdministrator())
                return;

            if (_templateEditor == null || !_templateEditor.IsLoaded)
            {
                _templateEditor = new TemplateEditor();
                _templateEditor.Owner = Application.Current.MainWindow;
                _templateEditor.TemplateChanged += OnTemplateChanged;
                _templateEditor.Closed += (s, args) => { _templateEditor.TemplateChanged -= OnTemplateChanged; _templateEditor = null; };
                _templateEditor.Show();
            }
            else
            {
                if (_templateEditor.WindowState == System.Windows.WindowState.Minimized)
                    _templateEditor.WindowState = System.Windows.WindowState.Normal;

                _templateEditor.Activate();
            }
        }

        void OnLaunchLayoutEditorClick(object sender, RoutedEventArgs e)
        {
            if (_storyboardLayoutEditor == null || !_storyboardLayoutEditor.IsLoaded)
            {
                _storyboardLayoutEditor = new StoryboardLayoutEditor();
                _storyboardLayoutEditor.Owner = Application.Current.MainWindow;
                // Layout edits are routed into OnLessonDataChanged for as long as this editor
                // stays open.
                _storyboardLayoutEditor.LessonChanged += OnLessonDataChanged;
                _storyboardLayoutEditor.Closed += (s, args) => { _storyboardLayoutEditor.LessonChanged -= OnLessonDataChanged; _storyboardLayoutEditor = null; };
                _storyboardLayoutEditor.Show();
            }
            else
            {
                if (_storyboardLayoutEditor.WindowState == System.Windows.WindowState.Minimized)
                    _storyboardLayoutEditor.WindowState = System.Windows.WindowState.Normal;

                _storyboardLayoutEditor.Activate();
            }
        }

        void OnLaunchCommonLayoutEditorClick(object sender, RoutedEventArgs e)
        {
            if (_commonLayoutEditorDialog == null || !_commonLayoutEditorDialog.IsLoaded)
            {
                _commonLayoutEditorDialog = new CommonStoryboardLayoutEditor();
                _commonLayoutEditorDialog.CommonLayoutChanged += OnCommonLayoutChanged;
                _commonLayoutEditorDialog.CommonPropsChanged += OnCommonPropsChanged;
                _commonLayoutEditorDialog.Closed += (s, args) => { _commonLayoutEditorDialog.CommonLayoutChanged -= OnCommonLayoutChanged; _commonLayoutEditorDialog.CommonPropsChanged -= OnCommonPropsChanged; _commonLayoutEditorDialog = null; };
                _commonLayoutEditorDialog.Owner = Application.Current.MainWindow;
                // Unlike the editors above this one is modal: ShowDialog blocks until it closes,
                // and by then the Closed handler has removed both subscriptions and cleared the
                // field.
                _commonLayoutEditorDialog.ShowDialog();
            }
            else
            {
                if (_commonLayoutEditorDialog.WindowState == System.Windows.WindowState.Minimized)
                    _commonLayoutEditorDialog.WindowState = System.Windows.WindowState.Normal;

                _commonLayoutEditorDialog.Activate();
            }
        }


        void OnLaunchLessonLayoutEditorClick(object sender, RoutedEventArgs e)
        {
            if (_lessonLayoutEditorDialog == null || !_lessonLayoutEditorDialog.IsLoaded)
            {
                _lessonLayoutEditorDialog = new LessonLayoutEditor();
                _lessonLayoutEditorDialog.Owner = Application.Current.MainWindow;
                // This editor has no change events, so its Closed handler only clears the field.
                _lessonLayoutEditorDialog.Closed += (s, args) => { _lessonLayoutEditorDialog = null; };
                _lessonLayoutEditorDialog.ShowDialog();
            }
            else
            {
                if (_lessonLayoutEditorDialog.WindowState == System.Windows.WindowState.Minimized)
                    _lessonLayoutEditorDialog.WindowState = System.Windows.WindowState.Normal;

                _lessonLayoutEditorDialog.Activate();
            }
        }


        void OnManageConnectApplicationsClick(object sender, RoutedEventArgs e)
        {
            ConnectApplicationManager dlg = new ConnectApplicationManager();
            dlg.ShowDialog();
            // Raised after the manager closes so bindings read the application list again.
            NotifyPropertyChanged("ConnectApps");
        }

        void OnConnectAppClicked(object sender, RoutedEventArgs e)
        {
            // Launching is blocked while the lesson cannot be edited.
            if (!StateData.CanEditLesson)
                return;

            // Each app button carries its persisted properties as Content; any other Content type
            // makes the cast throw.
            PersistedPropertiesCollection appProps = (PersistedPropertiesCollection)((Fluent.Button)sender).Content;
            Components.ConnectServerManager.AddApplication(appProps);

        }

        void OnImportExportClick(object sender, RoutedEventArgs e)
        {
            try
            {
                // Errors from building or running the wizard are shown in a message box instead of
                // leaving the handler.
                var dlg = new ImportExportWizard() { Owner = this };

                dlg.DataChanged += OnDataChanged;
                dlg.ShowDialog();
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, "Import/Export Error", MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }

        void OnDumpXmlClick(object sender, RoutedEventArgs e)
        {
            // Writes the loaded lesson to a chosen XML file. It tries a formatted document first
            // and falls back to the lesson's own XML string if that fails.
            if (StateData.Lesson == null)
                return;

            Microsoft.Win32.SaveFileDialog dlg = new Microsoft.Win32.SaveFileDialog();
            dlg.Title = "Dump Lesoon XML";
            dlg.Filter = "XML Files (*.xml)|*.xml";
            dlg.DefaultExt = "xml";
            dlg.AddExtension = true;
            if (dlg.ShowDialog() == false)
                return;

            string file = dlg.FileName;
            // Only the file-name part of the chosen path is checked against the invalid file-name
            // characters.
            if (System.IO.Path.GetFileName(file).IndexOfAny(System.IO.Path.GetInvalidFileNameChars()) >= 0)
            {
                MessageBox.Show("The filename is not a valid Windows filename.");
                return;
            }

            try
            {
                // With no stored setting the flags are -1, and an int of -1 has every bit set, so
                // every bit of the flag value is on.
                int fmtFlags = ProjectProperties.Export.GetInt("LessonXMLOutputFlags", -1);
                System.Xml.XmlDocument doc = cytaRio.XmlFormatter.GetFormattedXml(StateData.Lesson, (XMLOutputFlags)fmtFlags);
                System.IO.File.WriteAllText(file, doc.OuterXml);
            }
            catch (Exception formatXmlException)
            {
                try
                {
                    // Any formatting or write failure lands here. The user is warned, then the
                    // unformatted output is tried.
                    MessageBox.Show("Error creating formatted XML document. Attempting unformatted document output.\n\nError: " + formatXmlException.Message,
                                    "File write error", MessageBoxButton.OK, MessageBoxImage.Error);

                    System.IO.File.WriteAllText(file, StateData.Lesson.ToXmlString(false, true));
                }
                catch (Exception ex)
                {
                    // A second failure is reported here too, and no complete file can be assumed.
                    MessageBox.Show("Error exporting lesson XML.\n\nError: " + ex.Message,
                                    "File write error", MessageBoxButton.OK, MessageBoxImage.Error);
                }
            }
        }

        void OnPackageClick(object sender, RoutedEventArgs e)
        {
            try
            {
                // Packaging needs both an open database and a loaded lesson; without either the
                // click does nothing.
                if (StateData.Database == null)
                    return;
                if (StateData.Lesson == null)
                    return;

                PackageLessonWizard dlg = new PackageLessonWizard(StateData.Database, StateData.Lesson);
                dlg.ShowDialog();
            }
            catch (Exception ex)
            {
                // Any exception, including one from the wizard's constructor, is passed to
                // DatabaseFailure with the action text "prepare the lesson package".
                DatabaseFailure.Report("prepare the lesson package", ex, true);
            }
        }

        /// <summary>
        /// Launches the packager as a Connect-server application with ID "$PACKAGER". It does not
        /// check whether one is already running.
        /// </summary>
        void OnLaunchPackagerClick(object sender, RoutedEventArgs e)
        {
            var props = new PersistedPropertiesCollection("properties");
            props.SetString("ApplicationID", "$PACKAGER");
            props.SetBoolean("KeepAppOpen", false);
            props.SetInt("ApplicationType", (int)ApplicationTypes.ConnectServer);
            props.SetString("ApplicationFilename", "./ImpressionPackager.exe");
            Components.ConnectServerManager.AddApplication(props);
        }

        void OnLaunchReportGeneratorClick(object sender, RoutedEventArgs e)
        {
            // Only one report generator may run under this ID; a second click shows a notice
            // instead.
            if (Components.ConnectServerManager.ServerInstance.ApplicationIsRunning("$REPORT_GENERATOR"))
            {
                MessageBox.Show(this, "The Report Generator is already open");
                return;
            }

            PersistedPropertiesCollection props = new PersistedPropertiesCollection("properties");
            props.SetString("ApplicationID", "$REPORT_GENERATOR");
            props.SetBoolean("KeepAppOpen", false);
            props.SetInt("ApplicationType", (int)ApplicationTypes.ConnectServer);
            props.SetString("ApplicationFilename", "./ReportGenerator.exe");
            // The mode is set before AddApplication so that WndProc already reports EDIT when the
            // hook is asked.
            _ReportGeneratorMode = ReportGeneratorModes.EDIT;
            Components.ConnectServerManager.AddApplication(props);
        }

        /// <summary>
        /// Runs the same executable as the report generator under its own ID with PRINT mode. Both
        /// launches share _ReportGeneratorMode, so the hook returns whichever mode was set last.
        /// </summary>
        void OnPrintReportButtonClick(object sender, RoutedEventArgs e)
        {
            PersistedPropertiesCollection props = new PersistedPropertiesCollection("properties");
            props.SetString("ApplicationID", "$REPORT_PRINTER");
            props.SetBoolean("KeepAppOpen", false);
            props.SetInt("ApplicationType", (int)ApplicationTypes.ConnectServer);
            props.SetString("ApplicationFilename", "./ReportGenerator.exe");
            _ReportGeneratorMode = ReportGeneratorModes.PRINT;
            Components.ConnectServerManager.AddApplication(props);
        }

        /// <summary>
        /// The window handle exists from OnSourceInitialized onward, which is why the message hook
        /// is attached here and not in the constructor.
        /// </summary>
        protected override void OnSourceInitialized(EventArgs e)
        {
            base.OnSourceInitialized(e);
            var source = System.Windows.Interop.HwndSource.FromHwnd(
                new System.Windows.Interop.WindowInteropHelper(this).Handle);
            source.AddHook(WndProc);
        }

        /// <summary>
        /// Answers the report-generator-mode message with the current mode as an integer and marks
        /// it handled. Every other message returns zero with handled left false, so normal
        /// processing continues.
        /// </summary>
        IntPtr WndProc(IntPtr hwnd, int msg, IntPtr wParam, IntPtr lParam, ref bool handled)
        {
            const int WM_REPORT_GENERATOR_MODE = 0x0401;
            if (msg == WM_REPORT_GENERATOR_MODE)
            {
                handled = true;
                return new IntPtr((int)_ReportGeneratorMode);
            }

            return IntPtr.Zero;
        }

        void OnLessonSelectorVisible(object sender, DependencyPropertyChangedEventArgs e)
        {
            // The selector reloads each time it becomes visible; hiding it does nothing.
            if (LessonSelectorUserControl.IsVisible)
            {
                LessonSelectorUserControl.Reload();
            }
        }

        /// <summary>
        /// async void handler for opening an Access project. The flag rejects a second click while
        /// one open is in progress. Every exit, including a cancelled file dialog, a null
        /// preparation or a database that failed to open, passes through finally, which restores
        /// IsEnabled and clears the flag.
        /// </summary>
        async void OnOpenProjectFromAccess(object sender, EventArgs e)
        {
            if (_preparingMdbProject)
                return;
            _preparingMdbProject = true;
            var wasEnabled = IsEnabled;
            var projectOpened = false;
            try
            {
                Microsoft.Win32.OpenFileDialog dlg = new Microsoft.Win32.OpenFileDialog() { Filter = "database files (*.mdb)|*.mdb", DefaultExt = ".mdb" };
                if (dlg.ShowDialog(this) != true)
                    return;

                IsEnabled = false;
                // Progress text from the preparation step is added to the loading task list. A
                // null preparation ends the open without a message.
                var preparation = await ProjectSwitchPreparation.PrepareAsync(message => Impression.Components.LoadingInfo.Tasks.Add(message));
                if (preparation == null)
                    return;

                var mdb = new MDBLoader(dlg.FileName, preparation);
                if (mdb.db == null)
                    return;

                // MDBLoaded is an event, so a TaskCompletionSource turns it into something
                // awaitable. The method stays inside try until the handler finishes, and an
                // exception from OnMDBLoaded is stored in the task and rethrown by the await into
                // the catch below.
                var completed = new TaskCompletionSource<bool>();
                mdb.MDBLoaded += async (source, args) =>
                {
                    try
                    {
                        await OnMDBLoaded(source, args);
                        // projectOpened is set before the task completes, so finally sees its
                        // value. It is true only for DatabaseLoadResults.Success.
                        projectOpened = args.Result == DatabaseLoadResults.Success;
                        completed.TrySetResult(true);
                    }
                    catch (Exception ex)
                    {
                        completed.TrySetException(ex);
                    }
                };
                await completed.Task;
            }
            catch (Exception ex)
            {
                MessageBox.Show(this, ex.Message, "Project Load Error", MessageBoxButton.OK, MessageBoxImage.Error);
            }
            finally
            {
                IsEnabled = wasEnabled;
                _preparingMdbProject = false;
                // OnProjectOpened runs after the window has been re-enabled, and only after a
                // successful load.
                if (projectOpened)
                    OnProjectOpened(this, EventArgs.Empty);
            }
        }

        void OnOpenSQLOptionsEnable(object sender, RoutedEventArgs e)
        {
            _sqlProjectSelector.Refresh();
        }

        async Task OnOpenSQLProjectRequest(object sender, DatabaseLoadStatusEventArgs e)
        {
            // An empty status message is shown as "Unknown" in the error text.
            var statusMessage = string.IsNullOrEmpty(e.StatusMessage) ? "Unknown" : e.StatusMessage;
            switch (e.Result)
            {
                case DatabaseLoadResults.Invalid:
                    MessageBox.Show(this, $"Database is invalid.\n\nError: {statusMessage}", "Database Status", MessageBoxButton.OK, MessageBoxImage.Error);
                    break;
                case DatabaseLoadResults.Unknown:
                case DatabaseLoadResults.Failed:
                    MessageBox.Show(this, $"Database failed to load.\n\nError: {statusMessage}", "Database Status", MessageBoxButton.OK, MessageBoxImage.Error);
                    break;
                case DatabaseLoadResults.Canceled:
                    MessageBox.Show(this, $"Database load was canceled.\n\nError: {statusMessage}", "Database Status", MessageBoxButton.OK, MessageBoxImage.Information);
                    break;
                // Every result not listed above, such as success, records a User load type and
                // then starts project initialization.
                default:
                    ImpressionScribe.Dialogs.ProjectLoader.ProjectLoadType = ImpressionScribe.Dialogs.ProjectLoader.ProjectLoadTypes.User;
                    await InitializeProject(ImpressionScribe.Dialogs.ProjectLoader.ProjectLoadTypes.User); break;
            }
        }

        void OnCreateNewLessonClick(object sender, EventArgs e)
        {
            // Only administrators can create lessons. Creation goes through the course editor
            // without refreshing the recent list.
            if (!IsAdministrator)
                return;
            ShowCourseEditor(refreshRecent: false);
        }

        void OnCloseLessonClick(object sender, EventArgs e)
        {
            try
            {
                bool saveFirst = false;
                // A save is considered only when a database and a lesson are loaded and StateData
                // allows one. The autosave settings lessonClosed and storyboardChanged save
                // without asking; any other setting asks the user.
                if (StateData.Database != null && StateData.Lesson != null && StateData.CanOfferLessonSave())
                {
                    PreferenceSettings ps = Properties.Settings.Default.Preferences;
                    if (ps.AutosaveFrequency == AutoSaveOptions.lessonClosed || ps.AutosaveFrequency == AutoSaveOptions.storyboardChanged)
                    {
                        saveFirst = true;
                    }
                    else
                    {
                        var mbr = MessageBox.Show("Your lesson may have unsaved changes.  Would you like to save now?", "Save Lesson", MessageBoxButton.YesNo, MessageBoxImage.Question);
                        if (mbr == MessageBoxResult.Yes)
                            saveFirst = true;
                    }
                }

                // The lesson is saved only if the database already contains it. A failed save
                // returns early, so the lesson stays open and nothing is lost.
                if (saveFirst && StateData.Database.Lessons.Exists(StateData.Lesson))
                {
                    if (!SaveLesson(StateData.Lesson))
                        return;
                }

                // Failures while closing are shown in a message box. Failures on the save path
                // reach the outer catch and DatabaseFailure.
                try
                {
                    LessonInitializer.CloseLesson();

                    _canvasEditorDialog?.Close();
                }
                catch (Exception ex)
                {
                    MessageBox.Show(ex.Message, "Close Lesson Error", MessageBoxButton.OK, MessageBoxImage.Error);
                }
            }
            catch (Exception ex)
            {
                DatabaseFailure.Report("close the lesson", ex, true);
            }
        }

        void OnShowPreferencesClick(object sender, EventArgs e)
        {
            // Modeless and not tracked, so each click opens another preferences window.
            PreferencesDialog preferences = new PreferencesDialog();
            preferences.Show();
        }

        void OnAboutClick(object sender, RoutedEventArgs e)
        {
            AboutDialog aboutDlg = new AboutDialog();
            aboutDlg.ShowDialog();
        }

        /// <summary>
        /// Points hosted help at a $HELP Connect application. A running one is reused on the
        /// server's port; otherwise one is registered from the help index file. A missing server
        /// leaves help unchanged, and a missing index, a failed registration or any exception
        /// clears hosted help.
        /// </summary>
        void RegisterHelpApplication()
        {
            try
            {
                var server = Components.ConnectServerManager?.ServerInstance;
                if (server == null)
                    return;

                if (server.ApplicationIsRunning("$HELP"))
                {
                    HelpProvider.ConfigureHostedHelp(server.Port, "$HELP");
                    return;
                }

                // The old application reference is dropped before a new registration is tried, so
                // a failure leaves it null.
                _helpConnectApp = null;
                string indexPath = HelpProvider.GetHelpIndexPath();
                if (string.IsNullOrWhiteSpace(indexPath) || !System.IO.File.Exists(indexPath))
                {
                    HelpProvider.ClearHostedHelp();
                    return;
                }

                var props = new PersistedPropertiesCollection("properties");
                props.SetString("ApplicationID", "$HELP");
                props.SetInt("ApplicationType", (int)ApplicationTypes.ImpressionHelp);
                props.SetString("ApplicationFilename", indexPath);

                _helpConnectApp = Components.ConnectServerManager.AddApplication(props);
                if (_helpConnectApp != null)
                    HelpProvider.ConfigureHostedHelp(server.Port, _helpConnectApp.ApplicationID);
                else
                    HelpProvider.ClearHostedHelp();
            }
            catch
            {
                HelpProvider.ClearHostedHelp();
            }
        }

        void OpenHelpWindow(string url)
        {
            _helpWindowHost.Open(url);
        }

        /// <summary>
        /// Loads the project with the window disabled and restores the earlier enabled state in
        /// finally.
        /// </summary>
        async Task InitializeProject(ImpressionScribe.Dialogs.ProjectLoader.ProjectLoadTypes projectLoadType = ImpressionScribe.Dialogs.ProjectLoader.ProjectLoadTypes.Unknown)
        {
            var wasEnabled = IsEnabled;
            IsEnabled = false;
            try
            {
                if (StateData.Database == null)
                {
                    MessageBox.Show("Database is missing or invalid.");
                    StateData.Database = null;
                    return;
                }

                // The loader is given the reference manager and load type when one exists;
                // otherwise the default constructor is used.
                var loader = DatabaseInitializer.referenceManager != null
                    ? new ProjectLoader(DatabaseInitializer.referenceManager, projectLoadType)
                    : new ProjectLoader();
                var loading = loader.LoadAsync();
                if (!loading.IsCompleted)
                {
                    // Waits up to 600 ms before showing progress, so quick loads never flash the
                    // window. A load that ends in 200 ms is never shown; one that takes 2 s is
                    // shown after about 600 ms, if the loader permits it.
                    await Task.WhenAny(loading, Task.Delay(600));
                    if (!loading.IsCompleted && loader.CanShowProgress)
                        loader.Show();
                }

                ProjectLoadResults result = await loading;

                // Compares the enum's underlying value; only results above zero install the
                // layouts and the common layout name from project properties.
                if (result > 0)
                {
                    MainStoryboardEditor.StoryboardLayouts = LayoutManager.Layouts;
                    MainStoryboardEditor.CommonLayout = ProjectProperties.SbGeneral.GetString("CommonLayout", "");
                }

                // Success and Connect close the loader; Failed and SuccessWithErrors leave it
                // shown. Any other result leaves its visibility as it was.
                if (result == ProjectLoadResults.Success || result == ProjectLoadResults.Connect)
                    loader.Close();

                if (result == ProjectLoadResults.Failed || result == ProjectLoadResults.SuccessWithErrors)
                    loader.Show();

                // The status and help registration run after every load that does not throw,
                // whatever its result.
                LessonStatus = "Ready";
                RegisterHelpApplication();
            }
            catch (Exception ex)
            {
                MessageBox.Show($"Error initializing lesson.\n\nError: {ex.Message}", "Initialization Error", MessageBoxButton.OK, MessageBoxImage.Error);
            }
            finally
            {
                IsEnabled = wasEnabled;
            }
        }

        void SaveLesson(bool isAutosave = false)
        {
            // A manual save confirms success in a message box; an autosave updates only the status
            // text.
            if (SaveLesson(StateData.Lesson) && !isAutosave)
                MessageBox.Show(this, "Lesson saved.", "Save Successful", MessageBoxButton.OK, MessageBoxImage.Information);
        }

        /// <summary>
        /// Autosaves after making sure the lesson's write lock is still held. Overlapping runs, a
        /// disabled window and a lesson that cannot be edited all skip it.
        /// </summary>
        async Task AutosaveAfterLockCheckAsync()
        {
            if (_autosaveLockCheckRunning || !IsEnabled)
                return;

            var db = StateData.Database;
            var lesson = StateData.Lesson;
            if (db == null || lesson == null || StateData.LessonIsEditable != true)
                return;

            _autosaveLockCheckRunning = true;
            try
            {
                // If a lock check is already running its completion is awaited rather than
                // starting a second check.
                if (_writeLockCheckRunning)
                    await _writeLockCheckCompletion.Task;
                else
                    await CheckLessonWriteLockAsync();

                // State is checked again after the await. A lock notice, a check still running, a
                // closed lock watch, or a different database or lesson object than before all
                // cancel the save, so a lesson switched during the await is never saved.
                if (!IsEnabled || _writeLockCheckRunning || HasWriteLockNotice || _writeLockWatchClosed)
                    return;
                if (!ReferenceEquals(db, StateData.Database) || !ReferenceEquals(lesson, StateData.Lesson) || StateData.LessonIsEditable != true)
                    return;

                SaveLesson(isAutosave: true);
            }
            catch (Exception ex)
            {
                // Autosave failures are logged through DatabaseFailure without interrupting the
                // user.
                DatabaseFailure.Report("automatically save the lesson", ex, notifyUser: false);
            }
            finally
            {
                _autosaveLockCheckRunning = false;
            }
        }

        /// <summary>
        /// The status is stamped with the local time only when HelperFunctions reports a successful
        /// save; the result is passed back unchanged.
        /// </summary>
        bool SaveLesson(Lesson lesson)
        {
            var rv = HelperFunctions.SaveLesson(lesson);
            if (rv)
                LessonStatus = string.Format("Saved on {0}", DateTime.Now.ToString());

            return rv;
        }

        private void Browser_LoadCompleted(object sender, NavigationEventArgs e)
        {
        }

        void OnWebBrowserDocumentTitleChanged(object sender, EventArgs e)
        {
            // Copies a WinForms WebBrowser's document title to the window title; a null title
            // becomes empty.
            if (sender is System.Windows.Forms.WebBrowser)
                Title = (sender as System.Windows.Forms.WebBrowser).DocumentTitle ?? string.Empty;
        }

        /// <summary>
        /// Saves the current dock layout; the Load button below restores the saved one.
        /// </summary>
        private void SaveButton_Click(object sender, RoutedEventArgs e)
        {
            SaveDockLayout();
        }

        private void LoadButton_Click(object sender, RoutedEventArgs e)
        {
            LoadSavedDockLayout(true);
        }

        void OnDevButtonClick(object sender, RoutedEventArgs e)
        {
        }

        private void OnActivateLicenseClick(object sender, RoutedEventArgs e)
        {
            // The API client is disposed when the method leaves, which happens after the modal
            // activation window has closed.
            using (var api = new PaymentApiClient(Properties.Settings.Default.LicenseServerUrl))
            {
                var manager = new Licensing.LicenseManager(api, 24);
                var window = new ActivateLicenseWindow(manager) { Owner = this };
                // The success message needs both a true dialog result and ActivationSucceeded.
                if (window.ShowDialog() == true && window.ActivationSucceeded == true)
                {
                    MessageBox.Show(this, "License activated successfully.", "Activation Complete", MessageBoxButton.OK, MessageBoxImage.Information);
                }
            }
        }
    }
}
