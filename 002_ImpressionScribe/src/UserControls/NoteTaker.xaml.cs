/*
 * Shows, adds and deletes notes for the storyboard set through the Storyboard dependency property,
 * using the database and lesson in StateData. Each operation captures a NotesContext snapshot of
 * those three objects plus a version counter. The database work runs on the thread pool behind a
 * one-slot semaphore, and results are dropped if the snapshot no longer matches the current state.
 * Starting a refresh cancels the previous refresh and bumps the version, which makes every older
 * snapshot stale. A count of pending operations and a write flag drive IsNotesBusy and
 * CanChangeNotes. NotesStatus holds loading and error messages, which replace the empty-list
 * message.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;
using System.ComponentModel;
using Impression.Persistence;
using Impression.DB;

namespace ImpressionScribe.UserControls
{
    /// <summary>
    /// Interaction logic for NoteTaker.xaml
    /// </summary>
    public partial class NoteTaker : UserControl, INotifyPropertyChanged
    {
        /// <summary>
        /// Belongs to the most recent refresh and is cancelled when the next refresh starts. Writes
        /// never use it.
        /// </summary>
        private CancellationTokenSource _notesRefreshCancellation;
        /// <summary>
        /// One slot, so database reads and writes for notes run one at a time in the order they
        /// acquire it.
        /// </summary>
        private readonly SemaphoreSlim _notesGate = new SemaphoreSlim(1, 1);
        /// <summary>
        /// Raised on each refresh; any NotesContext captured with an older value fails
        /// IsCurrentNotesContext.
        /// </summary>
        private int _notesVersion;
        /// <summary>
        /// A counter and not a flag, because a refresh can start while a write is still pending,
        /// for example on a storyboard change during a save.
        /// </summary>
        private int _pendingNotesOperations;
        private bool _noteWriteInProgress;
        private string _notesStatus = "";

        public NoteTaker()
        {
            InitializeComponent();
            this.DataContext = this;
        }

        ObservableCollection<DBStoryboardNote> _notes = new ObservableCollection<DBStoryboardNote>();
        public ObservableCollection<DBStoryboardNote> Notes
        {
            get { return _notes; }
            set { 
                _notes = value;
                NotifyPropertyChanged("Notes");
                // ShowNoNotes depends on Notes.Count, so replacing the collection announces it
                // too.
                NotifyPropertyChanged("ShowNoNotes");
            }
        }

        public event PropertyChangedEventHandler PropertyChanged;
        protected void NotifyPropertyChanged(String info)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(info));
        }

        public static readonly DependencyProperty StoryboardProperty = DependencyProperty.Register(
            "Storyboard",
            typeof(Storyboard),
            typeof(NoteTaker),
            new FrameworkPropertyMetadata(null, new PropertyChangedCallback(OnStoryboardChanged)));
                     
        public Storyboard Storyboard
        {
            get { return (Storyboard)GetValue(StoryboardProperty); }
            set { SetValue(StoryboardProperty, value); }
        }

        /// <summary>
        /// Runs on every change of Storyboard, including a change to null, which clears the list
        /// because RefreshNotesAsync gets clearExisting set to true.
        /// </summary>
        static void OnStoryboardChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var nt = d as NoteTaker;
            nt.SetStoryboard();
        }

        public bool IsNotesBusy => _pendingNotesOperations > 0;
        /// <summary>
        /// Adding, deleting and manual refresh are blocked while any load or write is pending.
        /// </summary>
        public bool CanChangeNotes => !IsNotesBusy && !_noteWriteInProgress;

        public string NotesStatus
        {
            get => _notesStatus;
            private set
            {
                _notesStatus = value;
                NotifyPropertyChanged(nameof(NotesStatus));
                NotifyPropertyChanged(nameof(HasNotesStatus));
                NotifyPropertyChanged(nameof(ShowNoNotes));
            }
        }

        public bool HasNotesStatus => !String.IsNullOrEmpty(NotesStatus);
        /// <summary>
        /// The "no notes" message shows only when the list is empty, nothing is pending and no
        /// status text is shown.
        /// </summary>
        public bool ShowNoNotes => Notes.Count == 0 && !IsNotesBusy && String.IsNullOrEmpty(NotesStatus);

        private NotesContext CaptureNotesContext()
        {
            // Returns null when the database, the lesson or the storyboard is missing; every
            // caller treats that as nothing to do.
            var database = StateData.Database;
            var lesson = StateData.Lesson;
            var selectedStoryboard = Storyboard;
            if (database == null || lesson == null || selectedStoryboard == null)
                return null;

            return new NotesContext
            {
                Database = database,
                Lesson = lesson,
                Storyboard = selectedStoryboard,
                Version = _notesVersion,
            };
        }

        private bool IsCurrentNotesContext(NotesContext context)
        {
            // Reference comparisons: swapping the database, the lesson or the storyboard for any
            // other object makes the snapshot stale, even without a new refresh.
            return context.Version == _notesVersion
                && ReferenceEquals(context.Database, StateData.Database)
                && ReferenceEquals(context.Lesson, StateData.Lesson)
                && ReferenceEquals(context.Storyboard, Storyboard);
        }

        private void ChangePendingNotesOperations(int change)
        {
            _pendingNotesOperations += change;
            NotifyPropertyChanged(nameof(IsNotesBusy));
            NotifyPropertyChanged(nameof(CanChangeNotes));
            NotifyPropertyChanged(nameof(ShowNoNotes));
        }

        void SetStoryboard()
        {
            // The returned task is discarded; RefreshNotesAsync catches its own failures.
            _ = RefreshNotesAsync(true);
        }

        private async void OnRefreshNotes(object sender, RoutedEventArgs e)
        {
            if (!CanChangeNotes)
                return;

            await RefreshNotesAsync(false);
        }

        private async Task RefreshNotesAsync(bool clearExisting)
        {
            // The older refresh is cancelled first. It then stops while waiting on the gate, or
            // drops its result at the check after the query.
            _notesRefreshCancellation?.Cancel();
            var cancellation = new CancellationTokenSource();
            _notesRefreshCancellation = cancellation;

            // Bumped before the capture, so the new context carries the new version and all
            // earlier contexts become stale.
            _notesVersion++;
            var context = CaptureNotesContext();
            if (clearExisting)
                Notes.Clear();
            // Without a context there is nothing to load. The status is cleared and no pending
            // operation is counted.
            if (context == null)
            {
                NotesStatus = "";
                cancellation.Dispose();
                if (ReferenceEquals(_notesRefreshCancellation, cancellation))
                    _notesRefreshCancellation = null;
                return;
            }

            ChangePendingNotesOperations(1);
            NotesStatus = "Loading notes...";
            bool acquired = false;

            try
            {
                // Waits behind any running load or write. If cancelled here, it throws before
                // acquired is set, so finally does not release a slot it never took.
                await _notesGate.WaitAsync(cancellation.Token);
                acquired = true;

                cancellation.Token.ThrowIfCancellationRequested();
                if (!IsCurrentNotesContext(context))
                    return;

                // The query runs off the UI thread; the await resumes on the UI thread, where the
                // collection and status can be updated.
                List<DBStoryboardNote> notes = await Task.Run(() =>
                    context.Database.Notes.GetStoryboardNotes(context.Lesson.LessonID, context.Storyboard.SBID));

                // Checked again because a newer refresh or a state change may have happened while
                // the query ran.
                if (!IsCurrentNotesContext(context) || cancellation.IsCancellationRequested)
                    return;

                // Replaces the collection instead of filling it, so the Notes setter raises its
                // change notifications.
                Notes = new ObservableCollection<DBStoryboardNote>(notes);
                NotesStatus = "";
                _notesScroller.ScrollToTop();
            }
            catch (OperationCanceledException) when (cancellation.IsCancellationRequested)
            {
                // A newer selection or refresh request has already replaced this work.
            }
            catch (Exception exc)
            {
                // The error text is shown only if this load is still current, so a stale failure
                // never overwrites a newer status. The failure is reported either way.
                if (IsCurrentNotesContext(context))
                    NotesStatus = "Notes unavailable. Check the database connection, then refresh to retry.";
                DatabaseFailure.Report("load storyboard notes", exc, false);
            }
            finally
            {
                if (acquired)
                    _notesGate.Release();
                ChangePendingNotesOperations(-1);
                // The field is cleared only if no newer refresh has replaced it, so the newer
                // token stays available to be cancelled.
                if (ReferenceEquals(_notesRefreshCancellation, cancellation))
                    _notesRefreshCancellation = null;
                cancellation.Dispose();
            }
        }

        private async void OnAddNote(object sender, RoutedEventArgs e)
        {
            await AddNoteAsync();
        }

        private async Task AddNoteAsync()
        {
            if (!CanChangeNotes)
                return;

            var context = CaptureNotesContext();
            // The draft is captured before any await, so a later check can tell whether the user
            // typed more during the save.
            var draft = _noteInput.Text;
            if (context == null || String.IsNullOrWhiteSpace(draft))
                return;

            // Set before the first await, so a second click sees CanChangeNotes as false and
            // returns.
            _noteWriteInProgress = true;
            ChangePendingNotesOperations(1);
            NotesStatus = "Saving note...";
            bool acquired = false;
            bool saved = false;
            bool refresh = false;

            try
            {
                // No token here: a refresh cannot cancel a write, and a write waits behind any
                // load that holds the gate.
                await _notesGate.WaitAsync();
                acquired = true;
                if (!IsCurrentNotesContext(context))
                    return;

                await Task.Run(() =>
                    context.Database.Notes.AddStoryboardNote(
                        context.Lesson.LessonID,
                        context.Storyboard.SBID,
                        draft.Trim()));
                // The note is stored once this line runs. If the context went stale meanwhile, it
                // is kept in the database but not refreshed into view here.
                saved = true;

                if (!IsCurrentNotesContext(context))
                    return;

                // The input is cleared only if it still holds exactly the saved draft, so newer
                // typing is not lost. The stored text is trimmed.
                if (_noteInput.Text == draft)
                    _noteInput.Clear();
                NotesStatus = "";
                refresh = true;
            }
            catch (Exception exc)
            {
                if (IsCurrentNotesContext(context))
                    NotesStatus = "Note could not be saved. Your draft has been kept. Check the database connection.";
                DatabaseFailure.Report("save a storyboard note", exc, false);
            }
            finally
            {
                if (acquired)
                    _notesGate.Release();
                _noteWriteInProgress = false;
                ChangePendingNotesOperations(-1);
            }

            // The refresh runs after finally has released the gate; starting it inside the try
            // would leave it waiting on the slot this method still holds.
            if (saved && refresh)
                await RefreshNotesAsync(false);
        }

        private async void OnDeleteNote(object sender, RoutedEventArgs e)
        {
            // Takes the note from the clicked button's DataContext; anything else gives null, and
            // DeleteNoteAsync then does nothing.
            await DeleteNoteAsync((sender as Button)?.DataContext as DBStoryboardNote);
        }

        private async Task DeleteNoteAsync(DBStoryboardNote note)
        {
            if (!CanChangeNotes || note == null)
                return;

            var context = CaptureNotesContext();
            if (context == null)
                return;

            // The context is captured before this modal dialog, and the checks after the gate is
            // acquired catch any state change made while it was open.
            var response = MessageBox.Show(
                "Are you sure you want to remove this note?",
                "Delete Note",
                MessageBoxButton.YesNo,
                MessageBoxImage.Question);
            if (response != MessageBoxResult.Yes)
                return;

            _noteWriteInProgress = true;
            ChangePendingNotesOperations(1);
            NotesStatus = "Deleting note...";
            bool acquired = false;
            bool removed = false;
            bool refresh = false;

            try
            {
                await _notesGate.WaitAsync();
                acquired = true;
                if (!IsCurrentNotesContext(context))
                    return;

                await Task.Run(() =>
                    context.Database.Notes.RemoveStoryboardNote(
                        context.Lesson.LessonID,
                        context.Storyboard.SBID,
                        note));
                removed = true;

                if (!IsCurrentNotesContext(context))
                    return;

                // The note is removed from the list at once, then the following refresh reloads
                // the list from the database.
                Notes.Remove(note);
                NotesStatus = "";
                refresh = true;
            }
            catch (Exception exc)
            {
                if (IsCurrentNotesContext(context))
                    NotesStatus = "Note could not be deleted. Check the database connection, then refresh to retry.";
                DatabaseFailure.Report("delete a storyboard note", exc, false);
            }
            finally
            {
                if (acquired)
                    _notesGate.Release();
                _noteWriteInProgress = false;
                ChangePendingNotesOperations(-1);
            }

            if (removed && refresh)
                await RefreshNotesAsync(false);
        }

        /// <summary>
        /// A snapshot of the objects an operation started with, compared by reference and by
        /// Version in IsCurrentNotesContext.
        /// </summary>
        private sealed class NotesContext
        {
            public ContentDatabase Database;
            public Lesson Lesson;
            public Storyboard Storyboard;
            public int Version;
        }
    }
}
