/*
 * Shows the change-log history of one lesson in a grid, with a text filter, a date-range filter
 * and an export of the visible rows to an Excel workbook. Entries are read from the database's
 * ChangeLogs store into _allEntries, newest first. ApplyFilter rebuilds _filteredEntries, the
 * collection bound to the grid, each time the entries reload or a filter control changes. The
 * window follows StateData's lesson: when the lesson is replaced, it reloads for the new lesson or
 * clears itself, and it unsubscribes from that static event when it closes. Export writes exactly
 * the filtered rows and asks before overwriting an existing file.
 */
using System;
using System.Collections.ObjectModel;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using Impression.DB;
using Impression.Persistence;
using MiniExcelLibs;
using Microsoft.Win32;

namespace ImpressionScribe.Dialogs
{
    public partial class LessonChangeLogWindow : Window
    {
        /// <summary>
        /// Full sorted list for the current lesson; it is not bound to the grid and is only read by
        /// ApplyFilter.
        /// </summary>
        private readonly ObservableCollection<LessonChangeLogEntry> _allEntries = new ObservableCollection<LessonChangeLogEntry>();
        /// <summary>
        /// Bound to the grid; it is cleared and refilled on every filter pass.
        /// </summary>
        private readonly ObservableCollection<LessonChangeLogEntry> _filteredEntries = new ObservableCollection<LessonChangeLogEntry>();
        private readonly ContentDatabase _database;
        /// <summary>
        /// Not readonly because it switches to the new lesson on replacement, and it can become
        /// null then.
        /// </summary>
        private Lesson _lesson;

        public LessonChangeLogWindow(ContentDatabase database, Lesson lesson)
        {
            if (database == null) throw new ArgumentNullException("database");
            if (lesson == null) throw new ArgumentNullException("lesson");

            InitializeComponent();

            _database = database;
            _lesson = lesson;

            dgChangeLog.ItemsSource = _filteredEntries;

            // StateData.LessonReplaced is static, so it would keep this window referenced after
            // closing; the Closed handler removes the subscription.
            StateData.LessonReplaced += OnLessonReplaced;
            Closed += LessonChangeLogWindow_Closed;

            LoadEntries();
        }

        /// <summary>
        /// Handles the case where the active lesson is replaced in StateData.
        /// We switch our internal lesson reference to the new lesson and reload
        /// its change log history.
        /// </summary>
        private void OnLessonReplaced(object sender, EventArgs e)
        {
            // Read on whichever thread raised the event, before the UI work is dispatched.
            Lesson newLesson = StateData.Lesson;

            // Ensure UI updates occur on the dispatcher thread.
            Dispatcher.Invoke(new Action(delegate
            {
                if (newLesson == null)
                {
                    // No lesson is available; clear the view.
                    _lesson = null;
                    _allEntries.Clear();
                    _filteredEntries.Clear();
                    txtStatus.Text = "No lesson selected – change log cleared.";
                }
                else
                {
                    _lesson = newLesson;
                    LoadEntries();
                }
            }));
        }

        private void LessonChangeLogWindow_Closed(object sender, EventArgs e)
        {
            StateData.LessonReplaced -= OnLessonReplaced;
            Closed -= LessonChangeLogWindow_Closed;
        }

        /// <summary>
        /// Clears both lists first, so an early return or an exception leaves an empty grid instead
        /// of the previous lesson's rows. The checks run in order: lesson, lesson ID, then
        /// change-log store.
        /// </summary>
        private void LoadEntries()
        {
            try
            {
                _allEntries.Clear();
                _filteredEntries.Clear();

                if (_lesson == null)
                {
                    txtStatus.Text = "No lesson selected – cannot load change log.";
                    return;
                }

                if (string.IsNullOrWhiteSpace(_lesson.LessonID))
                {
                    txtStatus.Text = "No lesson ID – cannot load change log.";
                    return;
                }

                if (_database.ChangeLogs == null)
                {
                    txtStatus.Text = "Change log support is not available.";
                    return;
                }

                List<LessonChangeLogEntry> entries = _database.ChangeLogs.GetLessonChangeLogs(_lesson.LessonID);
                // A null result from the store is treated as no entries.
                if (entries == null) entries = new List<LessonChangeLogEntry>();

                SetEntries(entries);

                // Reports the filtered count, so with an active filter it can be lower than what
                // was read; for example, 40 read with 5 matching shows "5 entries loaded".
                txtStatus.Text = string.Format("{0} entries loaded for lesson '{1}'.", _filteredEntries.Count, _lesson.LessonID ?? string.Empty);
            }
            catch (Exception ex)
            {
                txtStatus.Text = "Error loading change log.";
                MessageBox.Show(this, "Error loading change log:\n\n" + ex.Message, "Change Log Error", MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }

        /// <summary>
        /// Filters are combined with AND: start date, end date, then a case-insensitive substring
        /// match on any of five text fields. Null checks on the controls let it run even if a
        /// control field is not yet assigned.
        /// </summary>
        private void ApplyFilter()
        {
            string filter = string.Empty;
            if (txtFilter != null && txtFilter.Text != null) filter = txtFilter.Text.Trim();

            _filteredEntries.Clear();

            IEnumerable<LessonChangeLogEntry> query = _allEntries;

            DateTime? startDate = dpStartDate == null ? null : dpStartDate.SelectedDate;
            DateTime? endDate = dpEndDate == null ? null : dpEndDate.SelectedDate;

            if (startDate.HasValue)
            {
                // Only calendar days are compared, so both ends are inclusive whole days; with
                // start and end set to the same day, entries at 09:00 and at 23:59 of that day
                // both pass.
                DateTime startInclusive = startDate.Value.Date;
                query = query.Where(e => e.Timestamp.Date >= startInclusive);
            }

            if (endDate.HasValue)
            {
                DateTime endInclusive = endDate.Value.Date;
                query = query.Where(e => e.Timestamp.Date <= endInclusive);
            }

            if (!string.IsNullOrEmpty(filter))
            {
                // Both the filter and each field are lowered invariantly, so "Title" matches
                // "storyboard title changed".
                string lower = filter.ToLowerInvariant();
                query = query.Where(delegate(LessonChangeLogEntry entry)
                {
                    string u = entry.User ?? string.Empty;
                    string c = entry.ChangeType ?? string.Empty;
                    string p = entry.PropertyName ?? string.Empty;
                    string st = entry.StoryboardTitle ?? string.Empty;
                    string d = entry.Description ?? string.Empty;

                    if (u.ToLowerInvariant().Contains(lower)) return true;
                    if (c.ToLowerInvariant().Contains(lower)) return true;
                    if (p.ToLowerInvariant().Contains(lower)) return true;
                    if (st.ToLowerInvariant().Contains(lower)) return true;
                    if (d.ToLowerInvariant().Contains(lower)) return true;

                    return false;
                });
            }

            // The query is lazy and runs here, after the clear, against the current _allEntries.
            foreach (LessonChangeLogEntry entry in query)
            {
                _filteredEntries.Add(entry);
            }
        }

        private void SetEntries(System.Collections.Generic.IEnumerable<LessonChangeLogEntry> entries)
        {
            _allEntries.Clear();

            // Reversing before the stable descending sort means entries with equal timestamps come
            // out in reverse store order. For example, A then B with the same time becomes B, A,
            // and the sort keeps B, A.
            List<LessonChangeLogEntry> ordered = entries.Reverse().OrderByDescending(e => e.Timestamp).ToList();
            foreach (LessonChangeLogEntry entry in ordered)
            {
                _allEntries.Add(entry);
            }

            // Re-applies the current filter controls, so a reload keeps what the user has
            // filtered.
            ApplyFilter();
        }
        private void OnDateFilterChanged(object sender, SelectionChangedEventArgs e)
        {
            ApplyFilter();
        }

		private void OnChangeLogPreviewMouseWheel(object sender, System.Windows.Input.MouseWheelEventArgs e)
		{
			
			// Route wheel scrolling to the DataGrid's internal ScrollViewer so it scrolls rows/content reliably.
			ScrollViewer scrollViewer = dgChangeLog.Template != null
				? dgChangeLog.Template.FindName("DG_ScrollViewer", dgChangeLog) as ScrollViewer
				: null;
			// Without a ScrollViewer in the template, the event is left for default handling.
			if (scrollViewer == null) return;
			// The original event is marked handled, and a new one is raised directly on the
			// ScrollViewer.
			e.Handled = true;
			scrollViewer.RaiseEvent(new System.Windows.Input.MouseWheelEventArgs(e.MouseDevice, e.Timestamp, e.Delta)
			{
				RoutedEvent = System.Windows.Input.Mouse.MouseWheelEvent,
				Source = scrollViewer
			});
		
		}
		
        private void OnRefreshClick(object sender, RoutedEventArgs e)
        {
            LoadEntries();
        }

        /// <summary>
        /// Exports only the rows currently shown, that is, the filtered entries.
        /// </summary>
        private void OnExportClick(object sender, RoutedEventArgs e)
        {
            try
            {
                if (_filteredEntries == null || _filteredEntries.Count == 0)
                {
                    MessageBox.Show(
                        this,
                        "There are no entries to export.",
                        "Export Change Log",
                        MessageBoxButton.OK,
                        MessageBoxImage.Information);
                    return;
                }

                SaveFileDialog dialog = new SaveFileDialog();
                dialog.Title = "Export Change Log";
                dialog.Filter = "Excel Workbook (*.xlsx)|*.xlsx";
                dialog.FileName = string.Format(
                    "LessonChangeLog_{0}.xlsx",
                    _lesson == null
                        ? "UnknownLesson"
                        : (_lesson.LessonID ?? "UnknownLesson"));
                // The dialog's own overwrite prompt is turned off; the confirmation below replaces
                // it and defaults to No.
                dialog.OverwritePrompt = false;

                bool? dialogResult = dialog.ShowDialog(this);
                if (!dialogResult.GetValueOrDefault())
                    return;

                string filePath = dialog.FileName;
                bool fileExisted = File.Exists(filePath);
                if (fileExisted)
                {
                    MessageBoxResult overwriteResult = MessageBox.Show(
                        this,
                        string.Format(
                            "The file '{0}' already exists.\n\nDo you want to overwrite it?",
                            filePath),
                        "Confirm Overwrite",
                        MessageBoxButton.YesNo,
                        MessageBoxImage.Warning,
                        MessageBoxResult.No);

                    if (overwriteResult != MessageBoxResult.Yes)
                        return;
                }

                // The projection fixes which columns appear and in what order; MiniExcel uses the
                // property names as header cells.
                var exportRows = _filteredEntries
                    .Select(entry => new
                    {
                        Timestamp = entry.Timestamp,
                        User = entry.User,
                        ChangeType = entry.ChangeType,
                        PropertyName = entry.PropertyName,
                        StoryboardID = entry.StoryboardID,
                        StoryboardIdentifier = entry.StoryboardIdentifier,
                        StoryboardTitle = entry.StoryboardTitle,
                        Description = entry.Description
                    })
                    .ToList();

                // The header row is on, and the overwrite flag is true only when the file existed
                // and the user confirmed replacing it.
                MiniExcel.SaveAs(
                    filePath,
                    exportRows,
                    true,
                    "Change Log",
                    ExcelType.XLSX,
                    null,
                    fileExisted);

                txtStatus.Text = string.Format(
                    "Exported {0} entries to '{1}'.",
                    _filteredEntries.Count,
                    filePath);
            }
            catch (Exception ex)
            {
                txtStatus.Text = "Error exporting change log.";
                MessageBox.Show(
                    this,
                    "Error exporting change log:\n\n" + ex.Message,
                    "Export Error",
                    MessageBoxButton.OK,
                    MessageBoxImage.Error);
            }
        }

        private void OnCloseClick(object sender, RoutedEventArgs e)
        {
            Close();
        }
        /// <summary>
        /// Re-filters on every text change.
        /// </summary>
        private void OnFilterTextChanged(object sender, TextChangedEventArgs e)
        {
            ApplyFilter();
        }
    }
}
