/*
 * Lists the lock records of a content database and deletes the ones the user selects, with a combo
 * box filter deciding which records show. Each constructor takes the database and lesson from
 * StateData, from StateData and an argument, or from arguments. When a required item is missing it
 * shows a message and arranges to close once loaded; otherwise it sets the owner, builds the UI
 * and binds to itself. GetLocks rebuilds DatabaseLocks from the database's current lock list
 * whenever the filter changes or refresh is pressed. Deletion asks for confirmation, then refuses
 * administrator locks unless the owner is the Course Editor, and refuses this session's own other
 * locks.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Collections.ObjectModel;
using System.ComponentModel;


using Impression.DB;
using Impression.Persistence;

namespace ImpressionScribe.Dialogs
{
	public partial class LockManagerDialog : Window, INotifyPropertyChanged
	{
		private ContentDatabase _currentDatabase = null;
		private Lesson _currentLesson = null;
		/// <summary>
		/// Replaced whole by GetLocks rather than changed in place, so the setter's notification is
		/// what updates the bound list.
		/// </summary>
		private ObservableCollection<DatabaseLockEx> _dbLocks = new ObservableCollection<DatabaseLockEx>();
		private string _directions = "";

		public LockManagerDialog(string directions = "", Window myOwner = null)
		{
			// Check errors

			if (StateData.Database == null)
			{
				MessageBox.Show("No database found.");
				// A window closed before it is shown cannot be shown, so it closes once the caller shows it.
				Loaded += (s, e) => Close();
				return;
			}

			if (StateData.Lesson == null)
			{
				MessageBox.Show("No lesson selected.");
				Loaded += (s, e) => Close();
				return;
			}

			_currentDatabase = StateData.Database;
			_currentLesson = StateData.Lesson;
			Directions = directions;

			// Owner
			if (myOwner != null)
				Owner = myOwner;
			else
				Owner = Application.Current.MainWindow;

			WindowStartupLocation = WindowStartupLocation.CenterOwner;

			InitializeComponent();
			DataContext = this;
		}

		public LockManagerDialog(Lesson lesson, string directions = "", Window myOwner = null)
		{
			// Check errors

			if (StateData.Database == null)
			{
				MessageBox.Show("No database found.");
				Loaded += (s, e) => Close();
				return;
			}

			// The lookup only confirms by ID that the lesson exists in the current database; the
			// lesson object passed in is the one kept.
			var dbLesson = StateData.Database.Lessons.GetLesson(lesson.LessonID);
			if (dbLesson == null)
			{
				MessageBox.Show(string.Format("Lesson not found in Database: {0}.", StateData.Database.Title));
				Loaded += (s, e) => Close();
				return;
			}

			_currentDatabase = StateData.Database;
			_currentLesson = lesson;
			Directions = directions;

			// Owner
			if (myOwner != null)
				Owner = myOwner;
			else
				Owner = Application.Current.MainWindow;

			WindowStartupLocation = WindowStartupLocation.CenterOwner;

			InitializeComponent();
			DataContext = this;
		}

		public LockManagerDialog(ContentDatabase database, Lesson lesson, string directions = "", Window myOwner = null)
		{
			// Check errors
			if (database == null)
			{
				MessageBox.Show("No database found.");
				Loaded += (s, e) => Close();
				return;
			}

			_currentDatabase = database;
			_currentLesson = lesson;
			Directions = directions;

			// Owner
			if (myOwner != null)
				Owner = myOwner;
			else
				Owner = Application.Current.MainWindow;

			WindowStartupLocation = WindowStartupLocation.CenterOwner;

			InitializeComponent();
			DataContext = this;
		}
		// INotifyPropertyChanged
		public event PropertyChangedEventHandler PropertyChanged;

		#region Protected Methods
		protected void NotifyPropertyChanged(String info)
		{
			PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(info));
		}
		#endregion
		#region "Properties"
		public ObservableCollection<DatabaseLockEx> DatabaseLocks
		{
			get { return _dbLocks; }
			set
			{
				_dbLocks = value;
				NotifyPropertyChanged("DatabaseLocks");
			}
		}

		#endregion

		#region "Public methods"
		public string CurrentDatabaseTitle
		{
			// Needs the constructor checks to have passed; their early returns leave
			// _currentDatabase and _currentLesson unset.
			get { return _currentDatabase.Title; }
		}

		public string CurrentLessonTitle
		{
			get { return _currentLesson.Title; }
		}

		public string Username
		{
			get { return SystemInformation.CurrentUser; }
		}

		public string Directions
		{
			get { return _directions; }
			set
			{
				_directions = value;
				NotifyPropertyChanged("Directions");
			}
		}
		#endregion
		#region "Event Handlers"
		private void OnLocksFilterChanged(object sender, RoutedEventArgs e)
		{
			GetLocks();
		}

		private void OnDeleteSelectedLocks(Object sender, RoutedEventArgs e)
		{

			// Issue warning
			LessonLockedDialog unlockWarning = new LessonLockedDialog(this);
			unlockWarning.ShowDialog();
			// Continues only if the warning returned true; closing it any other way yields null or
			// false and nothing is deleted.
			if (!unlockWarning.DialogResult.HasValue || !unlockWarning.DialogResult.Value)
				return;

			try
			{
				if (LocksList.SelectedItems.Count > 0)
				{
					for (int iCounter = 0; iCounter < LocksList.SelectedItems.Count; iCounter++)
					{

						DBLock toRemove = ((DatabaseLockEx)LocksList.SelectedItems[iCounter]).DatabaseLock;

						// An administrator lock met while the owner is not a CourseEditorDialog
						// ends the whole pass. Locks earlier in the selection stay removed, later
						// ones are kept, the list is not refreshed, and DialogResult becomes
						// false.
						if (toRemove.LockType == LessonLockTypes.Administrator && Owner is CourseEditorDialog == false)
						{
							Xceed.Wpf.Toolkit.MessageBox.Show("Administrator locks can only be removed from the Course Editor.", "Deletion Denied", MessageBoxButton.OK, MessageBoxImage.Information);
							try
							{
								DialogResult = false;
							}
							catch (Exception ex)
							{
								MessageBox.Show(ex.Message, " Error");
							}

							return;
						}
						else if (toRemove.LockType != LessonLockTypes.Administrator)
						{
							// This session is identified by StateData's database session ID, not
							// by _currentDatabase.
							if (toRemove.SessionID == StateData.Database.SessionID)
							{
								Xceed.Wpf.Toolkit.MessageBox.Show("You cannot delete the lock from your active lesson.  Please close this lesson in order to unlock it.", "Deletion Denied", MessageBoxButton.OK, MessageBoxImage.Information);

								try
								{
									DialogResult = false;
								}
								catch (Exception ex)
								{
									MessageBox.Show(ex.Message, " Error");
								}
								return;
							}
						}

						// The lock is removed through the database it records rather than through
						// _currentDatabase.
						toRemove.Database.Locks.RemoveLock(toRemove);

						// If the removed lock is the active lesson/write access, update state data
						if (toRemove.Database == StateData.Database)
						{

							if (toRemove.LessonID == StateData.Lesson?.LessonID)
							{
								if (toRemove.LockType == LessonLockTypes.EditLesson)
								{
									if (toRemove.SessionID == StateData.Database.SessionID)
									{
										StateData.InvalidateLessonWriteAccess();
									}
								}
							}

						}

					}
				}



				// Set Return value
				try
				{
					// Reached once every selected lock is removed; on a modal dialog setting
					// DialogResult ends it, and GetLocks then reloads the list anyway.
					DialogResult = true;
				}
				catch (Exception ex)
				{
					MessageBox.Show(ex.Message, " Error");
				}

				GetLocks();
			}
			catch (Exception ex)
			{
				// A failure partway through stops the loop and is shown; locks removed before it
				// stay removed.
				Xceed.Wpf.Toolkit.MessageBox.Show(ex.Message, "", MessageBoxButton.OK, MessageBoxImage.Error);
			}
		}
		private void OnRefreshList(Object sender, RoutedEventArgs e)
		{
			GetLocks();
		}

		private void OnCloseClick(object sender, RoutedEventArgs e)
		{
			Close();
		}

		#endregion
		#region "Private Methods"
		private void GetLocks()
		{
			try
			{
				// Set item source
				if (LocksFilter.SelectedItem == null)
				{
					// With no filter selected, or with no lock collection below, the current list
					// is left as it is.
					return;
				}

				ComboBoxItem selFilter = LocksFilter.SelectedItem as ComboBoxItem;

				if (_currentDatabase.Locks != null)
				{
					System.Collections.ObjectModel.ReadOnlyCollection<Impression.DB.DBLock> lockList = _currentDatabase.Locks.GetLocks();

					ObservableCollection<DatabaseLockEx> dbLocks = new ObservableCollection<DatabaseLockEx>();

					foreach (Impression.DB.DBLock l in lockList)
					{
						// A tag that is missing or not among these cases lets every lock through,
						// as AllLocks does. Example: under MyLocks, a lock whose Username differs
						// from the current user is skipped.
						string tag = selFilter.Tag as string;
						if (tag != null)
							switch (tag)
							{
								case "AllLocks":
									break;
								case "InvalidLocks":
									// InvalidLocks keeps only the locks whose IsValid returns
									// false.
									if (l.IsValid() == true)
										continue;
									break;
								case "LessonLocks":
									if (l.LessonID != _currentLesson.LessonID)
										continue;
									break;
								case "MyLocks":
									if (l.Username != Username)
										continue;
									break;

							}

						dbLocks.Add(new DatabaseLockEx(l));
					}

					DatabaseLocks = dbLocks;
				}
			}
			catch (Exception ex)
			{
				// Failures are reported instead of thrown, and the previous list stays bound.
				DatabaseFailure.Report("refresh the lesson locks", ex);
			}
		}


		#endregion
	}
	/// <summary>
	/// Pairs a lock with its lesson's title and identifier, looked up once when the wrapper is
	/// built, so the list can show lesson names. As plain stored strings, they do not follow later
	/// changes to the lesson.
	/// </summary>
	public class DatabaseLockEx : INotifyPropertyChanged
	{
		protected DBLock _dbLock;
		protected string _lessonTitle = "";
		protected string _lessonIdentifier = "";

		public DatabaseLockEx(DBLock dbLock)
		{
			// The locked lesson may no longer be in the lock's database; its title and identifier then stay empty.
			var lesson = dbLock.Database.Lessons.GetLesson(dbLock.LessonID);
			_lessonTitle = lesson?.Title ?? "";
			_lessonIdentifier = lesson?.Identifier ?? "";

			DatabaseLock = dbLock;
		}

		#region "Properties"
		public DBLock DatabaseLock
		{
			get { return _dbLock; }
			set { _dbLock = value; }
		}

		public string LessonTitle
		{
			get { return _lessonTitle; }
			set
			{
				_lessonTitle = value;
				NotifyPropertyChanged("LessonTitle");
			}
		}

		public string LessonIdentifier
		{
			get { return _lessonIdentifier; }
		}
		#endregion
		// INotifyPropertyChanged
		public event PropertyChangedEventHandler PropertyChanged;
		#region Protected Methods
		protected void NotifyPropertyChanged(String info)
		{
			PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(info));
		}
		#endregion
	}

}
