/*
 * A WPF control that walks the user through creating a new project, either as an MDB file copied
 * from a bundled template or as a SQL Server catalog made through a connector database. Its
 * properties are bound to the XAML through DataContext = this, and CanCreateProject, HasConnection
 * and HasAuthorization are recomputed whenever a property they depend on raises PropertyChanged.
 * OnCreateProject first protects the open lesson by saving it, probing its database or marking it
 * to be abandoned. It then builds the new database, writes the initial project properties and only
 * after that loads the database into StateData. FinalizeNewProject then creates folders, sets up
 * the viewer, writes the config file, adds the chosen storyboard templates and saves the
 * properties a second time. For SQL projects a BackgroundWorker fills _connectorDB and
 * _connectorIsSuperuser, and both must be set before the SQL path can be enabled.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Xml.Linq;
using System.Text.RegularExpressions;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.ComponentModel;
using Microsoft.Win32;
using Xceed.Wpf.Toolkit;
using MessageBox = Xceed.Wpf.Toolkit.MessageBox;

using Impression.DB;
using Impression.Persistence;
using Impression.Components;
using Impression.Editors.DataEditors;
using ImpressionScribe.Dialogs;

namespace ImpressionScribe.UserControls
{
	public partial class NewProject : UserControl, INotifyPropertyChanged
	{
		/// <summary>
		/// Both events fire at the end of FinalizeNewProject, after the course editor dialog
		/// closes. StoryboardTypesChanged passes a null sender, and DatabaseLoaded passes this
		/// control.
		/// </summary>
		public event EventHandler StoryboardTypesChanged;
		public event EventHandler DatabaseLoaded;

		#region Protected Members
		protected DatabaseTypes _newDatabaseType;
		protected string _catalogName = string.Empty;
		protected string _projectName = string.Empty;
		protected string _projectDescription = string.Empty;
		protected string _projectFolderPath = string.Empty;

		/// <summary>
		/// When true, ApplyCommonLayoutSelection copies the bundled CommonLayout text into
		/// sbGeneral. When false, that key is removed from sbGeneral.
		/// </summary>
		protected bool _includeCommonLayout = true;
		protected bool _useCustomViewer = false;
		protected bool _useCustomProjectProperties = false;

		/// <summary>
		/// The four path fields keep the %PROJECT_ROOT% token. They are stored in the project
		/// properties in that token form, while the Detokenizer-resolved forms are used to create
		/// folders and files on disk.
		/// </summary>
		protected string _viewerFolderPath = @"%PROJECT_ROOT%/Viewer";
		protected string _mediaPath = @"%PROJECT_ROOT%/Media";
		protected string _templatesPath = @"%PROJECT_ROOT%/Viewer/Templates";
		protected string _configFilePath = @"%PROJECT_ROOT%/Viewer/config.json";
		protected string _customProjectPropertiesPath = string.Empty;

		/// <summary>
		/// A null value means there is no SQL connection. The field is set only by
		/// OnReferenceManagerWorkerComplete, and it is cleared again if the connection attempt
		/// fails.
		/// </summary>
		protected SQLConnectorDatabase _connectorDB = null;
		private string _creationStatus = "";
		#endregion
		#region Public Properties and Events
		/// <summary>
		/// The private setter raises PropertyChanged so the bound status text updates each time
		/// OnCreateProject or CheckCurrentProjectAsync moves to a new stage.
		/// </summary>
		public string CreationStatus { get { return _creationStatus; } private set { _creationStatus = value; NotifyPropertyChanged("CreationStatus"); } }

		/// <summary>
		/// Each timeout starts its own Task.Delay after the notice delay has passed, so a database
		/// that never answers is given about 2 + 15 = 17 seconds before the probe returns false.
		/// </summary>
		internal TimeSpan CurrentProjectCheckTimeout = TimeSpan.FromSeconds(15);
		internal TimeSpan CurrentProjectNoticeDelay = TimeSpan.FromSeconds(2);

		DatabaseValidator _dbValidator = new DatabaseValidator();
		/// <summary>
		/// This flag is reset to false at the start of each connection attempt, so a failed or
		/// pending attempt can never leave the SQL path authorized from an earlier result.
		/// </summary>
		bool _connectorIsSuperuser = false;
		/// <summary>
		/// This flag guards against re-entry while OnCreateProject is awaiting, and
		/// CanCreateProject returns false while it is set.
		/// </summary>
		bool _isCreatingProject = false;

		/// <summary>
		/// These two fields are non-null only inside a single OnCreateProject run, after the user
		/// agrees to drop the current lesson. LoadNewProjectDatabase passes them to
		/// DatabaseInitializer.LoadDatabase, and the finally block in OnCreateProject clears them.
		/// </summary>
		ContentDatabase _abandonPreviousDatabase;
		Lesson _abandonPreviousLesson;

		//---------------------------------------------------------------
		// Public Functions / Properties
		//---------------------------------------------------------------
		public NewProject()
		{
			InitializeComponent();

			// The control is its own binding source, so every NotifyPropertyChanged call updates
			// the XAML directly.
			DataContext = this;

			// The storyboard chooser is filled once, at construction, from the system template
			// folder.
			CreateAvailableStoryboardList();
		}

		public DatabaseTypes NewDatabaseType
		{
			get
			{
				return _newDatabaseType;
			}
			set
			{
				_newDatabaseType = value;
				// Choosing SqlServer starts a background connection only when no connector exists
				// yet. If one already exists, the bindings are simply refreshed.
				if (value == DatabaseTypes.SqlServer)
				{
					if (_connectorDB == null)
					{
						//we don't have a valid connection
						AttemptConnection();
					}
					else
					{
						NotifyPropertyChanged("HasAuthorization");
						NotifyPropertyChanged("HasConnection");
					}
				}
				NotifyPropertyChanged("NewDatabaseType");
				NotifyPropertyChanged("CanCreateProject");
			}
		}

		public string CatalogName
		{
			get
			{
				return _catalogName;
			}
			set
			{
				// Every assignment is sanitized, so the getter never returns the raw text. For
				// example, "9 Lives Course" becomes "9_Lives_Course" and then "_9_Lives_Course". A
				// null value throws, because Regex.Replace does not accept null input.
				_catalogName = FixCatalogName(value);
				NotifyPropertyChanged("CatalogName");
				NotifyPropertyChanged("CanCreateProject");
			}
		}

		private string FixCatalogName(string source)
		{
			// Each run of characters other than ASCII letters and digits collapses to a single
			// underscore, so "a - b" becomes "a_b" and not "a___b".
			var fixedName = Regex.Replace(source, @"[^A-Za-z0-9]+", "_");
			// SQL Server catalog names cannot start with a digit
			if (fixedName.Length > 0 && char.IsNumber(fixedName[0]))
				fixedName = "_" + fixedName;
			return fixedName;
		}

		public string ProjectName
		{
			get
			{
				return _projectName;
			}
			set
			{
				_projectName = value;
				NotifyPropertyChanged("ProjectName");
				NotifyPropertyChanged("CanCreateProject");
			}
		}

		public string ProjectDescription
		{
			get
			{
				return _projectDescription;
			}
			set
			{
				_projectDescription = value;
				NotifyPropertyChanged("ProjectDescription");
			}
		}

		public string ProjectFolderPath
		{
			get
			{
				return _projectFolderPath;
			}
			set
			{
				// The four Resolved* properties are computed from this folder, so they are
				// renotified here as well as by their own setters.
				_projectFolderPath = value;
				NotifyPropertyChanged("ProjectFolderPath");
				NotifyPropertyChanged("CanCreateProject");
				NotifyPropertyChanged("ResolvedMediaPath");
				NotifyPropertyChanged("ResolvedViewerFolderPath");
				NotifyPropertyChanged("ResolvedTemplatesPath");
				NotifyPropertyChanged("ResolvedConfigFilePath");
			}
		}
		public string ConfigFilePath
		{
			get
			{
				return _configFilePath;
			}
			set
			{
				_configFilePath = value;
				NotifyPropertyChanged("ConfigFilePath");
				NotifyPropertyChanged("ResolvedConfigFilePath");
			}
		}

		public string ViewerFolderPath
		{
			get
			{
				return _viewerFolderPath;
			}
			set
			{
				_viewerFolderPath = value;
				NotifyPropertyChanged("ViewerFolderPath");
				NotifyPropertyChanged("CanCreateProject");
				NotifyPropertyChanged("ResolvedViewerFolderPath");
			}
		}

		public string MediaPath
		{
			get
			{
				return _mediaPath;
			}
			set
			{
				_mediaPath = value;
				NotifyPropertyChanged("MediaPath");
				NotifyPropertyChanged("ResolvedMediaPath");
			}
		}

		public string TemplatesPath
		{
			get
			{
				return _templatesPath;
			}
			set
			{
				_templatesPath = value;
				NotifyPropertyChanged("TemplatesPath");
				NotifyPropertyChanged("ResolvedTemplatesPath");
			}
		}
		/// <summary>
		/// These values are recomputed on every read and are used only for display. Creation
		/// resolves the same fields through the Detokenizer instead.
		/// </summary>
		public string ResolvedMediaPath => ResolveNewProjectPath(MediaPath);
		public string ResolvedViewerFolderPath => ResolveNewProjectPath(ViewerFolderPath);
		public string ResolvedTemplatesPath => ResolveNewProjectPath(TemplatesPath);
		public string ResolvedConfigFilePath => ResolveNewProjectPath(ConfigFilePath);

		/// <summary>
		/// Worked example: with ProjectFolderPath "C:\Proj\" and path "%PROJECT_ROOT%/Viewer", the
		/// trailing slash is trimmed, the token is replaced to give "C:\Proj/Viewer", and the
		/// result is "C:\Proj\Viewer". A blank path returns empty, and a tokenized path without a
		/// root returns a prompt message instead of a path.
		/// </summary>
		private string ResolveNewProjectPath(string path)
		{
			if (string.IsNullOrWhiteSpace(path))
				return string.Empty;

			if (Regex.IsMatch(path, @"%PROJECT_ROOT%", RegexOptions.IgnoreCase))
			{
				if (string.IsNullOrWhiteSpace(ProjectFolderPath))
					return "Choose a project root folder first";

				// A MatchEvaluator is used instead of a replacement string so that a '$' in the
				// folder path is inserted literally and not read as a substitution pattern.
				path = Regex.Replace(path, @"%PROJECT_ROOT%", (match) => ProjectFolderPath.TrimEnd('\\', '/'), RegexOptions.IgnoreCase);
			}

			return path.Replace('/', '\\');
		}

		public bool IncludeCommonLayout
		{
			get
			{
				return _includeCommonLayout;
			}
			set
			{
				_includeCommonLayout = value;
				NotifyPropertyChanged("IncludeCommonLayout");
			}
		}

		/// <summary>
		/// An MDB project needs a name and a folder, and a SQL project also needs a live connector
		/// whose user is a superuser. A DatabaseTypes value not listed in the switch leaves
		/// returnVal at true. Any exception reads as false, so a binding never fails.
		/// </summary>
		public bool CanCreateProject
		{
			get
			{
				if (_isCreatingProject)
					return false;

				try
				{
					bool returnVal = true;
					switch (NewDatabaseType)
					{
						case DatabaseTypes.Mdb:
							if (this.ProjectName == string.Empty)
								returnVal = false;

							if (this.ProjectFolderPath == string.Empty || this.ProjectFolderPath == null)
								returnVal = false;

							break;
						case DatabaseTypes.SqlServer:
							if (this.ProjectName == string.Empty)
								returnVal = false;

							if (ProjectFolderPath == string.Empty || ProjectFolderPath == null)
								returnVal = false;

							// The earlier checks are kept through the && so that a missing name or
							// folder still disables the button even when the connection is good.
							returnVal = returnVal && HasConnection && _connectorIsSuperuser;
							break;
					}
					return returnVal;
				}
				catch
				{
					return false;
				}
			}
		}

		public bool HasAuthorization
		{
			get
			{
				try
				{
					return HasConnection && _connectorIsSuperuser;
				}
				catch
				{
					return false;
				}
			}
		}

		public bool HasConnection
		{
			get
			{
				return _connectorDB != null;
			}
		}

		public SQLConnectorDatabase ConnectorDB
		{
			get
			{
				return _connectorDB;
			}
		}
		#endregion

		#region INotifyPropertyChanged Event Handling
		public event PropertyChangedEventHandler PropertyChanged;

		/// <summary>
		/// Listeners receive the property name as a string, so each name passed in must match a
		/// public property exactly for its binding to refresh.
		/// </summary>
		protected void NotifyPropertyChanged(string info)
		{
			if (PropertyChanged != null)
			{
				PropertyChanged(this, new PropertyChangedEventArgs(info));
			}
		}
		#endregion

		//---------------------------------------------------------------
		// Private Functions
		//---------------------------------------------------------------
		#region CreateProject
		protected async void OnCreateProject(object sender, RoutedEventArgs e)
		{
			// An async void handler can be clicked again while it is awaiting. This flag makes a
			// second click a no-op until the finally block clears it.
			if (_isCreatingProject)
				return;

			_isCreatingProject = true;
			NotifyPropertyChanged("CanCreateProject");

			try
			{
				CreationStatus = "Preparing to create the project...";
				bool shouldSave = false;
				// The open database and lesson are captured before any await, so the code can
				// later detect whether they were switched while the probe was running.
				var previousDatabase = StateData.Database;
				var previousLesson = StateData.Lesson;

				if (StateData.Database != null && StateData.Lesson != null && StateData.LessonIsEditable)
				{
					var preferences = ImpressionScribe.Properties.Settings.Default.Preferences;
					// When the autosave preference is lessonClosed or storyboardChanged, the
					// lesson is saved without asking. With any other preference, the user chooses
					// between Yes (save), No (abandon) or Cancel.
					if (preferences.AutosaveFrequency == AutoSaveOptions.lessonClosed || preferences.AutosaveFrequency == AutoSaveOptions.storyboardChanged)
						shouldSave = true;
					else
					{
						var result = System.Windows.MessageBox.Show(
							Application.Current.MainWindow,
							"Your lesson may have unsaved changes. Would you like to save before creating the new project?\n\nNo continues without saving the current lesson. Cancel keeps the current project open.",
							"Save Lesson",
							MessageBoxButton.YesNoCancel,
							MessageBoxImage.Question);
						if (result == MessageBoxResult.Cancel)
						{
							CreationStatus = "Project creation canceled.";
							return;
						}
						if (result == MessageBoxResult.Yes)
							shouldSave = true;
						else
						{
							// Abandon only this captured lesson database. The new database must still load successfully first.
							_abandonPreviousDatabase = previousDatabase;
							_abandonPreviousLesson = previousLesson;
						}
					}
				}

				// The probe and save run only when a lesson is open and the user did not already
				// choose to abandon it. Choosing No at the earlier prompt skips this block
				// entirely.
				if (previousDatabase != null && previousLesson != null && _abandonPreviousLesson == null)
				{
					// A MainWindow that already flags the lesson database as unavailable skips the
					// probe and goes straight to the warning. A main window of any other type is
					// treated as available and is probed.
					bool shouldPreserveCurrentWork =
						!(Application.Current.MainWindow is MainWindow mainWindow) ||
						!mainWindow.CurrentLessonDatabaseUnavailable;

					if (shouldPreserveCurrentWork)
						shouldPreserveCurrentWork = await CheckCurrentProjectAsync(previousDatabase, previousLesson);

					// After the await, the control may have been hidden or another database or
					// lesson loaded. Creation stops rather than save or abandon a lesson it no
					// longer matches.
					if (!IsVisible || previousDatabase != StateData.Database || previousLesson != StateData.Lesson)
					{
						CreationStatus = "The current project or lesson changed. Project creation canceled; try again from the intended project.";
						return;
					}

					// An unreachable database cannot be saved to. Choosing Yes marks the captured
					// pair to be abandoned, but the drop only happens if the new database loads
					// successfully.
					if (!shouldPreserveCurrentWork)
					{
						var result = System.Windows.MessageBox.Show(
							Application.Current.MainWindow,
							"The current lesson's database is unavailable or could not be checked. Create the new project without saving that lesson?\n\nIts unsaved changes will be discarded only if the new project opens successfully. The old database lock may remain.\n\nChoose No to keep the current project and preserve your work using File > Dump Lesson XML.",
							"Current Database Unavailable",
							MessageBoxButton.YesNo,
							MessageBoxImage.Warning,
							MessageBoxResult.No);
						if (result != MessageBoxResult.Yes)
						{
							CreationStatus = "Project creation canceled. The current lesson remains open.";
							return;
						}
						_abandonPreviousDatabase = previousDatabase;
						_abandonPreviousLesson = previousLesson;
					}
					else if (shouldSave)
					{
						// A failed save stops creation before any new database is made, so the
						// current work stays open.
						if (!HelperFunctions.SaveLesson(previousLesson))
						{
							CreationStatus = "The current lesson could not be saved. The new project was not created.";
							return;
						}
					}
				}

				CreationStatus = "Creating the project...";
				// Both creators report their own validation errors in message boxes and simply
				// return. The status is then left at "Creating the project...", which the finally
				// block clears.
				switch (NewDatabaseType)
				{
					case DatabaseTypes.Mdb:
						CreateMdbProject();
						break;
					case DatabaseTypes.SqlServer:
						CreateSqlProject();
						break;
				}
			}
			catch (Exception ex)
			{
				CreationStatus = "Project creation failed. See the error message for details.";
				// Only exceptions that escape the save, probe or creator steps reach this handler,
				// because both creators catch their own exceptions.
				DatabaseFailure.Report("create the project", ex);
			}
			finally
			{
				// The status is cleared only when it still shows the in-progress text, so cancel
				// and failure messages stay visible. The abandon fields are reset so a later run
				// cannot inherit them.
				if (CreationStatus == "Creating the project...")
					CreationStatus = "";
				_abandonPreviousDatabase = null;
				_abandonPreviousLesson = null;
				_isCreatingProject = false;
				NotifyPropertyChanged("CanCreateProject");
			}
		}

		/// <summary>
		/// A lesson description read runs on the thread pool and serves as a responsiveness probe.
		/// The method returns true only if that read completes without an exception within the two
		/// waits.
		/// </summary>
		private async Task<bool> CheckCurrentProjectAsync(ContentDatabase database, Lesson lesson)
		{
			CreationStatus = "Checking the current lesson's database before switching projects...";
			var checking = Task.Run(() => database.Lessons.GetDescription(lesson.LessonID, true));
			try
			{
				// After the notice delay a status warning is shown, but the method keeps waiting
				// on the same task.
				if (await Task.WhenAny(checking, Task.Delay(CurrentProjectNoticeDelay)) != checking)
					CreationStatus = "The current database is not responding. Contact IT if needed. Your lesson remains open while this check finishes...";
				// On timeout the probe is left running. The continuation reports its exception
				// only if the probe later faults, and the method returns false so the caller
				// offers to abandon the lesson.
				if (await Task.WhenAny(checking, Task.Delay(CurrentProjectCheckTimeout)) != checking)
				{
					checking.ContinueWith(
						t => DatabaseFailure.Report("check the current project before creating another", t.Exception, false),
						TaskContinuationOptions.OnlyOnFaulted);
					return false;
				}

				// Awaiting the completed task rethrows its exception, which lands in the catch and
				// gives false.
				await checking;
				return true;
			}
			catch (Exception ex)
			{
				DatabaseFailure.Report("check the current project before creating another", ex, false);
				return false;
			}
		}

		/// <summary>
		/// Validation runs in this order: file name, rooted folder, folder existence, template copy
		/// and database validation. Each failure shows a message and returns before StateData is
		/// touched.
		/// </summary>
		protected void CreateMdbProject()
		{
			try
			{
				var fileName = string.Format("{0}.mdb", ProjectName);
				// The file name is ProjectName plus ".mdb", so a name such as "Intro:1" is
				// rejected because ':' is an invalid file-name character.
				if (fileName.IndexOfAny(System.IO.Path.GetInvalidFileNameChars()) >= 0)
				{
					System.Windows.MessageBox.Show("Project name cannot contain invalid characters.", "Invalid Name", MessageBoxButton.OK, MessageBoxImage.Warning);
					return;
				}
				// A relative or empty folder path is not rooted, so it is rejected here before any
				// folder is created.
				if (!System.IO.Path.IsPathRooted(_projectFolderPath))
				{
					MessageBox.Show("The viewer path is invalid", "Invalid Path", MessageBoxButton.OK, MessageBoxImage.Warning);
					return;
				}
				if (!System.IO.Directory.Exists(_projectFolderPath))
				{
					var result = System.Windows.MessageBox.Show("The project folder does not exist. Would you like to create it now?", "Directory Missing", MessageBoxButton.OKCancel, MessageBoxImage.Question);
					if (result == MessageBoxResult.OK)
					{
						try
						{
							System.IO.Directory.CreateDirectory(ProjectFolderPath);
						}
						catch (Exception exc)
						{
							System.Windows.MessageBox.Show(string.Format("Could not create directory: {0}\n\n{1}", ProjectFolderPath, exc.Message), "Folder Create Error", MessageBoxButton.OK, MessageBoxImage.Warning);
							return;
						}
					}
					else
						return;
				}
				var filePath = System.IO.Path.Combine(ProjectFolderPath, fileName);
				if (!System.IO.File.Exists(filePath))
				{
					try
					{
						// The blank database is a copy of "impressionMDB.template" from the
						// application's base directory.
						System.IO.File.Copy(System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "impressionMDB.template"), filePath);
					}
					catch (Exception e)
					{
						System.Windows.MessageBox.Show(string.Format("Error creating database at: {0}\n\n{1}", filePath.ToString(), e.ToString()));
						return;
					}
				}
				else
				{
					MessageBoxResult result = System.Windows.MessageBox.Show("A database already exists in the project folder. Overwrite the existing file", "Question", MessageBoxButton.OKCancel, MessageBoxImage.Question);
					if (result == MessageBoxResult.OK)
					{
						try
						{
							// Overwriting deletes the old file first. If the copy then fails, the
							// folder is left with no database file.
							System.IO.File.Delete(filePath);
							System.IO.File.Copy(System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "impressionMDB.template"), filePath);
						}
						catch (Exception exc)
						{
							System.Windows.MessageBox.Show(string.Format("File operation error. {0}", exc.ToString()));
					 		return;
						}
					}
					else
						return;
				}
				var mdbDB = new MDBContentDatabase(filePath);
				// A copy that does not validate is deleted so that a later run does not hit the
				// overwrite prompt for a broken file.
				if (!mdbDB.Validate(true))
				{
					System.Windows.MessageBox.Show("Database template is corrupt. Please reinstall.");
					System.IO.File.Delete(filePath);
					return;
				}

				// FIXED LOAD ORDER:
				//1) Load project properties
				var projectProps = GetInitialProjectProperties(true);
				//2) Write Project Properties to the database
				mdbDB.Course.SaveProjectProperties(projectProps);
				//3) Now set the database to state data AFTER the ProjectProperties are in the database, before doing anything else
				if (!LoadNewProjectDatabase(mdbDB))
					return;
				//4) Now finalize
				projectProps = mdbDB.Course.GetProjectProperties();
				// Passing false makes the viewer path default to index.html inside the viewer
				// folder instead of asking the user to pick a file.
				FinalizeNewProject(mdbDB, projectProps, false);
			}
			catch (Exception exc)
			{
				System.Windows.MessageBox.Show(exc.Message);
			}
		}
		/// <summary>
		/// Unlike the MDB path, this path needs the connector from AttemptConnection. The catalog
		/// is named by the sanitized CatalogName, and the project name and description are passed
		/// to MakeContentDatabase.
		/// </summary>
		protected void CreateSqlProject()
		{
			try
			{
				if (_connectorDB == null)
				{
					System.Windows.MessageBox.Show("Connect database not found.", "Missing Database", MessageBoxButton.OK, MessageBoxImage.Error);
					return;
				}
				if (!System.IO.Path.IsPathRooted(_projectFolderPath))
				{
					MessageBox.Show("The viewer path is invalid", "Invalid Path", MessageBoxButton.OK, MessageBoxImage.Warning);
					return;
				}
				if (!System.IO.Directory.Exists(_projectFolderPath))
				{
					var result = MessageBox.Show("The project folder does not exist. Would you like to create it now?", "Directory Missing", MessageBoxButton.OKCancel, MessageBoxImage.Question);
					if (result == MessageBoxResult.OK)
					{
						try
						{
							System.IO.Directory.CreateDirectory(ProjectFolderPath);
						}
						catch (Exception exc)
						{
							System.Windows.MessageBox.Show(string.Format("Could not create directory: {0}\n\n{1}", ProjectFolderPath, exc.Message), "Folder Create Error", MessageBoxButton.OK, MessageBoxImage.Warning);
							return;
						}
					}
					else
						return;
				}
				// The connector's own username and password are forwarded, together with the two
				// fixed "impression" arguments, the catalog name, and the project name and
				// description.
				_connectorDB.MakeContentDatabase(_connectorDB.ConnectorUsername, _connectorDB.ConnectorPassword, _catalogName, "impression", "impression", ProjectName, ProjectDescription);
				var sqlDB = _connectorDB.GetContentDatabase(_catalogName);
				if (!sqlDB.Validate(true))
				{
					System.Windows.MessageBox.Show("Database is not valid.");
					return;
				}

				// FIXED LOAD ORDER:
				//1) Load project properties
				var projectProps = GetInitialProjectProperties(false);
				//2) Write Project Properties to the database
				sqlDB.Course.SaveProjectProperties(projectProps);
				//3) Now set the database to state data AFTER the ProjectProperties are in the database, before doing anything else
				if (!LoadNewProjectDatabase(sqlDB))
					return;
				//4) Now finalize (adds templates, paths, viewer stuff, dialogs)
				projectProps = sqlDB.Course.GetProjectProperties();
				// Passing true means the user is asked to pick the viewer's launching HTML file.
				FinalizeNewProject(sqlDB, projectProps, true);
			}
			catch (Exception exc)
			{
				System.Windows.MessageBox.Show(exc.Message, "SQL Error", MessageBoxButton.OK, MessageBoxImage.Error);
			}
		}

		// Project props flow:
		// - bundled default .xml (if present)
		// - ensure REQUIRED root PPCs exist
		// - then apply root-folder sync (general/ProjectRoot)
		// - then apply common layout
		protected PersistedPropertiesCollection GetInitialProjectProperties(bool includeLessonPpc)
		{
			// A null result means either that the bundled file is missing or that it failed to
			// load, and both cases fall back to building the collection in code.
			var projectProps = TryLoadDefaultProjectProperties();

			// Only the MDB path passes true, so only MDB projects get a root "lesson" collection.
			if (projectProps == null)
				projectProps = BuildFallbackProjectProperties(includeLessonPpc);
			else
				EnsureRequiredProjectProperties(projectProps, includeLessonPpc);

			// Root-folder normalization / sync:
			// keep internal copies of project root/path metadata aligned
			// with the project root that the user selected in the wizard
			var general = projectProps.GetPPC("general", null);
			// ProjectRoot is overwritten here even when the bundled XML already contains a value,
			// so it always holds the folder the user chose.
			if (general != null)
			{
				general.SetString("ProjectRoot", _projectFolderPath, EncodingTypes.Base64);
			}

			// This step runs last so that the user's common-layout choice overrides whatever
			// CommonLayout value the bundled defaults carry.
			ApplyCommonLayoutSelection(projectProps);
			return projectProps;
		}

		/// <summary>
		/// A missing file returns null silently. A read or parse error shows a warning before
		/// returning null, so creation continues with the fallback properties.
		/// </summary>
		protected PersistedPropertiesCollection TryLoadDefaultProjectProperties()
		{
			try
			{
				var defaultPropertiesPath = GetDefaultProjectPropertiesPath();
				if (string.IsNullOrWhiteSpace(defaultPropertiesPath))
					return null;
				if (!File.Exists(defaultPropertiesPath))
					return null;

				return LoadProjectPropertiesFromXml(defaultPropertiesPath);
			}
			catch (Exception e)
			{
				System.Windows.MessageBox.Show(
					string.Format("Could not load default ProjectProperties file.\n\nError: {0}", e.Message),
					"Project Properties Load Error",
					MessageBoxButton.OK,
					MessageBoxImage.Warning);
				return null;
			}
		}

		protected void EnsureRequiredProjectProperties(PersistedPropertiesCollection projectProps, bool includeLessonPpc)
		{
			// Only missing collections are added. Existing ones from the bundled XML are kept with
			// their contents unchanged.
			EnsureRootPpc(projectProps, "general");
			EnsureRootPpc(projectProps, "media");
			EnsureRootPpc(projectProps, "export");
			EnsureRootPpc(projectProps, "classification");
			EnsureRootPpc(projectProps, "sbGeneral");
			EnsureRootPpc(projectProps, "templates");
			EnsureRootPpc(projectProps, "canvas");

			if (includeLessonPpc)
				EnsureRootPpc(projectProps, "lesson");

			// Canvas Actions / Display Range / any canvas action tree is intentionally NOT
			// force-created here. It is provided by Defaults\ProjectProperties\ProjectProperties.xml.
		}

		protected void EnsureRootPpc(PersistedPropertiesCollection projectProps, string name)
		{
			// Passing null as the default makes GetPPC report absence, which is used here as the
			// test for whether to add the collection.
			if (projectProps.GetPPC(name, null) == null)
				projectProps.SetPPC(name, new PersistedPropertiesCollection(name), EncodingTypes.Base64);
		}

		protected string GetDefaultProjectPropertiesPath()
		{
			return System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Defaults", "ProjectProperties", "ProjectProperties.xml");
		}

		protected string GetDefaultCommonLayoutPath()
		{
			return System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Defaults", "ProjectProperties", "CommonLayout.xml");
		}

		protected PersistedPropertiesCollection LoadProjectPropertiesFromXml(string filePath)
		{
			string xml = File.ReadAllText(filePath);
			// The XML text is parsed by PersistedPropertiesCollection.FromXml, and any exception
			// it throws propagates to TryLoadDefaultProjectProperties.
			return PersistedPropertiesCollection.FromXml(xml);
		}

		/// <summary>
		/// This builds the same root collections that EnsureRequiredProjectProperties requires, and
		/// additionally builds the default canvas action tree, which the bundled XML is otherwise
		/// expected to supply.
		/// </summary>
		protected PersistedPropertiesCollection BuildFallbackProjectProperties(bool includeLessonPpc)
		{
			var projectProps = new PersistedPropertiesCollection("ProjectProperties");
			projectProps.SetPPC("general", new PersistedPropertiesCollection("general"), EncodingTypes.Base64);
			projectProps.SetPPC("media", new PersistedPropertiesCollection("media"), EncodingTypes.Base64);
			projectProps.SetPPC("export", new PersistedPropertiesCollection("export"), EncodingTypes.Base64);
			projectProps.SetPPC("classification", new PersistedPropertiesCollection("classification"), EncodingTypes.Base64);
			projectProps.SetPPC("sbGeneral", new PersistedPropertiesCollection("sbGeneral"), EncodingTypes.Base64);
			projectProps.SetPPC("templates", new PersistedPropertiesCollection("templates"), EncodingTypes.Base64);
			projectProps.SetPPC("canvas", new PersistedPropertiesCollection("canvas"), EncodingTypes.Base64);
			if (includeLessonPpc)
				projectProps.SetPPC("lesson", new PersistedPropertiesCollection("lesson"), EncodingTypes.Base64);

			// The two collections are read back by name so that the canvas actions and ProjectRoot
			// are written into the collections stored under the root.
			var general = projectProps.GetPPC("general", new PersistedPropertiesCollection("general"));
			var canvasPpc = projectProps.GetPPC("canvas", new PersistedPropertiesCollection("canvas"));

			CreateDefaultCanvasActions(canvasPpc);

			general.SetString("ProjectRoot", _projectFolderPath, EncodingTypes.Base64);
			return projectProps;
		}

		protected void ApplyCommonLayoutSelection(PersistedPropertiesCollection projectProps)
		{
			// With no sbGeneral collection there is nowhere to store the layout, so nothing is
			// added or removed.
			var sbGeneral = projectProps.GetPPC("sbGeneral", null);
			if (sbGeneral == null)
				return;

			if (!IncludeCommonLayout)
			{
				sbGeneral.Remove("CommonLayout");
				return;
			}

			// An empty result means the file was missing, had no CommonLayout stringProp or failed
			// to load. In each case a warning has already been shown, and the key is removed
			// instead of being stored empty.
			var commonLayout = TryLoadDefaultCommonLayout();
			if (string.IsNullOrWhiteSpace(commonLayout))
			{
				sbGeneral.Remove("CommonLayout");
				return;
			}

			sbGeneral.SetString("CommonLayout", commonLayout, EncodingTypes.Base64);
		}

		protected string TryLoadDefaultCommonLayout()
		{
			try
			{
				var filePath = GetDefaultCommonLayoutPath();
				if (string.IsNullOrWhiteSpace(filePath) || !File.Exists(filePath))
				{
					System.Windows.MessageBox.Show(
						"The default CommonLayout file could not be found. The new project will be created without common layout controls.",
						"Common Layout Missing",
						MessageBoxButton.OK,
						MessageBoxImage.Warning);
					return string.Empty;
				}

				// Two shapes are accepted: a file whose root is the stringProp itself, or any file
				// with such an element somewhere below the root. The name attribute is compared
				// without regard to case, and the first match wins.
				var root = XElement.Load(filePath);
				XElement propElement = null;

				if (root.Name.LocalName == "stringProp" &&
					string.Equals((string)root.Attribute("name"), "CommonLayout", StringComparison.OrdinalIgnoreCase))
				{
					propElement = root;
				}
				else
				{
					propElement = root.Descendants("stringProp")
						.FirstOrDefault(p => string.Equals((string)p.Attribute("name"), "CommonLayout", StringComparison.OrdinalIgnoreCase));
				}

				if (propElement == null)
				{
					System.Windows.MessageBox.Show(
						"The default CommonLayout file does not contain a CommonLayout stringProp. The new project will be created without common layout controls.",
						"Common Layout Invalid",
						MessageBoxButton.OK,
						MessageBoxImage.Warning);
					return string.Empty;
				}

				// Value returns the concatenated text content of the element, and that text is
				// what goes into sbGeneral.
				return propElement.Value;
			}
			catch (Exception e)
			{
				System.Windows.MessageBox.Show(
					string.Format("Could not load the default CommonLayout file. The new project will be created without common layout controls.\n\nError: {0}", e.Message),
					"Common Layout Load Error",
					MessageBoxButton.OK,
					MessageBoxImage.Warning);
				return string.Empty;
			}
		}

		/// <summary>
		/// The abandon fields tell the initializer which lesson it may drop. StateData.Database
		/// changes only on DatabaseLoadResults.Success, and on any other result the old database
		/// stays current.
		/// </summary>
		protected bool LoadNewProjectDatabase(ContentDatabase db)
		{
			if (DatabaseInitializer.LoadDatabase(db, _abandonPreviousDatabase, _abandonPreviousLesson) == DatabaseLoadResults.Success)
			{
				StateData.Database = db;
				return true;
			}
			System.Windows.MessageBox.Show(
				Application.Current.MainWindow,
				string.Format("Error creating project.\n\nError: {0}", DatabaseInitializer.StatusMessage),
				"Database Load Error",
				MessageBoxButton.OK,
				MessageBoxImage.Error);
			return false;
		}

		/// <summary>
		/// The order is: paths and viewer settings, the in-memory collection, storyboard templates,
		/// a database save, then a second in-memory reload. The success message, popup dismissal
		/// and modal course editor follow, and the events fire only after that dialog closes.
		/// </summary>
		protected void FinalizeNewProject(ContentDatabase db, PersistedPropertiesCollection projectProps, bool promptForViewerFile)
		{
			// Update paths/config/viewer settings only.
			ApplyProjectPathsAndViewerSettings(db, projectProps, promptForViewerFile);

			// Apply project properties to the current database.
			ProjectProperties.SetCollection(projectProps);

			// Templates are added to the same collection that was just handed to
			// ProjectProperties.SetCollection. They are then persisted by the save that follows.
			AddSelectedStoryboardTemplates(projectProps);
			db.Course.SaveProjectProperties(projectProps);

			// Reload in-memory project properties after all saved updates are complete.
			ProjectProperties.SetCollection(projectProps);
			StateData.ProjectProps = projectProps;

			System.Windows.MessageBox.Show("Project creation succesful.");
			// The success popup is dismissed before the course editor opens, so the modal dialog
			// is not shown over the wizard popup.
			Fluent.PopupService.RaiseDismissPopupEvent(this, Fluent.DismissPopupMode.Always, Fluent.DismissPopupReason.Undefined);

			var dialog = new CourseEditorDialog();
			dialog.ShowDialog();

			StoryboardTypesChanged?.Invoke(null, EventArgs.Empty);
			DatabaseLoaded?.Invoke(this, EventArgs.Empty);
		}

		/// <summary>
		/// Folder creation failures only show warnings and never stop creation. The PPCs store the
		/// token paths, while the folders, the zip extraction and the config file use the
		/// detokenized paths.
		/// </summary>
		protected void ApplyProjectPathsAndViewerSettings(ContentDatabase db, PersistedPropertiesCollection projectProps, bool promptForViewerFile)
 		{
			var generalPpc = projectProps.GetPPC("general", null);
			var mediaPpc = projectProps.GetPPC("media", null);
			var exportPpc = projectProps.GetPPC("export", null);
	
			var detokenizer = new Detokenizer(db);
			var detokenizedMediaFolder = detokenizer.DetokenizePath(_mediaPath);
			try
			{
				// An empty detokenized path skips folder creation, but MediaPath is still stored.
				if (!string.IsNullOrEmpty(detokenizedMediaFolder) && !System.IO.Directory.Exists(detokenizedMediaFolder))
					System.IO.Directory.CreateDirectory(detokenizedMediaFolder);
			}
			catch (Exception e)
			{
				System.Windows.MessageBox.Show(string.Format("Error creating media folder.\n\nPath: {0}\n\nError: {1}", detokenizedMediaFolder, e.Message), "Error", MessageBoxButton.OK, MessageBoxImage.Warning);
			}
			if (mediaPpc != null)
				mediaPpc.SetString("MediaPath", _mediaPath, EncodingTypes.Base64);

			var detokenizedViewerFolder = detokenizer.DetokenizePath(_viewerFolderPath);
			try
			{
				if (!string.IsNullOrEmpty(detokenizedViewerFolder) && !System.IO.Directory.Exists(detokenizedViewerFolder))
					System.IO.Directory.CreateDirectory(detokenizedViewerFolder);
			}
			catch (Exception e)
			{
				System.Windows.MessageBox.Show(string.Format("Error creating viewer folder.\n\nPath: {0}\n\nError: {1}", detokenizedViewerFolder, e.Message), "Error", MessageBoxButton.OK, MessageBoxImage.Warning);
			}
			if (exportPpc != null)
				exportPpc.SetString("OtherSource", _viewerFolderPath, EncodingTypes.Base64);

			if (generalPpc != null)
			{
				// The zip is offered only when the viewer folder exists and has no files directly
				// inside it. Subfolders are not counted, and a missing folder goes to the else
				// branch.
				if (System.IO.Directory.Exists(detokenizedViewerFolder) && System.IO.Directory.GetFiles(detokenizedViewerFolder).Length == 0)
				{
					var dialog = new SelectViewerFileDialog();
					dialog.ShowDialog();
					if (dialog.DialogResult.GetValueOrDefault())
					{
						try
						{
							// ExtractToDirectory throws if an entry's file already exists in the
							// folder. That exception lands in the catch below as an extraction
							// warning.
							using (ZipArchive archive = ZipFile.Open(dialog.FilePath, ZipArchiveMode.Read))
								archive.ExtractToDirectory(detokenizedViewerFolder);

							// The SQL path asks for the launch file. The MDB path stores
							// Path.Combine of the token path, which gives
							// "%PROJECT_ROOT%/Viewer\index.html" for the default viewer path.
							if (promptForViewerFile)
							{
								MessageBox.Show("Select the launching html file for the viewer.", "Select File", MessageBoxButton.OK, MessageBoxImage.Information);
					
								var openDialog = new OpenFileDialog()
								{
									Filter = "HTML files (*.html)|*.html|HTM files (*.htm)|*.htm|All files (*.*)|*.*",
									InitialDirectory = detokenizedViewerFolder,
									CheckFileExists = true
								};
								// The picked file is stored as an absolute path, not in token
								// form. If the picker is cancelled, ViewerPath is left as it was,
								// while SupportsPreview is still set below.
								if (openDialog.ShowDialog().GetValueOrDefault())
									generalPpc.SetString("ViewerPath", openDialog.FileName, EncodingTypes.Base64);
							}
							else
								generalPpc.SetString("ViewerPath", System.IO.Path.Combine(_viewerFolderPath, "index.html"), EncodingTypes.Base64);

							// This line is reached only when extraction succeeds. A failed
							// extraction leaves SupportsPreview unset.
							generalPpc.SetBoolean("SupportsPreview", true, EncodingTypes.Base64);
						}
						catch (Exception e)
						{
							MessageBox.Show(string.Format("Extracting viewer zip file failed.\n\nError {0}", e.Message), "Extraction Failed", MessageBoxButton.OK, MessageBoxImage.Warning);
						}
					}
				}
				else
				{
					if (promptForViewerFile)
					{
						// Answering Yes sets SupportsPreview even when the file picker is then
						// cancelled. Answering No leaves both ViewerPath and SupportsPreview
						// untouched.
						var result = MessageBox.Show("Would you like to select the launching html file for the viewer?", "Select File", MessageBoxButton.YesNo, MessageBoxImage.Question);
						if (result == MessageBoxResult.Yes)
						{
							var dialog = new OpenFileDialog()
							{
								Filter = "HTML files (*.html)|*.html|HTM files (*.htm)|*.htm|All files (*.*)|*.*",
								InitialDirectory = detokenizedViewerFolder,
								CheckFileExists = true,
								Title = "Select Main HTML File."
							};
							if (dialog.ShowDialog().GetValueOrDefault())
								generalPpc.SetString("ViewerPath", dialog.FileName, EncodingTypes.Base64);
							generalPpc.SetBoolean("SupportsPreview", true, EncodingTypes.Base64);
						}
					}
					else
					{
						// This branch runs for MDB projects whose viewer folder is missing or
						// already holds files. It sets the index.html default without extracting a
						// zip.
						generalPpc.SetString("ViewerPath", System.IO.Path.Combine(_viewerFolderPath, "index.html"), EncodingTypes.Base64);
						generalPpc.SetBoolean("SupportsPreview", true, EncodingTypes.Base64);
					}
				}

				var detokenizedTemplateFolder = detokenizer.DetokenizePath(_templatesPath);
				try
				{
					if (!string.IsNullOrEmpty(detokenizedTemplateFolder) && !System.IO.Directory.Exists(detokenizedTemplateFolder))
						System.IO.Directory.CreateDirectory(detokenizedTemplateFolder);
				}
				catch (Exception e)
				{
					System.Windows.MessageBox.Show(string.Format("Error creating templates folder.\n\nPath: {0}\n\nError: {1}", detokenizedTemplateFolder, e.Message), "Error", MessageBoxButton.OK, MessageBoxImage.Warning);
				}
				generalPpc.SetString("TemplatePath", _templatesPath, EncodingTypes.Base64);

				// The config JSON is built from projectProps as they stand at this point, which is
				// before ConfigPath and the storyboard templates are written to them.
				var detokenizedConfigFilePath = detokenizer.DetokenizePath(_configFilePath);
				try
				{
					if (!string.IsNullOrEmpty(detokenizedConfigFilePath))
						System.IO.File.WriteAllText(detokenizedConfigFilePath, GetConfigurationString(projectProps));
				}
				catch (Exception e)
				{
					System.Windows.MessageBox.Show(string.Format("Error creating configuration file.\n\nPath: {0}\n\nError: {1}", detokenizedConfigFilePath, e.Message), "Error", MessageBoxButton.OK, MessageBoxImage.Warning);
				}

				generalPpc.SetString("ConfigPath", _configFilePath, EncodingTypes.Base64);
			}
		}

		/// <summary>
		/// The layouts are purged before the loop. StoryboardTypes is reread on every pass, so
		/// titles added earlier in the same loop count as existing. Without both templates and
		/// general collections nothing is added.
		/// </summary>
		protected void AddSelectedStoryboardTemplates(PersistedPropertiesCollection projectProps)
		{
			var templatesPpc = projectProps.GetPPC("templates", null);
			var generalPpc = projectProps.GetPPC("general", null);

			if (templatesPpc == null || generalPpc == null)
				return;

			var templates = GetSelectedStoryboardTypes();
			LayoutManager.Purge();
			foreach (var storyboardItem in templates)
			{
				var title = storyboardItem.Title;
				var templateTypes = generalPpc.GetString("StoryboardTypes", "");
				var strippedTemplateTypes = templateTypes.Trim(';');
				List<string> typesList = new List<string>();
				if (!string.IsNullOrWhiteSpace(strippedTemplateTypes))
					typesList = new List<string>(strippedTemplateTypes.Split(';'));
				if (!typesList.Contains(title, StringComparer.OrdinalIgnoreCase))
				{
					// Worked example: with "A;B;" stored and the title "C", trimming gives "A;B"
					// and the stored value becomes "A;B;C;". An empty store gives ";C;".
					templateTypes = strippedTemplateTypes + ";" + title + ";";
					generalPpc.SetString("StoryboardTypes", templateTypes, EncodingTypes.Base64);
				}
				else
				{
					// An existing type name triggers a prompt only if a template collection of
					// that name also exists. Answering No skips the layout, the template and the
					// description.
					if (templatesPpc.Contains(title))
					{
						var result = System.Windows.MessageBox.Show(string.Format("The Storyboard type: {0} already exists. Would you like to overwite the current version?", title), "Layout Exists", MessageBoxButton.YesNo, MessageBoxImage.Question);
						if (result == MessageBoxResult.No)
							continue;
					}
				}

				// Tabs and line breaks are stripped, and then the layout is reparsed and written
				// without formatting so that the stored layout is a single line. If parsing fails,
				// the stripped text is stored as it is.
				var layout = Regex.Replace(storyboardItem.Layout ?? "", @"\t|\n|\r", "");
				try
				{
					layout = System.Xml.Linq.XElement.Parse(layout).ToString(System.Xml.Linq.SaveOptions.DisableFormatting);
				}
				catch (Exception e)
				{
					Console.WriteLine("Could not parse layout XML.  Data will be saved with some formatting.\n\nError: " + e.Message);
				}
				var layoutDefinition = new LayoutDefinition(title, layout);
				LayoutManager.AddLayout(layoutDefinition);

				// A fresh, empty collection is set under the title before Layout and the optional
				// Description are written to it.
				templatesPpc.SetPPC(title, new PersistedPropertiesCollection(title), EncodingTypes.Base64);
				var templatePpc = templatesPpc.GetPPC(title, new PersistedPropertiesCollection("properties"));

				templatePpc.SetString("Layout", layout, EncodingTypes.Base64);

				if (!string.IsNullOrEmpty(storyboardItem.Description))
					templatePpc.SetString("Description", storyboardItem.Description, EncodingTypes.Base64);
			}
		}

		protected string GetConfigurationString(PersistedPropertiesCollection projectProperties)
		{
			var config = new ViewerConfiguration(projectProperties);
			return config.ToJson();
		}

		/// <summary>
		/// This builds seven canvas actions with the same pattern: editor markup is named through
		/// propertyName and caption, wrapped in an Action element, stored as "layout" with the same
		/// CanvasElements value, and added under a key that can differ from the collection's own
		/// name.
		/// </summary>
		protected void CreateDefaultCanvasActions(PersistedPropertiesCollection canvasPPC)
		{
			// The Actions collection is reused if present. Otherwise it is created and then read
			// back by name so that the actions are added to the stored copy.
			var actionsPpc = canvasPPC.GetPPC("Actions", null);
			if (actionsPpc == null)
			{
				canvasPPC.SetPPC("Actions", new PersistedPropertiesCollection("Actions"), EncodingTypes.Base64);
				actionsPpc = canvasPPC.GetPPC("Actions", new PersistedPropertiesCollection("Actions"));
			}

			var actionDefaults = new PersistedPropertiesCollection("Display Range");
			actionDefaults.SetInt("CanvasElements", 127, EncodingTypes.Base64);
			var innerDRXml = new XElement("Action");
			// XElement.Parse throws on the empty string that GetMarkUpForPropertyType returns for
			// unknown types, so each action here must use a type that has markup.
			var r1 = XElement.Parse(GetMarkUpForPropertyType((int)PropertyEditorTypes.DisplayRange));
			r1.SetAttributeValue("propertyName", "Range");
			r1.SetAttributeValue("caption", "Display Range");
			innerDRXml.Add(r1);
			// For example, the stored layout is the formatted XML of an Action element containing
			// <StoryboardRange propertyName="Range" caption="Display Range" />.
			actionDefaults.SetString("layout", innerDRXml.ToString(), EncodingTypes.Base64);
			actionsPpc.SetPPC("DisplayRange", actionDefaults, EncodingTypes.Base64);

			var acNarration = new PersistedPropertiesCollection("Narration");
			acNarration.SetInt("CanvasElements", 127, EncodingTypes.Base64);
			var innerNXml = new XElement("Action");
			// Narration and Play Sound both use the Audio markup and differ only in propertyName
			// and caption.
			var n1 = XElement.Parse(GetMarkUpForPropertyType((int)PropertyEditorTypes.Audio));
			n1.SetAttributeValue("propertyName", "Narration");
			n1.SetAttributeValue("caption", "Narration");
			innerNXml.Add(n1);
			acNarration.SetString("layout", innerNXml.ToString(), EncodingTypes.Base64);
			actionsPpc.SetPPC("Narration", acNarration, EncodingTypes.Base64);

			var acHyperLink = new PersistedPropertiesCollection("HyperLink");
			acHyperLink.SetInt("CanvasElements", 127, EncodingTypes.Base64);
			var innerHXml = new XElement("Action");
			var h1 = XElement.Parse(GetMarkUpForPropertyType((int)PropertyEditorTypes.Url));
			h1.SetAttributeValue("propertyName", "HyperLink");
			h1.SetAttributeValue("caption", "HyperLink");
			innerHXml.Add(h1);
			acHyperLink.SetString("layout", innerHXml.ToString(), EncodingTypes.Base64);
			actionsPpc.SetPPC("HyperLink", acHyperLink, EncodingTypes.Base64);

			var acSoundPlayback = new PersistedPropertiesCollection("Play Sound");
			acSoundPlayback.SetInt("CanvasElements", 127, EncodingTypes.Base64);
			var innerSPXml = new XElement("Action");
			var sp1 = XElement.Parse(GetMarkUpForPropertyType((int)PropertyEditorTypes.Audio));
			sp1.SetAttributeValue("propertyName", "Sound");
			sp1.SetAttributeValue("caption", "Play Sound");
			innerSPXml.Add(sp1);
			acSoundPlayback.SetString("layout", innerSPXml.ToString(), EncodingTypes.Base64);
			actionsPpc.SetPPC("PlaySound", acSoundPlayback, EncodingTypes.Base64);

			var acPopupGraphic = new PersistedPropertiesCollection("Popup Graphic");
			acPopupGraphic.SetInt("CanvasElements", 127, EncodingTypes.Base64);
			var innerPGXml = new XElement("Action");
			var pg1 = XElement.Parse(GetMarkUpForPropertyType((int)PropertyEditorTypes.Graphic));
			pg1.SetAttributeValue("propertyName", "Graphic");
			pg1.SetAttributeValue("caption", "Popup Graphic");
			innerPGXml.Add(pg1);
			acPopupGraphic.SetString("layout", innerPGXml.ToString(), EncodingTypes.Base64);
			actionsPpc.SetPPC("PopupGraphic", acPopupGraphic, EncodingTypes.Base64);

			var acPopupText = new PersistedPropertiesCollection("Popup Text");
			acPopupText.SetInt("CanvasElements", 127, EncodingTypes.Base64);
			var innerPTXml = new XElement("Action");
			var pt1 = XElement.Parse(GetMarkUpForPropertyType((int)PropertyEditorTypes.MultiLineText));
			pt1.SetAttributeValue("propertyName", "Text");
			pt1.SetAttributeValue("caption", "Popup Text");
			innerPTXml.Add(pt1);
			acPopupText.SetString("layout", innerPTXml.ToString(), EncodingTypes.Base64);
			actionsPpc.SetPPC("PopupText", acPopupText, EncodingTypes.Base64);

			var acJumpToStoryboard = new PersistedPropertiesCollection("Destination");
			acJumpToStoryboard.SetInt("CanvasElements", 127, EncodingTypes.Base64);
			var innerJTXml = new XElement("Action");
			var jt1 = XElement.Parse(GetMarkUpForPropertyType((int)PropertyEditorTypes.StoryboardLocation));
			jt1.SetAttributeValue("propertyName", "Destination");
			jt1.SetAttributeValue("caption", "Jump to storyboard");
			innerJTXml.Add(jt1);
			acJumpToStoryboard.SetString("layout", innerJTXml.ToString(), EncodingTypes.Base64);
			actionsPpc.SetPPC("Jump", acJumpToStoryboard, EncodingTypes.Base64);
		}
		#endregion
		#region Extras
		/// <summary>
		/// Copying is recursive and overwrites target files. Each failed file or subfolder shows an
		/// error and the copy continues. A missing source copies nothing, and a missing target is
		/// created.
		/// </summary>
		protected void CopyAll(DirectoryInfo source, DirectoryInfo target)
		{
			if (!Directory.Exists(source.FullName))
				return;
			if (!Directory.Exists(target.FullName))
				Directory.CreateDirectory(target.FullName);

			//Copy Files.
			foreach (FileInfo fi in source.GetFiles())
			{
				try
				{
					fi.CopyTo(Path.Combine(target.ToString(), fi.Name), true);
				}
				catch (Exception exc)
				{
					System.Windows.MessageBox.Show(string.Format("File copy error:\n\n{0}", exc.ToString()));
				}
			}

			//Call the function for each directory we find.
			foreach (DirectoryInfo diSourceSubDir in source.GetDirectories())
			{
				try
				{
					DirectoryInfo nextTargetSubDir =
						target.CreateSubdirectory(diSourceSubDir.Name);
					CopyAll(diSourceSubDir, nextTargetSubDir);
				}
				catch (Exception exc)
				{
					System.Windows.MessageBox.Show(string.Format("File copy error:\n\n{0}", exc.ToString()));
				}
			}
		}


		/// <summary>
		/// This returns layout element templates whose propertyName and caption are blank for the
		/// caller to fill in. OffsetPercentage shares the Position markup, both Instructions types
		/// share one element, and unknown types return an empty string.
		/// </summary>
		protected string GetMarkUpForPropertyType(int propertyType)
		{
			switch (propertyType)
			{
				case (int)PropertyEditorTypes.SingleLineText:
					return @"<TextField propertyName="""" caption="""" spellcheck=""true"" />";
				case (int)PropertyEditorTypes.Url:
					return @"<TextField propertyName="""" caption="""" />";
				case (int)PropertyEditorTypes.MultiLineText:
					return @"<TextField propertyName="""" caption="""" spellcheck=""true"" multiline=""true"" />";
				case (int)PropertyEditorTypes.MultiLineDescription:
					return @"<TextField propertyName="""" caption="""" multiline=""true"" />";
				case (int)PropertyEditorTypes.DropDownList:
					return @"<List propertyName="""" caption=""""></List>";
				case (int)PropertyEditorTypes.MultiSelect:
					return @"<List propertyName="""" caption="""" multiselect=""true""></List>";
				case (int)PropertyEditorTypes.Graphic:
					return @"<Graphic propertyName="""" caption="""" />";
				case (int)PropertyEditorTypes.Video:
					return @"<Video propertyName="""" caption="""" />";
				case (int)PropertyEditorTypes.Audio:
					return @"<Audio propertyName="""" caption="""" />";
				case (int)PropertyEditorTypes.Flash:
					return @"<Flash propertyName="""" caption="""" />";
				case (int)PropertyEditorTypes.Asset:
					return @"<Asset propertyName="""" caption="""" />";
				case (int)PropertyEditorTypes.Checkbox:
					return @"<Checkbox propertyName="""" caption="""" />";
				case (int)PropertyEditorTypes.Number:
					return @"<Number propertyName="""" caption="""" />";
				case (int)PropertyEditorTypes.Offset:
					return @"<Offset propertyName="""" caption="""" />";
				case (int)PropertyEditorTypes.Position:
					return @"<Position propertyName="""" caption="""" />";
				case (int)PropertyEditorTypes.Size:
					return @"<Size propertyName="""" caption="""" />";
				case (int)PropertyEditorTypes.Rectangle:
					return @"<Rectangle propertyName="""" caption="""" />";
				case (int)PropertyEditorTypes.OffsetPercentage:
					return @"<Position propertyName="""" caption="""" />";
				case (int)PropertyEditorTypes.Color:
					return @"<Color propertyName="""" caption="""" />";
				case (int)PropertyEditorTypes.Font:
					return @"<Font />";
				case (int)PropertyEditorTypes.StoryboardLocation:
					return @"<StoryboardLocation propertyName="""" caption="""" />";
				case (int)PropertyEditorTypes.DisplayRange:
					return @"<StoryboardRange propertyName="""" caption="""" />";
				case (int)PropertyEditorTypes.Spacer:
					return @"<Spacer/>";
				case (int)PropertyEditorTypes.Break:
					return @"<SectionBreak/>";
				case (int)PropertyEditorTypes.Instructions:
					return @"<Instructions></Instructions>";
				case (int)PropertyEditorTypes.InstructionsEditor:
					return @"<Instructions></Instructions>";
				case (int)PropertyEditorTypes.SectionTitle:
					return @"<SectionTitle caption="""" />";
				case (int)PropertyEditorTypes.RichTextEditor:
					return @"<TextField propertyName="""" caption="""" spellcheck=""true"" multiline=""true"" richText=""true"" />";
				default:
					return "";
			}
		}
		#endregion

		#region Common Layout
		bool _checkAll = false;
		/// <summary>
		/// The getter is computed from the options and not from the backing field. Setting true
		/// selects every option, while setting false changes no option. With no options, both
		/// CheckAll and CheckNone read true.
		/// </summary>
		public bool CheckAll
		{
			get
			{
				return AllChecked();
			}
			set
			{
				if (value == true)
				{
					foreach (StoryboardChooserOption option in AvailableStoryboardsList.Children)
						option.IsSelected = true;
				}
				_checkAll = value;
				NotifyPropertyChanged("CheckNone");
				NotifyPropertyChanged("CheckAll");
			}
		}

		bool _checkNone = false;
		/// <summary>
		/// This mirrors CheckAll: setting true clears every option, and setting false leaves the
		/// selections as they are.
		/// </summary>
		public bool CheckNone
		{
			get
			{
				return NoneChecked();
			}
			set
			{
				if (value == true)
				{
					foreach (StoryboardChooserOption option in AvailableStoryboardsList.Children)
						option.IsSelected = false;
				}
				_checkNone = value;
				NotifyPropertyChanged("CheckAll");
				NotifyPropertyChanged("CheckNone");
			}
		}

		/// <summary>
		/// Each "*.template" file in the system template folder becomes one chooser option. Files
		/// without a title are skipped. A per-file failure is collected in errors and does not stop
		/// the loop, and a failure to enumerate the folder is only written to the console.
		/// </summary>
		private void CreateAvailableStoryboardList()
		{
			List<TemplateImportErrors> errors = new List<TemplateImportErrors>();
			try
			{
				foreach (var file in Directory.EnumerateFiles(SystemDefaults.SYSTEM_TEMPLATE_FOLDER, "*.template"))
				{
					try
					{
						string fileText = File.ReadAllText(file);
						var templateDocument = new HtmlAgilityPack.HtmlDocument();
						templateDocument.LoadHtml(fileText);

						var title = TemplateParser._getTitle(templateDocument);
						if (string.IsNullOrEmpty(title))
							continue;

						// The layout is cut from the raw text and not taken from the HTML parse.
						// Its Description child, if present, becomes the option's description.
						var layout = ExtractRawLayoutXml(fileText);
						var description = string.Empty;
						if (!string.IsNullOrWhiteSpace(layout))
						{
							var layoutRoot = XElement.Parse(layout);
							var descriptionNode = layoutRoot.Element("Description");
							description = descriptionNode != null ? descriptionNode.Value : "";
						}

						var option = new StoryboardChooserOption(title, layout ?? "", description, true);
						// Each option reports its selection changes back here, so the CheckAll and
						// CheckNone bindings stay in step with clicks on single options.
						option.SelectionChanged += OnOptionSelectionChanged;

						AvailableStoryboardsList.Children.Add(option);
					}
					catch (Exception e)
					{
						errors.Add(new TemplateImportErrors(file, e.Message));
					}
				}
				if (errors.Count > 0)
				{
					string message = string.Empty;
					foreach (var item in errors)
						message = message + "File: " + item.TemplateFilename + "\nError: " + item.Error + "\n\n";
				}
			}
			catch (Exception e)
			{
				Console.WriteLine("Templates not found.\n\nError: " + e.Message);
			}
		}

		/// <summary>
		/// The layout is cut from the first "&lt;Layout" to the first following "&lt;/Layout&gt;",
		/// matched without regard to case. For "x&lt;Layout a='1'&gt;&lt;B/&gt;&lt;/Layout&gt;y"
		/// the result is "&lt;Layout a='1'&gt;&lt;B/&gt;&lt;/Layout&gt;". A missing start tag gives
		/// an empty string, while a missing end tag or invalid XML throws.
		/// </summary>
		private string ExtractRawLayoutXml(string templateText)
		{
			if (string.IsNullOrWhiteSpace(templateText))
				return string.Empty;

			const string layoutStartTag = "<Layout";
			const string layoutEndTag = "</Layout>";

			int startIndex = templateText.IndexOf(layoutStartTag, StringComparison.OrdinalIgnoreCase);
			if (startIndex < 0)
				return string.Empty;

			int endIndex = templateText.IndexOf(layoutEndTag, startIndex, StringComparison.OrdinalIgnoreCase);
			if (endIndex < 0)
				throw new Exception("Closing </Layout> tag not found in template.");

			endIndex += layoutEndTag.Length;
			string rawLayout = templateText.Substring(startIndex, endIndex - startIndex).Trim();

			// Validate that the extracted text is parseable XML.
			System.Xml.Linq.XElement.Parse(rawLayout);

			return rawLayout;
		}

		private bool AllChecked()
		{
			foreach (StoryboardChooserOption option in AvailableStoryboardsList.Children)
			{
				if (!option.IsSelected)
					return false;
			}
			return true;
		}

		private bool NoneChecked()
		{
			foreach (StoryboardChooserOption option in AvailableStoryboardsList.Children)
			{
				if (option.IsSelected)
					return false;
			}
			return true;
		}

		/// <summary>
		/// Selected options are returned in the order they appear in the chooser panel. That order
		/// is also the order in which AddSelectedStoryboardTemplates appends the types.
		/// </summary>
		private List<StoryboardItem> GetSelectedStoryboardTypes()
		{
			List<StoryboardItem> returnVal = new List<StoryboardItem>();
			foreach (StoryboardChooserOption option in AvailableStoryboardsList.Children)
			{
				if (option.IsSelected)
					returnVal.Add(new StoryboardItem() { Title = option.Title, Layout = option.Layout, Description = option.Description });
			}
			return returnVal;
		}

		/// <summary>
		/// Any change to a single option can change both aggregate flags, so both are renotified.
		/// </summary>
		private void OnOptionSelectionChanged(object sender, EventArgs e)
		{
			var ds = (StoryboardChooserOption)sender;
			NotifyPropertyChanged("CheckAll");
			NotifyPropertyChanged("CheckNone");
		}
		#endregion

		#region Connector Interactions
		private void OnRetryConnection(object sender, RoutedEventArgs e)
		{
			AttemptConnection();
		}

		/// <summary>
		/// The busy indicator doubles as the guard against re-entry. The superuser flag is cleared
		/// before the worker starts, so the SQL path stays disabled until the result arrives.
		/// </summary>
		private void AttemptConnection()
		{
			if (_busyIndicator.IsBusy)
				return;

			_connectorIsSuperuser = false;

			_busyIndicator.IsBusy = true;
			using (BackgroundWorker connectorWorker = new BackgroundWorker())
			{
				connectorWorker.DoWork += OnReferenceManagerWorkerDoWork;
				connectorWorker.RunWorkerCompleted += OnReferenceManagerWorkerComplete;
				connectorWorker.RunWorkerAsync();
			}
		}

		/// <summary>
		/// This runs on a background thread. It reads the saved SQL settings JSON, builds and
		/// validates a connector, and returns the connector together with its superuser flag. Any
		/// other outcome sets the result to null, and exceptions travel to the completion handler
		/// through e.Error.
		/// </summary>
		private void OnReferenceManagerWorkerDoWork(object sender, DoWorkEventArgs e)
		{
			var _settings_cs = ImpressionScribe.Properties.Settings.Default.SQLConnectionSettings;
			if (_settings_cs == null)
				e.Result = null;
			var sQLConnectionSettings = SQLConnectionSettings.FromJSON(_settings_cs);
			if (sQLConnectionSettings != null)
			{
				var connectorDB = new SQLConnectorDatabase(sQLConnectionSettings.DataSource, sQLConnectionSettings.Catalog, sQLConnectionSettings.Username, sQLConnectionSettings.Password, sQLConnectionSettings.EncryptConnection, sQLConnectionSettings.TrustServerCertificate);
				if (connectorDB.Validate(true))
				{
					var isSuperuser = connectorDB.IsSuperuser(connectorDB.CurrentUser);
					e.Result = Tuple.Create(connectorDB, isSuperuser);
					return;
				}
			}
			e.Result = null;
		}

		/// <summary>
		/// ExceptionDispatchInfo rethrows the worker's exception with its original stack, so the
		/// catch can report it and clear the connection state. A null result simply leaves the
		/// control without a connection.
		/// </summary>
		private void OnReferenceManagerWorkerComplete(object sender, RunWorkerCompletedEventArgs e)
		{
			try
			{
				if (e.Cancelled)
					return;
				if (e.Error != null)
					System.Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(e.Error).Throw();

				var result = e.Result as Tuple<SQLConnectorDatabase, bool>;
				_connectorDB = result?.Item1;
				_connectorIsSuperuser = result?.Item2 ?? false;

				NotifyPropertyChanged("HasAuthorization");
				NotifyPropertyChanged("HasConnection");
				NotifyPropertyChanged("ConnectorDB");
				NotifyPropertyChanged("CanCreateProject");
			}
			catch (Exception ex)
			{
				_connectorDB = null;
				_connectorIsSuperuser = false;
				DatabaseFailure.Report("connect to the SQL project server", ex);
			}
			finally
			{
				// Clearing the busy flag here re-enables AttemptConnection whether the attempt
				// succeeded, failed or was cancelled.
				_busyIndicator.IsBusy = false;
			}
		}
		#endregion
	}
}
