/*
 * Edits report layout files (.irpt) and previews them as Word documents, working against a host
 * application reached through ClientConnector. When the window loads it connects to the host. Once
 * the connector reports that it is initialized, the window subscribes, resolves the reports folder
 * and reopens the most recent report. Reports are read as JSON, every "$type" in the JSON is
 * checked against allowed assemblies, and only then does Newtonsoft deserialize them into
 * ProjectData. Picking a template, the header or the footer sets CurrentDocumentFormatCollection
 * and mirrors it into the LayoutSequence tree. Tree edits are written back into that collection,
 * and the editor for the selected node feeds the IsDirty flag, which guards open, new, close and
 * exit. Previews write the active storyboard or lesson into a timestamped .docx in a per-user temp
 * folder that is pruned first, then open it through the shell.
 */
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Wordprocessing;
using Impression.Connect;
using Impression.DB;
using Impression.Persistence;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Data;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Threading;
using Controls = System.Windows.Controls;
using Window = System.Windows.Window;

namespace ReportGenerator
{
    /// <summary>
    /// Interaction logic for MainWindow.xaml
    /// </summary>
    public partial class MainWindow : Window, INotifyPropertyChanged
    {
        /// <summary>
        /// Created and wired in OnWindowLoaded and published through
        /// ConnectionInformation.Connector. Help URLs, lesson refreshes and previews all go through
        /// it, and it is null before the window has loaded.
        /// </summary>
        private ClientConnector _connector;
        private ProjectData _currentProject;
        /// <summary>
        /// The collection being edited: a template's DocumentFormatCollection, the project's Header
        /// or Footer, or null when nothing is selected. The preview code compares it by reference
        /// with Header and Footer to decide whether to pass a template.
        /// </summary>
        private DocumentFormatCollection _currentDocumentFormatCollection;
        /// <summary>
        /// Created only when ViewMode is 0, so in any other mode it stays null and Initialize skips
        /// reopening a recent report.
        /// </summary>
        private MRUManager _mruManager;
        /// <summary>
        /// Comes from the reply to the message sent at load. 0 selects the report editor title and
        /// MRU handling, and any other value shows "Print Reports".
        /// </summary>
        private int _viewMode;
        private bool _isTemplateManagerVisible;
        private DocumentTemplate _selectedTemplateToRemove;
        /// <summary>
        /// Preview .docx files last written more than this many days ago are deleted by
        /// CleanupReportTempFolder.
        /// </summary>
        private const int ReportTempRetentionDays = 4;
        /// <summary>
        /// Used twice: as the number of newest preview files kept after age pruning, and as the
        /// size handed to MRUManager.
        /// </summary>
        private const int ReportTempMaxPreviewFiles = 10;
        /// <summary>
        /// Backing field for IsDirty; set it only through the property so the title's "* " prefix
        /// follows it.
        /// </summary>
        private bool _isDirty;
        /// <summary>
        /// False while a newly chosen editor is being built and populated, then set true at
        /// ContextIdle. Events raised while it is false do not mark the report dirty, so simply
        /// selecting a node never adds the "* ".
        /// </summary>
        private bool _isEditorDirtyTrackingReady;

        /// <summary>
        /// Top-level TreeViewElement nodes mirroring CurrentDocumentFormatCollection.
        /// LoadMapCollection rebuilds it and OnLayoutMapChanged copies its order back into the
        /// collection.
        /// </summary>
        private ObservableCollection<TreeViewElement> _layoutSequenceData { get; set; } = new ObservableCollection<TreeViewElement>();
        /// <summary>
        /// Sorted copy of the project's templates for binding, refilled by RefreshTemplateLists; it
        /// holds the same DocumentTemplate objects as the project.
        /// </summary>
        private ObservableCollection<DocumentTemplate> _customTemplates { get; set; } = new ObservableCollection<DocumentTemplate>();
        /// <summary>
        /// Converts between the JSON text of a project and the .irpt file on disk, in both
        /// directions.
        /// </summary>
        private JsonToBinarySaver _jsonToBinarySaver = new JsonToBinarySaver();
        private bool _isTemplatePaneOpen = true;
        /// <summary>
        /// Text of the template manager's type field; OnTemplateManagerCreateClick trims it and
        /// clears it after a successful create.
        /// </summary>
        private string _selectedTemplateStoryboardType = string.Empty;
        /// <summary>
        /// Sent at load to the window whose handle is given on the command line; the returned value
        /// becomes ViewMode.
        /// </summary>
        public const uint WM_CUSTOM_MESSAGE = 0x0400 + 1; // WM_USER + 1

        /// <summary>
        /// P/Invoke wrapper for the Win32 SendMessage call used by SendCustomMessage.
        /// </summary>
        public static class NativeMethods
        {
            [DllImport("user32.dll", CharSet = CharSet.Auto)]
            public static extern IntPtr SendMessage(IntPtr hWnd, uint Msg, IntPtr wParam, IntPtr lParam);
        }
        #region Test System
        private int _testPort = 56821;
        private string _applicationId = "YOUR-APPLICATION-ID";
        #endregion

        /// <summary>
        /// DataContext is the window itself, so XAML bindings resolve to the properties below. All
        /// connection work waits for OnWindowLoaded.
        /// </summary>
        public MainWindow()
        {
            InitializeComponent();

            DataContext = this;


        }

        private ObservableCollection<Controls.Control> _templateMenuItems = new ObservableCollection<Controls.Control>();
        /// <summary>
        /// Rebuilt on every read. The getter clears the shared collection and adds one MenuItem per
        /// template, headed with its StoryboardType, then a separator and an "Add/Remove
        /// Template..." item. Templates "Quiz" and "Video" give four entries. Headers are matched
        /// back to templates by OnTemplateSelected, so they must stay equal to StoryboardType.
        /// </summary>
        public ObservableCollection<Controls.Control> TemplateMenuItems
        {
            get
            {
                // Clearing in place keeps the same collection instance, so a bound menu sees
                // changes through collection notifications. The old items and their Click handlers
                // are simply dropped.
                _templateMenuItems.Clear();

                // Return an empty collection if the current project is null
                if (_currentProject == null)
                {
                    return _templateMenuItems;
                }

                try
                {

                    // Any exception here, such as a null Templates list, is swallowed by the empty
                    // catch below, leaving whatever items were already added.
                    foreach (DocumentTemplate template in _currentProject.Templates)
                    {
                        var item = new MenuItem
                        {
                            Header = template.StoryboardType
                        };
                        item.Click += OnTemplateSelected;
                        _templateMenuItems.Add(item);
                    }

                    // Add a separator
                    var separator = new Separator();
                    // The separator and the "Add/Remove Template..." item are added only when a
                    // project is loaded, because the null check above returns first.
                    _templateMenuItems.Add(separator);

                    // Add "Create New" item
                    var createNewItem = new MenuItem
                    {
                        Header = "Add/Remove Template..."
                    };
                    createNewItem.Click += OnCreateNewTemplateClick;
                    _templateMenuItems.Add(createNewItem);


                }
                catch
                {
                }

                return _templateMenuItems;
            }
        }

        /// <summary>
        /// The setter notifies even when the value is unchanged. DisplayTitle depends on this value
        /// but is not notified here, which is why OnWindowLoaded raises it separately.
        /// </summary>
        public int ViewMode
        {
            get { return _viewMode; }
            set
            {
                _viewMode = value;
                NotifyPropertyChanged(nameof(ViewMode));
            }
        }


        /// <summary>
        /// The setter refreshes every property derived from the project, plus the template lists.
        /// It does not touch ProjectVariables.ProjectData, so LoadReport, OnCreateNewReportClick
        /// and OnCloseProject set that shared copy themselves.
        /// </summary>
        public ProjectData CurrentProject
        {
            get { return _currentProject; }
            set
            {
                _currentProject = value;
                NotifyPropertyChanged(nameof(CurrentProject));
                NotifyPropertyChanged(nameof(CurrentProjectFilePath));
                NotifyPropertyChanged(nameof(ReportName));
                NotifyPropertyChanged(nameof(DisplayTitle));
                RefreshTemplateLists();
            }
        }


        public ObservableCollection<DocumentTemplate> CustomTemplates
        {
            get
            {
                return _customTemplates;
            }
        }

        /// <summary>
        /// Types a new template can still be created for: the host's storyboard types plus "ALL",
        /// minus any type that already has a template, compared ignoring case, then sorted. Host
        /// types Quiz and Video with an existing "quiz" template give ["ALL", "Video"].
        /// </summary>
        public List<string> StoryboardTypes
        {
            get
            {
                var storyboardTypes = new List<string>();
                storyboardTypes.AddRange(ConnectionInformation.StoryboardTypes);
                storyboardTypes.Add("ALL");

                // With no project or no template list the sequence is empty, so every host type
                // and "ALL" is offered.
                var existingTemplateTypes = _currentProject?.Templates?
                    .Select(x => x.StoryboardType) ?? Enumerable.Empty<string>();

                return storyboardTypes
                    .Where(x => !existingTemplateTypes.Contains(x, StringComparer.OrdinalIgnoreCase))
                    .OrderBy(x => x)
                    .ToList();
            }
        }
        #region UI Events

        /// <summary>
        /// After the unsaved-changes prompt, the chosen file is added to the MRU list and handed to
        /// _mruManager.OpenFile instead of calling LoadReport directly. This window listens to the
        /// manager's FileOpenRequest through OnMRUReportOpenRequest.
        /// </summary>
        private void OnFileOpenClicked(object sender, ExecutedRoutedEventArgs e)
        {
            if (!ConfirmSaveDirtyChanges("Open Report"))
            {
                return;
            }

            // Only .irpt files are offered. The dialog starts in the host's reports folder when
            // OnConnectorInitialized has resolved one.
            Microsoft.Win32.OpenFileDialog openFileDialog = new Microsoft.Win32.OpenFileDialog
            {
                Filter = "IRPT Files (*.irpt)|*.irpt"
            };

            if (!string.IsNullOrEmpty(ProjectVariables.ReportsFolder))
            {
                openFileDialog.InitialDirectory = ProjectVariables.ReportsFolder;
            }
            try
            {
                if (openFileDialog.ShowDialog() == true)
                {
                    _mruManager.AddFile(openFileDialog.FileName);
                    _mruManager.OpenFile(openFileDialog.FileName);
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message);
            }

        }
        /// <summary>
        /// Saves to the project's current FilePath, because Save is called without a path.
        /// </summary>
        private void OnSaveClick(object sender, ExecutedRoutedEventArgs e)
        {
            Save();
        }

        /// <summary>
        /// Writes the project to a newly chosen path. Only when that save cleared IsDirty and moved
        /// CurrentProjectFilePath to the new path is the file added to the MRU list and reloaded.
        /// </summary>
        private void OnSaveAsClick(object sender, ExecutedRoutedEventArgs e)
        {
            if (_currentProject == null)
            {
                MessageBox.Show("No project is loaded.", "Save Failed",MessageBoxButton.OK, MessageBoxImage.Error);
                return;
            }

            // AddExtension with DefaultExt makes a typed name such as "Course" come back as
            // "Course.irpt".
            Microsoft.Win32.SaveFileDialog sf = new Microsoft.Win32.SaveFileDialog
            {
                Title = "Save Report",
                Filter = "IRPT Files (*.irpt)|*.irpt",
                DefaultExt = "irpt",
                AddExtension = true
            };

            if (sf.ShowDialog() == true)
            {
                string filePath = sf.FileName;
                Save(filePath);
                // A failed save leaves IsDirty as it was and the report's path unchanged; the report
                // is then neither listed nor reloaded.
                if (IsDirty || CurrentProjectFilePath != filePath)
                {
                    return;
                }

                // The reload reads from _mruManager.MRU, the entry the manager reports after
                // AddFile, so the editor ends up on the file just written.
                _mruManager.AddFile(filePath);
                LoadReport(_mruManager.MRU);

            }

        }

        private void OnCloseClick(object sender, ExecutedRoutedEventArgs e)
        {
            Close();
        }

        /// <summary>
        /// Opens host-served help in the default browser. The topic is taken from the sender's Tag
        /// string and defaults to "report-generator". Without a connector or with a port of 0 or
        /// less, an information box is shown instead.
        /// </summary>
        private void OnHelpClick(object sender, RoutedEventArgs e)
        {
            try
            {
                if (_connector == null || _connector.Port <= 0)
                {
                    MessageBox.Show( this,
                        "Help is not available because Report Generator is not connected to Connect.",
                        "Help Not Available",
                        MessageBoxButton.OK,
                        MessageBoxImage.Information);
                    return;
                }

                string helpPath = (sender as FrameworkElement)?.Tag as string;
                if (string.IsNullOrWhiteSpace(helpPath))
                {
                    helpPath = "report-generator";
                }

                string helpUrl = string.Format(
                    "http://localhost:{0}/{1}/index.html#{2}",
                    _connector.Port,
                    Uri.EscapeDataString("$HELP"),
                    Uri.EscapeDataString(helpPath));

                // UseShellExecute lets the shell open the URL with the registered browser; without
                // it, starting a URL as a program would fail.
                Process.Start(new ProcessStartInfo
                {
                    FileName = helpUrl,
                    UseShellExecute = true
                });
            }
            catch (Exception ex)
            {
                MessageBox.Show(
                    this,
                    "The help system could not be opened.\n\n" + ex.Message,
                    "Help Not Available",
                    MessageBoxButton.OK,
                    MessageBoxImage.Information);
            }
        }

        /// <summary>
        /// SendMessage is synchronous: it blocks until the target window's procedure returns, and
        /// its LRESULT comes back as the IntPtr result.
        /// </summary>
        public static IntPtr SendCustomMessage(IntPtr hWnd)
        {
            // Send the custom message
            return NativeMethods.SendMessage(hWnd, WM_CUSTOM_MESSAGE, IntPtr.Zero, IntPtr.Zero);
        }

        /// <summary>
        /// Startup sequence: optionally query the launching window for ViewMode, create the MRU
        /// manager in mode 0, then create the connector, attach its event handlers and start it.
        /// Any failure, including a non-numeric handle argument, ends in a single message box.
        /// </summary>
        private void OnWindowLoaded(object sender, RoutedEventArgs e)
        {
            try
            {
                string[] args = Environment.GetCommandLineArgs();
                // Exactly four arguments, the executable path included, are required. args[3] is
                // parsed as a decimal window handle; for example, "132456" is sent the custom
                // message, and its reply becomes ViewMode.
                if (args != null && args.Length == 4)
                {
                    ViewMode = (int)SendCustomMessage(new IntPtr(Int32.Parse(args[3])));

                }


                if (ViewMode == 0)
                {
                    _mruManager = new MRUManager(RecentFilesMenu, ReportTempMaxPreviewFiles);
                    _mruManager.FileOpenRequest += OnMRUReportOpenRequest;
                }
                
                // Handlers are attached before Initialize runs, so events raised once the
                // connection starts reach this window. OnConnectorInitialized continues the
                // startup.
                _connector = new ClientConnector();
                ConnectionInformation.Connector = _connector;
                _connector.Initialized += OnConnectorInitialized;
                _connector.LessonUpdated += OnConnectorLessonUpdated;
                _connector.StoryboardUpdated += OnConnectorStoryboardUpdated;
                _connector.ActiveLessonChanged += OnConnectorActiveLessonChanged;
                _connector.ActiveStoryboardChanged += OnConnectorActiveStoryboardChanged;
                _connector.Shutdown += OnConnectorShutdown;
                try
                {
                    _connector.Initialize();
                }
                catch (Exception exc)
                {
                    // The wrapped message is prefixed and reported by the outer catch, and the
                    // DisplayTitle refresh below is then skipped.
                    throw new Exception("Error connecting to client. " + exc.Message);
                }
                // Raised here because the title depends on ViewMode, and the ViewMode setter does
                // not notify DisplayTitle.
                NotifyPropertyChanged("DisplayTitle");



            }
            catch (Exception exc)
            {
                MessageBox.Show(this, exc.Message);
            }

        }

        private void OnConnectorShutdown(object sender, EventArgs e)
        {
        }

        /// <summary>
        /// If the connector has recorded a close request (CloseReceived), the window closes without
        /// asking. Otherwise closing is cancelled when the user picks Cancel or when the offered
        /// save leaves the report dirty.
        /// </summary>
        private void OnWindowClosing(object sender, CancelEventArgs e)
        {
            if (_connector.CloseReceived == true)
            {
                return;
            } 
            if (!ConfirmSaveDirtyChanges("Closing"))
            {
                e.Cancel = true;
            }
        }

        /// <summary>
        /// Toggles the template manager panel. The property's setter also recomputes
        /// StoryboardTypes, so the type list is fresh each time the panel appears.
        /// </summary>
        private void OnCreateNewTemplateClick(object sender, RoutedEventArgs e)
        {
            try
            {
                IsTemplateManagerVisible = !IsTemplateManagerVisible;
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message);
            }

        }

        /// <summary>
        /// Creates an empty template for the entered type, adds it to the project, marks the report
        /// dirty and opens it in the editor. Duplicates are rejected with both sides lower-cased:
        /// with "Quiz" present, entering " quiz " trims to "quiz" and is refused.
        /// </summary>
        private void OnTemplateManagerCreateClick(object sender, RoutedEventArgs e)
        {
            try
            {
                string storyboardType = SelectedTemplateStoryboardType?.Trim() ?? string.Empty;
                if (string.IsNullOrWhiteSpace(storyboardType))
                {
                    MessageBox.Show("Select or enter the Storyboard type for this template.", "Template Type Required",
                        MessageBoxButton.OK, MessageBoxImage.Information);
                    return;
                }

                DocumentTemplate template = _currentProject.Templates.Find(x => x.StoryboardType.ToLower() == storyboardType.ToLower());
                if (template != null)
                {
                    MessageBox.Show("A template for this storyboard type already exists.  Please select another type.", "Type Exists", MessageBoxButton.OK, MessageBoxImage.Warning);
                    return;
                }

                // The new template starts with an empty DocumentFormatCollection, so the layout
                // tree loads empty.
                template = new DocumentTemplate(storyboardType, new DocumentFormatCollection());
                _currentProject.Templates.Add(template);
                MarkDirty();
                // Clearing the field after success leaves the manager ready for the next type.
                SelectedTemplateStoryboardType = string.Empty;
                LoadTemplate(template);
                // Removes the new type from StoryboardTypes and adds it to the menu and template
                // lists.
                RefreshTemplateLists();


            }
            catch (Exception exc)
            {
                MessageBox.Show("Error creating template.\n\nError: " + exc.Message, "Template Error", MessageBoxButton.OK,
                    MessageBoxImage.Error);
            }
        }

        /// <summary>
        /// Copies one template from another .irpt file into the open project. The file goes through
        /// the same type check and deserializer settings as LoadReport. The user picks a template,
        /// confirms any replacement of a same-type template, and a deep copy is added and opened.
        /// </summary>
        private void OnTemplateManagerImportClick(object sender, RoutedEventArgs e)
        {
            try
            {
                Microsoft.Win32.OpenFileDialog dialog = new Microsoft.Win32.OpenFileDialog
                {
                    Title = "Import Template From Report",
                    Filter = "IRPT Files (*.irpt)|*.irpt"
                };

                if (!string.IsNullOrEmpty(ProjectVariables.ReportsFolder))
                {
                    dialog.InitialDirectory = ProjectVariables.ReportsFolder;
                }

                if (dialog.ShowDialog() != true)
                {
                    return;
                }

                string json = _jsonToBinarySaver.LoadFromIrpt(dialog.FileName);
                // Runs before deserializing. With TypeNameHandling.Auto the deserializer would
                // create whatever "$type" names, so unknown types must be rejected first; the
                // JsonSerializationException it throws lands in the catch below.
                EnsureReportTypes(json);
                ProjectData sourceProject = Newtonsoft.Json.JsonConvert.DeserializeObject<ProjectData>(json,
                    new Newtonsoft.Json.JsonSerializerSettings
                    {
                        TypeNameHandling = Newtonsoft.Json.TypeNameHandling.Auto,
                        DefaultValueHandling = Newtonsoft.Json.DefaultValueHandling.Ignore
                    });

                // A null result, a null template list and an empty template list are all reported
                // the same way and stop the import.
                if (sourceProject == null || sourceProject.Templates == null || sourceProject.Templates.Count == 0)
                {
                    MessageBox.Show(this, "The selected report does not contain any Storyboard templates.", "Import Template",
                        MessageBoxButton.OK, MessageBoxImage.Information);
                    return;
                }

                // Null means the picker was cancelled, so nothing changes.
                DocumentTemplate sourceTemplate = SelectTemplateToImport(sourceProject.Templates);
                if (sourceTemplate == null)
                {
                    return;
                }

                // Existing templates are matched ignoring case, so "Quiz" in the source replaces
                // "QUIZ" here once the user answers Yes.
                DocumentTemplate existingTemplate = _currentProject.Templates.FirstOrDefault(x =>
                    string.Equals(x.StoryboardType, sourceTemplate.StoryboardType, StringComparison.OrdinalIgnoreCase));
                if (existingTemplate != null)
                {
                    if (MessageBox.Show(
                            this,
                            "A template for \"" + sourceTemplate.StoryboardType + "\" already exists. Do you want to replace it?",
                            "Replace Template",
                            MessageBoxButton.YesNo,
                            MessageBoxImage.Question) != MessageBoxResult.Yes)
                    {
                        return;
                    }

                    // The old template is removed only after the Yes answer, so declining leaves
                    // the project untouched.
                    _currentProject.Templates.Remove(existingTemplate);
                }

                // The clone shares no objects with sourceProject, so the imported elements belong
                // only to this project.
                DocumentTemplate importedTemplate = CloneTemplate(sourceTemplate);
                _currentProject.Templates.Add(importedTemplate);
                MarkDirty();
                LoadTemplate(importedTemplate);
                RefreshTemplateLists();
            }
            catch (Exception exc)
            {
                MessageBox.Show(this, "Error importing template.\n\nError: " + exc.Message, "Import Template",
                    MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }

        /// <summary>
        /// Removes the template chosen in the manager after an OK/Cancel confirmation. If it was
        /// the template open in the editor, the editor is cleared first so nothing keeps editing a
        /// collection no longer in the project.
        /// </summary>
        private void OnTemplateManagerRemoveClick(object sender, RoutedEventArgs e)
        {
            try
            {
                DocumentTemplate selectedTemplate = SelectedTemplateToRemove;
                if (selectedTemplate == null)
                {
                    MessageBox.Show("Select the template to remove.", "Template Required", MessageBoxButton.OK,
                        MessageBoxImage.Information);
                    return;
                }

                MessageBoxResult result = MessageBox.Show("Are you sure you want to remove the selected template?", "Remove Template",
                    MessageBoxButton.OKCancel,
                    MessageBoxImage.Question);

                if (result != MessageBoxResult.OK)
                {
                    return;
                }

                // The type is compared with exact, case-sensitive equality, and the first match is
                // the one removed.
                DocumentTemplate template = _currentProject.Templates
                    .Where(x => x.StoryboardType == selectedTemplate.StoryboardType)
                    .FirstOrDefault();

                if (template != null)
                {
                    _currentProject.Templates.Remove(template);
                    SelectedTemplateToRemove = null;
                    MarkDirty();
                    // Reference comparison: only the very object being edited triggers clearing,
                    // not another template with an equal type.
                    if (ReferenceEquals(ProjectVariables.ActiveDocumentTemplate, template))
                    {
                        ClearActiveTemplate();
                    }
                    RefreshTemplateLists();
                }
            }
            catch (Exception exc)
            {
                MessageBox.Show("Error deleting template.\n\nError: " + exc.Message, "Deletion Error", MessageBoxButton.OK,
                    MessageBoxImage.Error);
            }
        }

        /// <summary>
        /// After the unsaved-changes prompt, CreateReportDialog supplies the new ProjectData and
        /// its file path. Both the window and the shared ProjectVariables copy take the new
        /// project, dirty state is reset, and the path is recorded in the MRU list and passed to
        /// the manager to open.
        /// </summary>
        private void OnCreateNewReportClick(object sender, ExecutedRoutedEventArgs e)
        {
            if (!ConfirmSaveDirtyChanges("New Report"))
            {
                return;
            }

            try
            {
                CreateReportDialog dialog = new CreateReportDialog(this);
                bool? result = dialog.ShowDialog();

                if (result == true)
                {
                    // The chained assignment sets CurrentProject first, which refreshes the bound
                    // lists, and then stores the same object in ProjectVariables.ProjectData.
                    ProjectVariables.ProjectData = CurrentProject = dialog.ProjectData;
                    ClearDirty();
                    _mruManager.AddFile(dialog.ProjectPath);
                    _mruManager.OpenFile(dialog.ProjectPath);

                }
                else
                {
                    Console.WriteLine("Report creation was canceled.");
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message);
            }


        }

        /// <summary>
        /// Shows ReportSettingsDialog modally. While it is open, any PropertyChanged it raises
        /// marks the report dirty; the handler is detached once ShowDialog returns.
        /// </summary>
        private void OnReportSettingsLaunchClick(object sender, RoutedEventArgs e)
        {
            try
            {
                Dialogs.ReportSettingsDialog dialog = new Dialogs.ReportSettingsDialog
                {
                    Owner = this,
                    WindowStartupLocation = WindowStartupLocation.CenterOwner
                };
                dialog.PropertyChanged += OnReportSettingsChanged;
                dialog.ShowDialog();
                dialog.PropertyChanged -= OnReportSettingsChanged;

                // Refreshed because ReportName falls back to the project's ReportName whenever the
                // report has no file path.
                NotifyPropertyChanged("ReportName");
                NotifyPropertyChanged("DisplayTitle");
            }
            catch (Exception exc)
            {
                MessageBox.Show(this, exc.Message, "", MessageBoxButton.OK, MessageBoxImage.Warning);
            }
        }

        /// <summary>
        /// Handles the per-template menu items built by TemplateMenuItems. The item's header is
        /// matched to a template type with both sides lower-cased; if nothing matches, the click is
        /// ignored.
        /// </summary>
        private void OnTemplateSelected(object sender, RoutedEventArgs e)
        {
            var mi = (MenuItem)sender;
            DocumentTemplate template = _currentProject.Templates.Find(x => x.StoryboardType.ToLower() == mi.Header.ToString().ToLower());
            if (template == null)
            {
                return;
            }

            LoadTemplate(template);

        }

        /// <summary>
        /// Template buttons take their template from their DataContext; a sender that is not a
        /// Button, or one with no DocumentTemplate context, is ignored.
        /// </summary>
        private void OnTemplateButtonClick(object sender, RoutedEventArgs e)
        {
            Controls.Button button = sender as Controls.Button;
            if (button != null)
            {
                DocumentTemplate template = button.DataContext as DocumentTemplate;
                if (template != null)
                {
                    LoadTemplate(template);
                }
            }
        }

        public string SelectedTemplateStoryboardType
        {
            get
            {
                return _selectedTemplateStoryboardType;
            }
            set
            {
                _selectedTemplateStoryboardType = value;
                NotifyPropertyChanged(nameof(SelectedTemplateStoryboardType));
            }
        }

        public DocumentTemplate SelectedTemplateToRemove
        {
            get
            {
                return _selectedTemplateToRemove;
            }
            set
            {
                _selectedTemplateToRemove = value;
                NotifyPropertyChanged(nameof(SelectedTemplateToRemove));
            }
        }

        public bool IsTemplatePaneOpen
        {
            get
            {
                return _isTemplatePaneOpen;
            }
            set
            {
                _isTemplatePaneOpen = value;
                NotifyPropertyChanged(nameof(IsTemplatePaneOpen));
                NotifyPropertyChanged(nameof(TemplatePaneToggleText));
            }
        }

        /// <summary>
        /// "&gt;" while the pane is open and "&lt;" while it is closed; IsTemplatePaneOpen notifies
        /// this text whenever it changes.
        /// </summary>
        public string TemplatePaneToggleText
        {
            get
            {
                return IsTemplatePaneOpen ? ">" : "<";
            }
        }

        private void OnTemplatePaneToggleClick(object sender, RoutedEventArgs e)
        {
            IsTemplatePaneOpen = !IsTemplatePaneOpen;
        }

        /// <summary>
        /// Besides its button text, the setter notifies StoryboardTypes, so the list of free types
        /// is recomputed whenever the manager is shown or hidden.
        /// </summary>
        public bool IsTemplateManagerVisible
        {
            get
            {
                return _isTemplateManagerVisible;
            }
            set
            {
                _isTemplateManagerVisible = value;
                NotifyPropertyChanged(nameof(IsTemplateManagerVisible));
                NotifyPropertyChanged(nameof(TemplateManagerButtonText));
                NotifyPropertyChanged(nameof(StoryboardTypes));
            }
        }

        public string TemplateManagerButtonText
        {
            get
            {
                return IsTemplateManagerVisible ? "Hide Add/Remove Template" : "Add/Remove Template...";
            }
        }

        public string ReportName
        {
            get
            {
                return GetCurrentReportDisplayName();
            }
        }

        /// <summary>
        /// In mode 0, a dirty report whose file is C:\Reports\Course.irpt reads "* Report Generator
        /// - Course". With no name only "Report Generator" remains, and every other mode shows
        /// "Print Reports".
        /// </summary>
        public string DisplayTitle
        {
            get
            {
                if (ViewMode == 0) //report generator dialog
                {
                    string reportName = GetCurrentReportDisplayName();
                    string dirtyPrefix = IsDirty ? "* " : string.Empty;
                    if (!string.IsNullOrWhiteSpace(reportName))
                    {
                        return dirtyPrefix + "Report Generator - " + reportName;
                    }
                    return dirtyPrefix + "Report Generator";
                }

                return "Print Reports";
            }
        }

        /// <summary>
        /// The private setter returns early on an unchanged value, so notifications fire only on
        /// real transitions. Code changes it through MarkDirty and ClearDirty.
        /// </summary>
        public bool IsDirty
        {
            get
            {
                return _isDirty;
            }
            private set
            {
                if (_isDirty == value)
                {
                    return;
                }

                _isDirty = value;
                NotifyPropertyChanged(nameof(IsDirty));
                NotifyPropertyChanged(nameof(DisplayTitle));
            }
        }

        /// <summary>
        /// "None" when no template is selected. Otherwise it shows the shared name, which is the
        /// upper-cased storyboard type, "HEADER" or "FOOTER".
        /// </summary>
        public string CurrentTemplateDisplayTitle
        {
            get
            {
                if (string.IsNullOrWhiteSpace(CurrentTemplateName))
                {
                    return "None";
                }
                return ProjectVariables.CurrentTemplateName;
            }
        }
        /// <summary>
        /// CommandManager.InvalidateRequerySuggested makes WPF re-run CanExecute handlers such as
        /// OnCanPreview, which depend on this collection being non-null.
        /// </summary>
        public DocumentFormatCollection CurrentDocumentFormatCollection
        {
            get
            {
                return _currentDocumentFormatCollection;
            }
            set
            {
                _currentDocumentFormatCollection = value;
                NotifyPropertyChanged("CurrentDocumentFormatCollection");
                CommandManager.InvalidateRequerySuggested();
            }
        }

        /// <summary>
        /// Stored in ProjectVariables rather than a field, so other code reading
        /// CurrentTemplateName sees the same value; the display title is notified with it.
        /// </summary>
        public string CurrentTemplateName
        {
            get
            {
                return ProjectVariables.CurrentTemplateName;
            }
            set
            {
                ProjectVariables.CurrentTemplateName = value;
                NotifyPropertyChanged("CurrentTemplateName");
                NotifyPropertyChanged("CurrentTemplateDisplayTitle");
            }
        }

        /// <summary>
        /// The setter replaces the whole collection. The rest of this window clears and refills it
        /// in place instead, keeping the bound tree's source instance.
        /// </summary>
        public ObservableCollection<TreeViewElement> LayoutSequence
        {
            get
            {
                return _layoutSequenceData;
            }
            set
            {
                _layoutSequenceData = value;
                NotifyPropertyChanged("LayoutSequence");

            }
        }

        /// <summary>
        /// The getter returns an empty string when no project is loaded, and the setter is ignored
        /// then. Otherwise it writes the project's FilePath, which drives ReportName and the title.
        /// </summary>
        public string CurrentProjectFilePath
        {
            get { return CurrentProject?.FilePath ?? string.Empty; }
            set
            {
                if (_currentProject != null)
                {
                    _currentProject.FilePath = value;
                    NotifyPropertyChanged(nameof(CurrentProjectFilePath));
                    NotifyPropertyChanged(nameof(ReportName));
                    NotifyPropertyChanged(nameof(DisplayTitle));
                }
            }
        }

        /// <summary>
        /// Opens the project's Header in the editor. ProjectVariables.ActiveDocumentTemplate is
        /// left as it was; the storyboard preview recognizes header editing by comparing the
        /// collection by reference.
        /// </summary>
        private void OnHeaderTemplateSelected(object sender, RoutedEventArgs e)
        {
            CurrentDocumentFormatCollection = _currentProject.Header;
            CurrentTemplateName = "HEADER";
            LoadMapCollection(_currentProject.Header);

        }

        /// <summary>
        /// Same as the header handler but for the Footer collection, named "FOOTER".
        /// </summary>
        private void OnFooterTemplateSelected(object sender, RoutedEventArgs e)
        {
            CurrentDocumentFormatCollection = _currentProject.Footer;
            CurrentTemplateName = "FOOTER";
            LoadMapCollection(_currentProject.Footer);

        }

        /// <summary>
        /// The message combines the outer and inner exception messages. Errors raised inside the
        /// queued preview work are shown by PreviewCurrentStoryboard itself.
        /// </summary>
        private void OnPreviewCurrentStoryboard(object sender, ExecutedRoutedEventArgs e)
        {
            try
            {
                PreviewCurrentStoryboard();

            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message + " \n\nError: " + ex.InnerException.Message, "Process Failed.", MessageBoxButton.OK, MessageBoxImage.Information);
            }

        }

        private void OnPreviewCurrentLesson(object sender, ExecutedRoutedEventArgs e)
        {
            try
            {
                PreviewLCurrentLesson();
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message + " \n\nError: " + ex.InnerException.Message, "Process Failed.", MessageBoxButton.OK, MessageBoxImage.Information);
            }

        }

        /// <summary>
        /// Clears the editor with LoadTemplate(null), drops both the window's and the shared
        /// project reference, and resets dirty state. Any exception is swallowed, and with no
        /// project loaded the handler does nothing.
        /// </summary>
        private void OnCloseProject(object sender, ExecutedRoutedEventArgs e)
        {
            try
            {
                if (_currentProject == null) return;

                if (!ConfirmSaveDirtyChanges("Close Project"))
                {
                    return;
                }

                LoadTemplate(null);
                CurrentProject = null;
                ProjectVariables.ProjectData = null;
                ClearDirty();


            }
            catch
            { }
        }

        /// <summary>
        /// After a Yes, the project is reread from its FilePath, discarding all in-memory edits. A
        /// project that has never been saved has no path, so it cannot be reverted.
        /// </summary>
        private void OnRevertClick(object sender, ExecutedRoutedEventArgs e)
        {
            MessageBoxResult result = MessageBox.Show("Are you sure you want to revert? All unsaved changes will be lost.", "Confirm Revert",
                MessageBoxButton.YesNo, MessageBoxImage.Warning);

            if (result == MessageBoxResult.Yes)
            {
                if (_currentProject != null && !string.IsNullOrWhiteSpace(_currentProject.FilePath))
                {
                    LoadReport(_currentProject.FilePath);
                    ClearDirty();
                }
                else
                {
                    MessageBox.Show("No project to revert.", "Error", MessageBoxButton.OK, MessageBoxImage.Error);
                }
            }
        }
        #endregion


        #region Layout Events
        /// <summary>
        /// Runs after the tree has been rearranged. The collection is emptied first because the
        /// rebuild adds a top-level element only when it is missing; without the clear, removed
        /// items would remain and the old order would persist.
        /// </summary>
        private void OnLayoutMapChanged(object sender, EventArgs e)
        {
            _currentDocumentFormatCollection.Clear();
            UpdateDocumentCollectionFromLayoutSequence(_layoutSequenceData);
            NotifyPropertyChanged("LayoutSequence");
            MarkDirty();
        }

        /// <summary>
        /// Tracking is switched off first so the new editor's initial population does not mark the
        /// report dirty. The editor type is chosen from the element type, and an element of any
        /// other type leaves the container empty.
        /// </summary>
        private void OnTreeViewSelectedItemChanged(object sender,
        RoutedPropertyChangedEventArgs<object> e)
        {
            _isEditorDirtyTrackingReady = false;

            if (e.NewValue == null)
            {
                _editorContainer.Content = null;
                return;
            }

            TreeViewElement tv = e.NewValue as TreeViewElement;
            if (tv != null)
            {
                iDocumentElement element = tv.DocumentElement;

                _editorContainer.Content = null;

                if (element is ParagraphElement)
                {
                    // The paragraph editor also receives the background color of the nearest
                    // enclosing column, from GetContainingColumnBackground.
                    _editorContainer.Content = new ReportGenerator.Editors.ParagraphEditor((ParagraphElement)element, GetContainingColumnBackground(tv));
                }
                else if (element is ColumnElement)
                {
                    _editorContainer.Content = new ReportGenerator.Editors.ColumnEditor((ColumnElement)element);
                }
                else if (element is RowElement)
                {
                    _editorContainer.Content = new ReportGenerator.Editors.RowEditor((RowElement)element);
                }
                else if (element is GraphicElement)
                {
                    _editorContainer.Content = new ReportGenerator.Editors.GraphicEditor((GraphicElement)element);
                }
                else if (element is PageBreakElement)
                {
                    _editorContainer.Content = new ReportGenerator.Editors.PageBreakEditor((PageBreakElement)element);
                }

                // Attaches dirty tracking to the new editor, which also turns tracking back on
                // once the dispatcher is idle.
                AttachEditorDirtyTracking(_editorContainer.Content as FrameworkElement);

            }
            else
            {
                // A selected item that is not a TreeViewElement is treated as an error rather than
                // ignored.
                throw new Exception("Treeview item not found");
            }

        }

        /// <summary>
        /// Walks up the Parent chain starting from the element's parent and returns the first
        /// ColumnElement's BackgroundColor. For a paragraph inside a row inside a column, that is
        /// the column's color; with no column ancestor it returns null.
        /// </summary>
        private static string GetContainingColumnBackground(TreeViewElement element)
        {
            TreeViewElement current = element?.Parent;
            while (current != null)
            {
                ColumnElement column = current.DocumentElement as ColumnElement;
                if (column != null)
                {
                    return column.BackgroundColor;
                }
                current = current.Parent;
            }

            return null;
        }

        private void OnReportSettingsChanged(object sender, PropertyChangedEventArgs e)
        {
            MarkDirty();
        }
        #endregion

        #region Event Handlers

        /// <summary>
        /// The active-storyboard and storyboard-updated events both refresh the shared storyboard
        /// data for the given SBID.
        /// </summary>
        private void OnConnectorActiveStoryboardChanged(object sender, StoryboardEventArgs e)
        {
            StoryboardChanged(e.SBID);
        }

        private void OnConnectorStoryboardUpdated(object sender, StoryboardEventArgs e)
        {
            StoryboardChanged(e.SBID);
        }

        /// <summary>
        /// Active lesson changes and lesson updates both end in a refresh of the active lesson from
        /// the connector.
        /// </summary>
        private void OnConnectorActiveLessonChanged(object sender, LessonEventArgs e)
        {
            LessonChanged();
        }

        private void OnConnectorLessonUpdated(object sender, LessonEventArgs e)
        {
            LessonDataChanged();
        }

        /// <summary>
        /// Second stage of startup: subscribe to host events, load the active lesson and project
        /// properties, then resolve the reports folder. The "ProjectReportPath" value in the
        /// "Media" properties is detokenized with the active lesson's tokens and used only if that
        /// directory exists.
        /// </summary>
        private void OnConnectorInitialized(object sender, EventArgs e)
        {
            try
            {

                _connector.Subscribe();
                ConnectionInformation.RefreshActiveLesson(_connector);
                ConnectionInformation.ProjectProperties = _connector.GetProjectProperties();

                NotifyPropertyChanged("StoryboardTypes");

                // A new collection named "properties" is passed as the second argument to GetPPC.
                PersistedPropertiesCollection pip = ConnectionInformation.ProjectProperties.GetPPC("Media", new PersistedPropertiesCollection("properties"));
                //Load the report directory
                string repDir = pip.GetString("ProjectReportPath", string.Empty);
                //Apply any tokens present
                if (repDir != string.Empty)
                {
                    //Detokenize
                    Detokenizer detokenizer = new Detokenizer(ConnectionInformation.CoreInfo.ActiveLesson?.Tokens ?? new PersistedPropertiesCollection("properties"), null);
                    // Tokens come from the active lesson. Without one, an empty "properties"
                    // collection is used, so the path is parsed with no token values.
                    string parsedDir = detokenizer.DetokenizeString(repDir);

                    //Verify the path
                    if (Directory.Exists(parsedDir))
                    {
                        //Make it the reports folder
                        ProjectVariables.ReportsFolder = parsedDir;
                        // The print-report view lists the reports in the folder just set.
                        _printReportUI.AddReports();
                    }
                }
            }
            catch (Exception ex)
            {
                // The full exception text is shown, and the early return skips Initialize, so the
                // recent report is not reopened after a failed connection.
                MessageBox.Show("Cannot connect to host application.\n\n" + ex.ToString());
                return;
            }
            Initialize();
        }

        /// <summary>
        /// Reopens the most recent report when a manager exists, which is only in mode 0, and it
        /// has an MRU entry. Dirty state is reset afterwards.
        /// </summary>
        private void Initialize()
        {
            try
            {
                if(_mruManager != null && _mruManager.MRU != null)
                {
                    LoadReport(_mruManager.MRU);
                    ClearDirty();
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show("Error loading the most recently used file.\n\nError:" + ex.Message,
                    "Report Load Error",
                    MessageBoxButton.OK,
                    MessageBoxImage.Information);
            }


        }

        /// <summary>
        /// Loads the requested file after the unsaved-changes prompt and refreshes the menu, name
        /// and title bindings. Cancelling the prompt leaves the current report open.
        /// </summary>
        private void OnMRUReportOpenRequest(object sender, string filePath)
        {
            try
            {
                if (!ConfirmSaveDirtyChanges("Open Report"))
                {
                    return;
                }
                LoadReport(filePath);
                NotifyPropertyChanged("TemplateMenuItems");
                NotifyPropertyChanged("ReportName");
                NotifyPropertyChanged("DisplayTitle");

            }
            catch (Exception ex)
            {
                MessageBox.Show(this, "Error loading project.\n\nError: "
                    + ex.Message, "Project Load Error", MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }

        #endregion

        #region View Triggers

        public event PropertyChangedEventHandler PropertyChanged;
        protected void NotifyPropertyChanged(string info)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(info));
        }

        /// <summary>
        /// With no project loaded, change events are ignored, so the title never shows "*" for an
        /// empty editor.
        /// </summary>
        private void MarkDirty()
        {
            if (_currentProject == null)
            {
                return;
            }

            IsDirty = true;
        }

        private void ClearDirty()
        {
            IsDirty = false;
        }

        /// <summary>
        /// Returns true when the caller may continue. A clean report continues without asking. Yes
        /// saves and continues only if the save cleared IsDirty, which a failed save does not. No
        /// continues and discards changes, and Cancel or closing the box returns false.
        /// </summary>
        private bool ConfirmSaveDirtyChanges(string title)
        {
            if (!IsDirty)
            {
                return true;
            }

            MessageBoxResult result = MessageBox.Show(this, "You have unsaved changes. Do you want to save the current report?", title,
                MessageBoxButton.YesNoCancel, MessageBoxImage.Question);

            if (result == MessageBoxResult.Yes)
            {
                Save();
                return !IsDirty;
            }

            return result == MessageBoxResult.No;
        }

        /// <summary>
        /// Listens to the editor's own PropertyChanged when it implements INotifyPropertyChanged,
        /// and to text, selection and check events bubbling from its controls. The final true
        /// argument makes even already-handled events count, so controls that mark events handled
        /// still set the dirty flag.
        /// </summary>
        private void AttachEditorDirtyTracking(FrameworkElement editor)
        {
            if (editor == null)
            {
                return;
            }

            if (editor is INotifyPropertyChanged notifyPropertyChanged)
            {
                notifyPropertyChanged.PropertyChanged += OnEditorPropertyChanged;
            }

            editor.AddHandler(System.Windows.Controls.Primitives.TextBoxBase.TextChangedEvent,
                new TextChangedEventHandler(OnEditorTextChanged), true);
            editor.AddHandler(Selector.SelectionChangedEvent, new System.Windows.Controls.SelectionChangedEventHandler(OnEditorSelectionChanged), true);
            editor.AddHandler(ToggleButton.CheckedEvent, new RoutedEventHandler(OnEditorChanged), true);
            editor.AddHandler(ToggleButton.UncheckedEvent, new RoutedEventHandler(OnEditorChanged), true);

            // ContextIdle runs after pending layout and data-binding work, so the events raised
            // while the editor first fills its controls arrive while the flag is still false.
            Dispatcher.BeginInvoke((Action)(() => _isEditorDirtyTrackingReady = true), DispatcherPriority.ContextIdle);
        }

        private void OnEditorPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            MarkDirtyFromEditor();
        }

        private void OnEditorTextChanged(object sender, TextChangedEventArgs e)
        {
            MarkDirtyFromEditor();
        }

        private void OnEditorSelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            MarkDirtyFromEditor();
        }

        private void OnEditorChanged(object sender, RoutedEventArgs e)
        {
            MarkDirtyFromEditor();
        }

        /// <summary>
        /// All editor change handlers funnel through here, so nothing is marked dirty until
        /// AttachEditorDirtyTracking has enabled tracking.
        /// </summary>
        private void MarkDirtyFromEditor()
        {
            if (!_isEditorDirtyTrackingReady)
            {
                return;
            }

            MarkDirty();
        }

        /// <summary>
        /// Empties the tree and the editor pane first. A null collection therefore leaves an empty
        /// tree, which is how ClearActiveTemplate blanks the editor.
        /// </summary>
        private void LoadMapCollection(DocumentFormatCollection collection, TreeViewElement parent = null)
        {

            LayoutSequence.Clear();
            _editorContainer.Content = null;

            if (collection != null)
            {
                CreateDocumentCollectionMap(collection, parent);
            }

        }

        /// <summary>
        /// Builds one TreeViewElement per element, recursing into container children before the
        /// node is attached. A column holding two paragraphs becomes one top-level node with two
        /// child nodes, and LayoutSequence is notified once per call at each level.
        /// </summary>
        private void CreateDocumentCollectionMap(DocumentFormatCollection collection, TreeViewElement parent = null)
        {

            foreach (iDocumentElement de in collection)
            {
                TreeViewElement t = new TreeViewElement(de, parent, "");
                if (de is iDocumentContainer)
                {
                    CreateDocumentCollectionMap(((iDocumentContainer)de).Children, t);
                }

                if (parent != null)
                {
                    parent.Children.Add(t);
                }
                else
                {
                    LayoutSequence.Add(t);

                }
            }
            NotifyPropertyChanged("LayoutSequence");
        }

        /// <summary>
        /// Copies tree order back into the document elements. Nested elements are removed and
        /// re-appended to their parent's Children, so children [A, B] shown in the tree as [B, A]
        /// end up as [B, A]. Top-level elements are only appended when missing, which relies on the
        /// caller clearing the collection first.
        /// </summary>
        private void UpdateDocumentCollectionFromLayoutSequence(ObservableCollection<TreeViewElement> mapLayout, iDocumentContainer parent = null)
        {
            foreach (TreeViewElement t in mapLayout)
            {
                if (parent != null)
                {
                    if (t.DocumentElement is ColumnElement)
                    {
                        // Writes column descriptions to console output only; it has no effect on
                        // the rebuilt collection.
                        Console.WriteLine(t.DocumentElement.Description);
                    }
                    if (parent.Children.Contains(t.DocumentElement))
                    {
                        parent.Children.Remove(t.DocumentElement);
                    }

                    parent.Children.Add(t.DocumentElement);
                }
                else
                {
                    if (!_currentDocumentFormatCollection.Contains(t.DocumentElement))
                    {
                        _currentDocumentFormatCollection.Add(t.DocumentElement);
                    }
                }

                // A container whose tree node has no children is not recursed into, so its
                // element's Children list is left as it was.
                if (t.DocumentElement is iDocumentContainer && t.Children.Count > 0)
                {
                    UpdateDocumentCollectionFromLayoutSequence(t.Children, (iDocumentContainer)t.DocumentElement);
                }
            }
        }

        /// <summary>
        /// The file name without extension wins, so C:\Reports\Course.irpt shows "Course".
        /// Otherwise the project's ReportName is used, and without a project the result is empty.
        /// </summary>
        private string GetCurrentReportDisplayName()
        {
            if (!string.IsNullOrWhiteSpace(_currentProject?.FilePath ?? string.Empty))
            {
                return Path.GetFileNameWithoutExtension(_currentProject.FilePath);
            }

            return _currentProject?.ReportName ?? string.Empty;
        }

        /// <summary>
        /// Refills CustomTemplates sorted by StoryboardType and notifies every template-derived
        /// binding. TemplateMenuItems rebuilds itself when read, so notifying it is enough to
        /// refresh the menu.
        /// </summary>
        private void RefreshTemplateLists()
        {
            _customTemplates.Clear();

            if (_currentProject?.Templates != null)
            {
                foreach (DocumentTemplate template in _currentProject.Templates.OrderBy(x => x.StoryboardType))
                {
                    _customTemplates.Add(template);
                }
            }

            NotifyPropertyChanged(nameof(TemplateMenuItems));
            NotifyPropertyChanged(nameof(CustomTemplates));
            NotifyPropertyChanged(nameof(StoryboardTypes));
        }

        /// <summary>
        /// Rejects JSON whose "$type" names anything outside the report's own types, before the
        /// deserializer can create objects from it. Blank input and a root that is not an object or
        /// array return without checking, and malformed JSON makes JToken.Parse throw.
        /// </summary>
        internal static void EnsureReportTypes(string json)
        {
            if (string.IsNullOrWhiteSpace(json))
            {
                return;
            }

            Newtonsoft.Json.Linq.JContainer root = Newtonsoft.Json.Linq.JToken.Parse(json) as Newtonsoft.Json.Linq.JContainer;
            if (root == null)
            {
                return;
            }

            // Descendants covers every nesting level, so a "$type" deep inside element children is
            // checked like one at the root.
            foreach (Newtonsoft.Json.Linq.JProperty property in root.Descendants().OfType<Newtonsoft.Json.Linq.JProperty>())
            {
                if (property.Name != "$type")
                {
                    continue;
                }

                // A "$type" whose value is not a string is rejected with a null type name.
                string typeName = property.Value.Type == Newtonsoft.Json.Linq.JTokenType.String ? (string)property.Value : null;
                // Type.GetType with throwOnError false returns null for a name it cannot resolve,
                // and null is rejected just below.
                Type type = typeName == null ? null : Type.GetType(typeName, false);
                if (type == null || !IsReportType(type))
                {
                    throw new Newtonsoft.Json.JsonSerializationException("The report file contains an unsupported type: " + typeName);
                }
            }
        }

        /// <summary>
        /// Accepts arrays by their element type and closed generics by their definition plus every
        /// argument. It also accepts primitives, string, decimal, DateTime,
        /// System.Collections.Generic types from the core library, and any type in the listed
        /// report assemblies. List&lt;DocumentTemplate&gt; passes because List&lt;&gt; and
        /// DocumentTemplate both pass; Nullable&lt;int&gt; passes through the Nullable&lt;&gt;
        /// definition check.
        /// </summary>
        private static bool IsReportType(Type type)
        {
            if (type.IsArray)
            {
                return IsReportType(type.GetElementType());
            }

            // An open generic definition skips this branch, which lets the recursive call for
            // List<> or Nullable<> reach the checks below.
            if (type.IsGenericType && !type.IsGenericTypeDefinition)
            {
                return IsReportType(type.GetGenericTypeDefinition()) && type.GetGenericArguments().All(IsReportType);
            }

            if (type.IsPrimitive || type == typeof(string) || type == typeof(decimal) || type == typeof(DateTime) || type == typeof(Nullable<>))
            {
                return true;
            }

            if (type.Assembly == typeof(List<>).Assembly && type.Namespace == "System.Collections.Generic")
            {
                return true;
            }

            // Everything defined in the assemblies of the project, template, element and
            // collection types, or of this window, counts as a report type.
            return type.Assembly == typeof(ProjectData).Assembly
                || type.Assembly == typeof(DocumentTemplate).Assembly
                || type.Assembly == typeof(iDocumentElement).Assembly
                || type.Assembly == typeof(DocumentFormatCollection).Assembly
                || type.Assembly == typeof(MainWindow).Assembly;
        }

        /// <summary>
        /// Makes a deep copy by serializing and deserializing with type names, so derived element
        /// types survive the round trip and the copy shares no objects with the source.
        /// </summary>
        private DocumentTemplate CloneTemplate(DocumentTemplate template)
        {
            string json = Newtonsoft.Json.JsonConvert.SerializeObject(template, new Newtonsoft.Json.JsonSerializerSettings
            {
                TypeNameHandling = Newtonsoft.Json.TypeNameHandling.Auto
            });

            return Newtonsoft.Json.JsonConvert.DeserializeObject<DocumentTemplate>(json,
                new Newtonsoft.Json.JsonSerializerSettings
                {
                    TypeNameHandling = Newtonsoft.Json.TypeNameHandling.Auto,
                    DefaultValueHandling = Newtonsoft.Json.DefaultValueHandling.Ignore
                });
        }

        /// <summary>
        /// Builds a small modal picker in code: a list of templates sorted by type, an Import
        /// button that requires a selection, and a Cancel button. It returns the selected template,
        /// or null when the dialog is cancelled.
        /// </summary>
        private DocumentTemplate SelectTemplateToImport(List<DocumentTemplate> templates)
        {
            // FindResource throws if "BackgroundMedium" cannot be found, and that exception
            // reaches the import handler's catch.
            Window dialog = new Window
            {
                Title = "Import Template",
                Owner = this,
                WindowStartupLocation = WindowStartupLocation.CenterOwner,
                SizeToContent = SizeToContent.WidthAndHeight,
                ResizeMode = ResizeMode.NoResize,
                Background = (Brush)FindResource("BackgroundMedium")
            };

            ListBox templateList = new ListBox
            {
                Width = 340,
                Height = 260,
                ItemsSource = templates.OrderBy(x => x.StoryboardType).ToList(),
                Margin = new Thickness(0, 6, 0, 12)
            };

            // Each list row shows only the template's StoryboardType, bound through a TextBlock
            // created by the factory.
            DataTemplate itemTemplate = new DataTemplate(typeof(DocumentTemplate));
            var typeTextFactory = new FrameworkElementFactory(typeof(TextBlock));
            typeTextFactory.SetBinding(TextBlock.TextProperty, new Binding(nameof(DocumentTemplate.StoryboardType)));
            typeTextFactory.SetValue(TextBlock.PaddingProperty, new Thickness(4, 2, 4, 2));
            itemTemplate.VisualTree = typeTextFactory;
            templateList.ItemTemplate = itemTemplate;

            Button importButton = new Button
            {
                Content = "Import",
                IsDefault = true,
                MinWidth = 80,
                Padding = new Thickness(12, 6, 12, 6),
                Margin = new Thickness(0, 0, 8, 0)
            };

            Button cancelButton = new Button
            {
                Content = "Cancel",
                IsCancel = true,
                MinWidth = 80,
                Padding = new Thickness(12, 6, 12, 6)
            };

            // Without a selection, the dialog stays open after an information box.
            importButton.Click += (object s, RoutedEventArgs e) =>
            {
                if (templateList.SelectedItem == null)
                {
                    MessageBox.Show(dialog, "Select a template to import.", "Import Template",
                        MessageBoxButton.OK, MessageBoxImage.Information);
                    return;
                }

                // Setting DialogResult on a window shown with ShowDialog closes it and makes
                // ShowDialog return true.
                dialog.DialogResult = true;
            };

            // A double-click only accepts when something is selected; a double-click on empty
            // space does nothing.
            templateList.MouseDoubleClick += (object s, System.Windows.Input.MouseButtonEventArgs e) =>
            {
                if (templateList.SelectedItem != null)
                {
                    dialog.DialogResult = true;
                }
            };

            StackPanel buttonPanel = new StackPanel
            {
                Orientation = Orientation.Horizontal,
                HorizontalAlignment = HorizontalAlignment.Right
            };
            buttonPanel.Children.Add(importButton);
            buttonPanel.Children.Add(cancelButton);

            StackPanel root = new StackPanel
            {
                Margin = new Thickness(16)
            };
            root.Children.Add(new TextBlock
            {
                Text = "Select the Storyboard template to import.",
                Margin = new Thickness(0, 0, 0, 4)
            });
            root.Children.Add(templateList);
            root.Children.Add(buttonPanel);
            dialog.Content = root;

            // Cancel is an IsCancel button, so it and the window's close box both make ShowDialog
            // return false, giving null here.
            return dialog.ShowDialog() == true ? templateList.SelectedItem as DocumentTemplate : null;
        }


        #endregion

        #region Connector Calls

        /// <summary>
        /// Host refreshes are wrapped so a failing connector call shows its message instead of
        /// escaping the event handler.
        /// </summary>
        private void StoryboardChanged(string sbid)
        {
            try
            {
                ConnectionInformation.RefreshStoryboard(sbid, _connector);


            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message);
            }
        }

        /// <summary>
        /// Active-lesson changes reload the lesson data from the connector.
        /// </summary>
        private void LessonChanged()
        {
            try
            {
                ConnectionInformation.RefreshActiveLesson(_connector);
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message);
            }
        }

        /// <summary>
        /// Lesson data updates use the same refresh as an active-lesson change.
        /// </summary>
        private void LessonDataChanged()
        {
            try
            {
                ConnectionInformation.RefreshActiveLesson(_connector);
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message);
            }
        }
        #endregion

        #region Document Collection / Template Operations


        /// <summary>
        /// Opens a report file. Editor state is reset first, then the file is read, type-checked,
        /// deserialized and installed as both the window's and the shared project, and dirty state
        /// is cleared. Errors are shown here and not rethrown.
        /// </summary>
        private void LoadReport(string filePath)
        {
            try
            {
                // The reset clears every reference to the previous project's collections before
                // the new project replaces it.
                ProjectVariables.ActiveDocumentTemplate = null;
                CurrentDocumentFormatCollection = null;
                CurrentTemplateName = "";
                LayoutSequence.Clear();
                _editorContainer.Content = null;

                string json = _jsonToBinarySaver.LoadFromIrpt(filePath);
                // The type check runs on the raw JSON so no object is created from an unapproved
                // "$type".
                EnsureReportTypes(json);
                ProjectData pd = Newtonsoft.Json.JsonConvert.DeserializeObject<ProjectData>(json, new Newtonsoft.Json.JsonSerializerSettings
                {
                    TypeNameHandling = Newtonsoft.Json.TypeNameHandling.Auto,
                    DefaultValueHandling = Newtonsoft.Json.DefaultValueHandling.Ignore
                });

                //report
                ProjectData reportPath = pd;
                //active project
                CurrentProject = pd;
                ProjectVariables.ProjectData = reportPath;
                // Set after CurrentProject so it writes into the new project. The project then
                // reports the path it was read from, whatever FilePath the JSON held.
                CurrentProjectFilePath = filePath;
                ClearDirty();


                NotifyPropertyChanged("TemplateMenuItems");
                NotifyPropertyChanged("CustomTemplates");
            }
            catch (Exception exc)
            {
                MessageBox.Show(this, "Error loading project.\n\nError: "
                    + exc.Message, "Template Load Error", MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }

        /// <summary>
        /// Null clears the editor and refreshes the name and title. Otherwise the template becomes
        /// the shared active template, its collection is edited, and its tree is built. A "Quiz"
        /// template is labeled "QUIZ".
        /// </summary>
        private void LoadTemplate(DocumentTemplate template)
        {
            try
            {
                if (template == null)
                {
                    ClearActiveTemplate();
                    NotifyPropertyChanged("ReportName");
                    NotifyPropertyChanged("DisplayTitle");
                }
                else
                {

                    ProjectVariables.ActiveDocumentTemplate = template;
                    CurrentDocumentFormatCollection = template.DocumentFormatCollection;
                    CurrentTemplateName = template.StoryboardType.ToUpper();
                    LoadMapCollection(template.DocumentFormatCollection);
                }
            }
            catch (Exception exc)
            {
                MessageBox.Show(this, "Error loading template.\n\nError: "
                    + exc.Message, "Template Load Error", MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }

        /// <summary>
        /// Resets the shared active template, the edited collection and the name, and empties the
        /// tree and editor through LoadMapCollection(null). Preview commands become unavailable
        /// because the collection is now null.
        /// </summary>
        private void ClearActiveTemplate()
        {
            ProjectVariables.ActiveDocumentTemplate = null;
            CurrentDocumentFormatCollection = null;
            CurrentTemplateName = string.Empty;
            LoadMapCollection(null);
        }

        /// <summary>
        /// An empty filePath saves to the project's own FilePath. A non-empty path is a Save As and
        /// becomes the new FilePath once the write succeeds. Any failure is shown and leaves
        /// IsDirty unchanged, which ConfirmSaveDirtyChanges and OnSaveAsClick rely on to detect it.
        /// </summary>
        private void Save(string filePath = "")
        {
            try
            {
                if (IsDirty)
                {
                    Console.WriteLine("App is dirty");
                }

                if (_currentProject == null)
                {
                    MessageBox.Show("No project is loaded.", "Save Failed", MessageBoxButton.OK, MessageBoxImage.Error);
                    return;
                }

                // LastModified is stamped with the local short date and time before serializing,
                // so the saved file carries it.
                _currentProject.LastModified = DateTime.Now.ToShortDateString() + " " + DateTime.Now.ToShortTimeString();
                // Type names are written for polymorphic values, which is what EnsureReportTypes
                // later checks when the file is loaded.
                string projectJson = Newtonsoft.Json.JsonConvert.SerializeObject(_currentProject, new Newtonsoft.Json.JsonSerializerSettings
                {
                    TypeNameHandling = Newtonsoft.Json.TypeNameHandling.Auto
                });
                _jsonToBinarySaver.SaveAsIrpt(projectJson, string.IsNullOrEmpty(filePath) ? _currentProject.FilePath : filePath);

                // The path is updated only after a successful write, so a failed Save As keeps the
                // old path.
                if (!string.IsNullOrEmpty(filePath))
                {
                    CurrentProjectFilePath = filePath;
                }

                ClearDirty();
            }
            catch (Exception ex)
            {
                MessageBox.Show("Failed to save data.\n\nError: " + ex.Message, "Save Failed",
                            MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }


        /// <summary>
        /// Places a file name in the report temp folder, creating the folder if needed.
        /// </summary>
        public string GetTemplateFilePath(string fileName)
        {
            
            return Path.Combine(GetReportTempFolderPath(), fileName);

        }

        /// <summary>
        /// The folder is ReportTemp under the roaming application data folder;
        /// Directory.CreateDirectory makes it on first use.
        /// </summary>
        private string GetReportTempFolderPath()
        {
            string folderPath = Path.Combine(
                Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData),
                "ReportTemp");

            if (!Directory.Exists(folderPath))
            {
                Directory.CreateDirectory(folderPath);
            }

            return folderPath;
        }

        /// <summary>
        /// Prunes preview files: .docx files last written more than ReportTempRetentionDays ago are
        /// deleted, then only the newest ReportTempMaxPreviewFiles remain. With 15 files of which 3
        /// are old, those 3 go, and of the 12 left the 2 oldest go. Errors never reach the preview.
        /// </summary>
        private void CleanupReportTempFolder()
        {
            try
            {
                DirectoryInfo folder = new DirectoryInfo(GetReportTempFolderPath());
                DateTime deleteBefore = DateTime.Now.AddDays(-ReportTempRetentionDays);
                // Sorted newest first, so Skip below keeps the most recently written files.
                List<FileInfo> files = folder.GetFiles("*.docx", SearchOption.TopDirectoryOnly)
                    .OrderByDescending(x => x.LastWriteTime)
                    .ToList();

                foreach (FileInfo fileInfo in files.Where(x => x.LastWriteTime < deleteBefore).ToList())
                {
                    TryDeleteReportTempFile(fileInfo);
                    // Removed from the list whether or not the delete succeeded, so a locked old
                    // file does not count toward the newest-file limit.
                    files.Remove(fileInfo);
                }

                foreach (FileInfo fileInfo in files.Skip(ReportTempMaxPreviewFiles))
                {
                    TryDeleteReportTempFile(fileInfo);
                }
            }
            catch
            {
                // Cleanup should not interfere with report preview/export.
            }
        }

        /// <summary>
        /// Deletes one file and ignores any failure, so one locked file does not stop the rest of
        /// the cleanup.
        /// </summary>
        private void TryDeleteReportTempFile(FileInfo fileInfo)
        {
            try
            {
                fileInfo.Delete();
            }
            catch
            {
                // Skip files that are currently open or locked.
            }
        }

        /// <summary>
        /// Prunes the temp folder, then names a new file as prefix plus local time to the
        /// millisecond, in the form prefix_yyyyMMdd_HHmmss_fff.docx. Two calls within the same
        /// millisecond would get the same name.
        /// </summary>
        public string GetPreviewFilePath(string prefix)
        {
            CleanupReportTempFolder();

            string fileName = string.Format("{0}_{1:yyyyMMdd_HHmmss_fff}.docx",
                prefix,
                DateTime.Now);

            return GetTemplateFilePath(fileName);
        }

        /// <summary>
        /// Shows the progress bar and queues the document build at Background priority. That
        /// priority lets the window render the indicator before the synchronous build occupies the
        /// UI thread. Stage timings are logged, and the bar is hidden in finally whatever the
        /// outcome.
        /// </summary>
        private void PreviewCurrentStoryboard(string path = "")
        {
            LogPreviewStage("click received");
            ProgressBar.Visibility = Visibility.Visible;
            LogPreviewStage("indicator set visible");

            // One-shot Rendering handler: it removes itself on its first call, logging only the
            // first frame drawn after the click.
            EventHandler onFirstFrame = null;
            onFirstFrame = (s, args) =>
            {
                CompositionTarget.Rendering -= onFirstFrame;
                LogPreviewStage("FIRST FRAME RENDERED");
            };
            CompositionTarget.Rendering += onFirstFrame;

            // Let the window show and the spinner paint before doing any work.
            Dispatcher.BeginInvoke(DispatcherPriority.Background, new Action(() =>
            {
                LogPreviewStage("work start");
                try
                {
                    _previewCurrentStoryboard(path);
                }
                catch (Exception ex)
                {
                    string subMessage = ex.InnerException?.Message ?? string.Empty;
                    // When the inner message starts with "the process cannot access the file"
                    // (compared in lower case), a hint about an open preview document is added.
                    string addMessage = subMessage.ToLower().StartsWith("the process cannot access the file")
                        ? "This document may still be open from your last preview."
                        : string.Empty;
                    MessageBox.Show(ex.Message + " " + subMessage + " " + addMessage);
                }
                finally
                {
                    LogPreviewStage("work end");
                    ProgressBar.Visibility = Visibility.Hidden;
                }
            }));
        }

        /// <summary>
        /// Appends a timestamped stage line to preview-timings.log in a folder under local
        /// application data, creating the folder if needed. Any failure is swallowed so logging
        /// cannot break a preview.
        /// </summary>
        private void LogPreviewStage(string stage)
        {
            try
            {
                string logFolder = Path.Combine(
                    Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                    "Sybemex",
                    "Impression",
                    "ReportGenerator");
                Directory.CreateDirectory(logFolder);
                File.AppendAllText(
                    Path.Combine(logFolder, "preview-timings.log"),
                    string.Format("{0:HH:mm:ss.fff}  {1}{2}", DateTime.Now, stage, Environment.NewLine));
            }
            catch { }
        }

        /// <summary>
        /// Storyboard preview needs a project and a collection being edited, and lesson preview
        /// needs only a project. Both are re-evaluated when CurrentDocumentFormatCollection
        /// changes.
        /// </summary>
        private void OnCanPreview(object sender, CanExecuteRoutedEventArgs e)
        {
            e.CanExecute = _currentProject != null && _currentDocumentFormatCollection != null;
        }

        private void OnCanPreviewLesson(object sender, CanExecuteRoutedEventArgs e)
        {
            e.CanExecute = _currentProject != null;
        }



        /// <summary>
        /// Renders the edited template, or only the header and footer, against the host's current
        /// storyboard into a new .docx and opens it. Every failure is rethrown wrapped, for
        /// PreviewCurrentStoryboard to show.
        /// </summary>
        private void _previewCurrentStoryboard(string path = "")
        {
            try
            {
                if (_currentProject == null)
                {
                    throw new Exception("No project loaded.");
                }

                // The mismatch question is asked only when editing a named template other than
                // header or footer, the template is not "ALL", and its name differs from the
                // storyboard's SBType ignoring case. A "QUIZ" template previewed on a "Video"
                // storyboard asks, and No ends the preview.
                if (_currentDocumentFormatCollection != _currentProject.Header && _currentDocumentFormatCollection != _currentProject.Footer && !string.IsNullOrEmpty(CurrentTemplateName) && ConnectionInformation.Storyboard.SBType.ToLower() != CurrentTemplateName.ToLower() && CurrentTemplateName.ToLower() != "all" && MessageBox.Show("The selected Template does not match the current Storyboard type.  Would you like to continue anyway?", "Storyboard Preview", MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.No)
                    return;

                // A caller-supplied path is used as given; otherwise a fresh timestamped file is
                // created after the temp folder is pruned.
                string storyboardPreviewPath = string.IsNullOrEmpty(path) ? GetPreviewFilePath("StoryboardPreview") : path;

                

                // Create writes the package to disk here, so the file exists even if the lesson
                // check below ends the preview early.
                using (WordprocessingDocument document = WordprocessingDocument.Create(storyboardPreviewPath, WordprocessingDocumentType.Document))
                {
                    document.AddMainDocumentPart();

                    // The lesson is refreshed right before rendering, so the media path and lesson
                    // data are current.
                    ConnectionInformation.RefreshActiveLesson(_connector);
                    CoreInformation ci = ConnectionInformation.CoreInfo;
                    if (ci == null || ci.ActiveLesson == null)
                    {
                        MessageBox.Show("Report Generator has lost connection to the active lesson or no lesson exist.  If an active lesson exists, this lost connection could be a result of " +
                            "a long inactive period.  Please save and restart the Report Generator.", "Connection Failure", MessageBoxButton.OK, MessageBoxImage.Warning);
                        return;
                    }

                    // When the header or footer is being edited, a null template is passed;
                    // otherwise the shared active template is rendered.
                    if (_currentDocumentFormatCollection == _currentProject.Header || _currentDocumentFormatCollection == _currentProject.Footer)
                    {
                        ReportDocument.ProcessStoryboard(_currentProject, null, document, ci.ActiveLesson?.MediaPath ?? "");
                    }
                    else
                    {
                        ReportDocument.ProcessStoryboard(_currentProject, ProjectVariables.ActiveDocumentTemplate, document, ci.ActiveLesson?.MediaPath ?? "");
                    }

                    //Remove the last page break to prevent printing a blank page
                    List<Break> allBreaks = document.MainDocumentPart.Document.Body.Descendants<Break>()
                        .Where(b => b.Type != null && b.Type.Value == BreakValues.Page)
                        .ToList();
                    // Only breaks whose Type is Page were collected, so line and column breaks are
                    // kept; the last of them is removed and the main part saved.
                    if (allBreaks.Any())
                    {
                        allBreaks.Last().Remove();
                        document.MainDocumentPart.Document.Save();
                    }



                    document.Save();
                }

                //open document
                Process.Start(new ProcessStartInfo(storyboardPreviewPath) { UseShellExecute = true })?.Dispose();
            }
            catch (Exception ex)
            {
                // The original exception becomes InnerException, whose message the caller's box
                // shows next to this one.
                throw new Exception("Error loading preview document.", ex);
            }


        }

        /// <summary>
        /// Allows the GUI to process actions related to the dispatcher service
        /// </summary>
        private void DoEvents()
        {
            // Invoke at ApplicationIdle blocks until the dispatcher has handled all queued work of
            // higher priority, such as layout and rendering, then runs the empty delegate.
            Dispatcher.Invoke(new Action(delegate
            {
            }), DispatcherPriority.ApplicationIdle);
        }

        /// <summary>
        /// Same queued pattern as the storyboard preview, showing the progress bar until the lesson
        /// document is built or fails, but without timing logs.
        /// </summary>
        private void PreviewLCurrentLesson(string path = "")
        {
            ProgressBar.Visibility = Visibility.Visible;
            // Background priority lets the progress bar render before the lesson document is built
            // on the UI thread.
            this.Dispatcher.BeginInvoke(DispatcherPriority.Background, new Action(() =>
            {
                try
                {
                    _previewLCurrentLesson(path);
                }
                catch (Exception ex)
                {
                    string subMessage = ex.InnerException?.Message ?? string.Empty;
                    string addMessage = subMessage.ToLower().StartsWith("the process cannot access the file") ? "This document may still be open from your last preview." : string.Empty;
                    MessageBox.Show(ex.Message + " " + subMessage + " " + addMessage);
                }
                finally
                {
                    ProgressBar.Visibility = Visibility.Hidden;
                }
            }));
        }

        /// <summary>
        /// Renders the whole active lesson with ReportDocument.ProcessLesson into a new .docx and
        /// opens it. Unlike the storyboard preview, a missing lesson throws instead of showing a
        /// warning.
        /// </summary>
        private void _previewLCurrentLesson(string path = "")
        {
            try
            {
                if (_currentProject == null)
                {
                    throw new Exception("No project loaded.");
                }

                string previewPath = string.IsNullOrEmpty(path) ? GetPreviewFilePath("LessonPreview") : path;

                using (WordprocessingDocument document = WordprocessingDocument.Create(previewPath, WordprocessingDocumentType.Document))
                {
                    document.AddMainDocumentPart();

                    // Refreshing first means a lesson changed in the host since the last event is
                    // still picked up.
                    ConnectionInformation.RefreshActiveLesson(_connector);
                    CoreInformation ci = ConnectionInformation.CoreInfo;
                    if (ci == null || ci.ActiveLesson == null)
                    {
                        // Wrapped by the catch below, so the box reads "Error loading preview
                        // document." followed by this message.
                        throw new Exception("No active Lesson.");
                    }

                    // The whole project is passed, with no single template; choosing among its
                    // templates happens inside ProcessLesson.
                    ReportDocument.ProcessLesson(_currentProject, document, ci.ActiveLesson?.MediaPath ?? "");

                    List<Break> allBreaks = document.MainDocumentPart.Document.Body.Descendants<Break>()
                        .Where(b => b.Type != null && b.Type.Value == BreakValues.Page)
                        .ToList();
                    // As in the storyboard preview, only page-type breaks were collected, and the
                    // last one is removed before saving.
                    if (allBreaks.Any())
                    {
                        allBreaks.Last().Remove();
                        document.MainDocumentPart.Document.Save();
                    }

                    document.Save();
                }

                //open document
                Process.Start(new ProcessStartInfo(previewPath) { UseShellExecute = true })?.Dispose();
            }
            catch (Exception ex)
            {
                // Rethrown wrapped, so PreviewLCurrentLesson can report the inner message and add
                // the hint about an open file.
                throw new Exception("Error loading preview document.", ex);
            }


        }



        #endregion
    }
}
