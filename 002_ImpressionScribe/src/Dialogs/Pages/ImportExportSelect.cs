using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.ComponentModel;
using Impression.DB;
using Impression.Persistence;
using Impression.Components;

namespace ImpressionScribe.Dialogs.Pages
{
	/// <summary>
	/// Interaction logic for ImportExportSelect.xaml
	/// </summary>
	public partial class ImportExportSelect : Page, INotifyPropertyChanged
	{
		private bool _actionIsSelected;
		private ImportExportWizard _importExportWizard;
		/// <summary>
		/// Unkown (-1) until a radio button is checked; the lock and read-only checks treat it like
		/// export and return empty or false.
		/// </summary>
		private SelectedActions _selectedAction = SelectedActions.Unkown;

		public ImportExportSelect(ImportExportWizard importExportWizard)
		{
			InitializeComponent();
			DataContext = this;
			ShowsNavigationUI = false;
			_importExportWizard = importExportWizard;
		}

		/// <summary>
		/// Returns whether or not an import or export action has been selected
		/// </summary>
		public bool ActionSelected
		{
			get { return _actionIsSelected; }
			protected set
			{
				_actionIsSelected = value;
				NotifyPropertyChanged("ActionSelected");
				// The other three getters all depend on the selected action, so each is re-raised
				// to refresh its bindings.
				NotifyPropertyChanged("CanContinue");
				NotifyPropertyChanged("EditingUsername");
				NotifyPropertyChanged("LessonIsReadOnly");
			}
		}

		/// <summary>
		/// Returns whether or not the 'next' button should be available
		/// </summary>
		public bool CanContinue
		{
			get
			{
				if (ActionSelected == false)
					return false;

				if (StateData.Database == null)
					return false;

				if (StateData.Lesson == null)
					return false;

				// Read-only is checked before locks, so a read-only lesson blocks import even when
				// the session holds the edit lock.
				if (LessonIsReadOnly == true)
					return false;

				// If import, lesson can not be opened for writing or reading
				if (_selectedAction == SelectedActions.Import)
				{
					ContentDatabase db = StateData.Database;
					Lesson lesson = StateData.Lesson;
					try
					{
						// An edit lock alone does not block import; it is blocked only when a
						// session other than this one holds a write lock on the lesson.
						if (db.Locks.HasLock(lesson.LessonID, LessonLockTypes.EditLesson))
						{
							if (IsSessionLock(lesson.LessonID, db))
								return true;
							else
								return false;
						}
						else
							return true;
					}
					catch (Exception ex)
					{
						// A getter that shows a message box may show it each time the binding
						// re-reads CanContinue.
						MessageBox.Show(ex.Message);
					}
					return false;
				}
				else if (_selectedAction == SelectedActions.Export)
				{
					// Export reads the lesson without changing it, so locks are not checked for
					// export.
					return true;
				}
				else
					return false;
			}
		}

		/// <summary>
		/// Gets the username of another session that is editing the lesson
		/// that will be imported into
		/// </summary>
		public string EditingUsername
		{
			get
			{
				// Get the datatbase
				if (StateData.Database == null)
					return string.Empty;

				//  Get the lesson
				if (StateData.Lesson == null)
					return string.Empty;

				if (_selectedAction == SelectedActions.Export)
					return string.Empty;

				if (_selectedAction == SelectedActions.Unkown)
					return string.Empty;

				// Do we ahve a write or read lock?
				try
				{
					// This call passes Identifier while the others pass LessonID, so the result
					// depends on how those two properties relate in Lesson.
					DBLock sessionLock = StateData.Database.Locks.GetSessionLock(StateData.Lesson.Identifier, LessonLockTypes.EditLesson);
					// If we hold the edit lock ourselves, show no username
					if (sessionLock != null)
						return string.Empty;

					// returns a user name if someone else has the lock
					string username = GetEditingUsername(StateData.Lesson.LessonID, StateData.Database);
					return username;
				}
				catch
				{
					return string.Empty;
				}
			}
		}

		/// <summary>
		/// Gets whether or not the current lessons will be import into is currently in read or write mode
		/// </summary>
		public bool LessonIsReadOnly
		{
			// Get the datatbase
			get
			{
				if (StateData.Database == null)
					return false;

				//  Get the lesson
				if (StateData.Lesson == null)
					return false;

				if (_selectedAction == SelectedActions.Export)
					return false;

				if (_selectedAction == SelectedActions.Unkown)
					return false;

				// Do we have a write or read lock?
				try
				{
					// Only a read lock held by this session counts here; read locks held by other
					// sessions do not make the lesson read-only.
					DBLock sessionLock = StateData.Database.Locks.GetSessionLock(StateData.Lesson.LessonID, LessonLockTypes.ReadLesson);
					// If we have a lock, say read only
					if (sessionLock != null)
						return true;

					return false;
				}
				catch (Exception ex)
				{
					MessageBox.Show(ex.Message);
					return false;
				}
			}
		}
		#region INotifyPropertyChanged Members

		public event PropertyChangedEventHandler PropertyChanged;

		protected void NotifyPropertyChanged(string info)
		{
			if (PropertyChanged != null)
			{
				PropertyChanged(this, new PropertyChangedEventArgs(info));
			}
		}
		#endregion

		#region Event Handlers

		/// <summary>
		/// Called when a RadioButton is checked
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void OnActionChecked(object sender, RoutedEventArgs e)
		{
			RadioButton cb = sender as RadioButton;
			// Checked is raised only when a button turns on, so this branch always runs; any radio
			// button other than rbImport means export.
			if (cb.IsChecked.Value)
			{
				if (cb == rbImport)
					_selectedAction = SelectedActions.Import;
				else
					_selectedAction = SelectedActions.Export;

				ActionSelected = true;
			}
			return;
		}

		/// <summary>
		/// Called when th next button is clicked
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void OnNextClick(object sender, RoutedEventArgs e)
		{
			if (StateData.Database == null)
			{
				MessageBox.Show("No Database found.");
				return;
			}
			if (StateData.Lesson == null)
			{
				MessageBox.Show("No Lesson found.");
				return;
			}

			// If we are here, we have a valid database and lesson and either import or export is checked
			if (_selectedAction == SelectedActions.Import)
			{
				// Only import marks the wizard for reload, since export leaves the lesson in the
				// database unchanged.
				_importExportWizard.ShouldReload = true;
				ImportSettings importSetting = new ImportSettings(StateData.Database, StateData.Lesson, _importExportWizard);
				this.NavigationService.Navigate(new ImportLessonWizard1(importSetting));
			}
			else if (_selectedAction == SelectedActions.Export)
			{
				_importExportWizard.ShouldReload = false;
				ExportSettings exportSettings = new ExportSettings(StateData.Database, StateData.Lesson);
				this.NavigationService.Navigate(new ExportLessonWizard1(exportSettings));
			}
			else
			{
				MessageBox.Show("Please select an action.");
			}
		}
		#endregion
		#region Private Methods

		public enum SelectedActions
		{
			Unkown = -1,
			Import = 0,
			Export = 1
		}


		/// <summary>
		/// Determines if a lock is a session lock
		/// </summary>
		/// <returns>True if no other session holds a write lock.</returns>
		private bool IsSessionLock(string lessonID, ContentDatabase db = null)
		{
			if (db == null && StateData.Database == null)
				return false;

			if (db == null)
				db = StateData.Database;

			try
			{
				// Starts true, so a lesson with no locks or only this session's write locks counts
				// as a session lock; any lookup failure returns false.
				System.Collections.ObjectModel.ReadOnlyCollection<Impression.DB.DBLock> locks = db.Locks.GetLocks(lessonID);
				bool isSessionLock = true;
				foreach (Impression.DB.DBLock l in locks)
				{
					if (l.IsWriteLock == true && l.SessionID != Impression.DB.SystemInformation.SessionID)
						isSessionLock = false;
				}
				return isSessionLock;
			}
			catch
			{
				return false;
			}
		}

		/// <summary>
		/// Gets the username for the session that currently has an edit lock.
		/// </summary>
		/// <param name="lessonID">The lesson ID.</param>
		/// <param name="db">The DB.</param>
		/// <returns>A username found in the DB.</returns>
		private string GetEditingUsername(string lessonID, ContentDatabase db = null)
		{
			try
			{
				// The database is used without the fallback in IsSessionLock, so a null db throws
				// and the catch returns an empty name.
				System.Collections.Generic.IReadOnlyCollection<Impression.DB.DBLock> locks = db.Locks.GetLocks(lessonID);
				if (locks.Count == 0)
					return string.Empty;

				foreach (Impression.DB.DBLock l in locks)
				{
					// Returns the first other session's write lock in collection order, so only
					// one editor's name is shown even when several hold write locks.
					if (l.IsWriteLock == true && l.SessionID != Impression.DB.SystemInformation.SessionID)
						return l.Username;
				}
				return string.Empty;
			}
			catch
			{
				return string.Empty;
			}
		}

		#endregion
	}
}
