/*
 * Wraps the lesson map editor, keeping its tree of storyboards in step with a bound Lesson and a
 * CurrentStoryboard, and turning editor and button actions into map changes reported outward
 * through LessonMapChanged. Setting Lesson reloads the editor's maps. Setting CurrentStoryboard
 * moves the editor's selection, and a selection change in the editor writes CurrentStoryboard
 * back, so the two follow each other. Change handlers snapshot the map collection before mutating
 * it, so listeners get both the old and new maps along with the affected storyboard. Single-item
 * button moves and drag or paste moves report through a one-shot subscription to the editor's
 * StoryboardMoveComplete event, and the computed can-move and can-delete flags are refreshed for
 * bindings through PropertyChanged.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;

using Impression;
using Impression.Editors.MapEditors;
using Impression.Persistence;
using Impression.Components;

namespace ImpressionScribe.UserControls
{
    /// <summary>
    /// Usercontrol that manages the LessonMapEditor and its constituent parts.  This is the control that should be used instead of LessonMapEditor.
    /// </summary>
    public partial class LessonMapController : UserControl, INotifyPropertyChanged
    {
        /// <summary>
        /// The CurrentStoryboard dependency property.
        /// </summary>
        public static readonly DependencyProperty CurrentStoryboardProperty = DependencyProperty.Register("CurrentStoryboard", typeof(Storyboard), typeof(LessonMapController), new FrameworkPropertyMetadata(null, OnStoryboardChanged));

        /// <summary>
        /// The AttachedLesson dependency property.
        /// </summary>
        public static readonly DependencyProperty LessonProperty = DependencyProperty.RegisterAttached("Lesson", typeof(Lesson), typeof(LessonMapController), new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.Inherits | FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, new PropertyChangedCallback(OnLessonChanged)));

        /// <summary>
        /// Event that is raised when the lesson map changes.
        /// </summary>
        public event LessonMapChangedEventHandler LessonMapChanged;

        private DebounceDispatcher _debounceTimer = new DebounceDispatcher();
        //---------------------------------------------------------------
        #region Constructors & related
        public LessonMapController()
        {
            // InitializeComponent must run first because it builds the XAML content. The next line
            // reads Content and sets its DataContext to this control, so inner bindings resolve
            // against properties such as LessonMapCanMoveUp. The control's own DataContext is left
            // to its parent for outside bindings like Lesson.
            InitializeComponent();

            (this.Content as FrameworkElement).DataContext = this;

            // SelectionChanged and MapChanged are handled here to refresh button state,
            // CurrentStoryboard and the lesson's maps.
            this.LessonMapEditor.SelectionChanged += new Impression.Editors.MapEditors.SelectionChangedEventHandler(OnSelectionChanged);
            this.LessonMapEditor.MapChanged += new MapChangedEventHandler(OnMapChanged);
            // Batch changes from the editor are forwarded with their arguments unchanged; only the
            // sender becomes this control.
            this.LessonMapEditor.BatchMapChanged += (System.Object sender, LessonMapChangedEventArgs args) => {
                LessonMapChanged?.Invoke(this, args);
            };
        }
        #endregion
        //---------------------------------------------------------------
        #region Public messages
        /// <summary>
        /// Gets whether the selected item in the LessonMapEditor can move up.
        /// </summary>
        /// <returns></returns>
        public bool LessonMapCanMoveUp
        {
            // Each can-flag is computed from the editor on every read and nothing is stored, so
            // bindings only see new values when UpdateButtons raises PropertyChanged for them.
            get { return LessonMapEditor.CanMoveItem(MoveTypes.Up); }
        }

        /// <summary>
        /// Gets whether the selected item in the LessonMapEditor can move down.
        /// </summary>
        /// <returns></returns>
        public bool LessonMapCanMoveDown
        {
            get { return LessonMapEditor.CanMoveItem(MoveTypes.Down); }
        }

        /// <summary>
        /// Gets whether the selected item in the LessonMapEditor can indent.
        /// </summary>
        /// <returns></returns>
        public bool LessonMapCanIndent
        {
            get { return LessonMapEditor.CanMoveItem(MoveTypes.Indent); }
        }

        /// <summary>
        /// Gets whether the selected item in the LessonMapEditor can outdent.
        /// </summary>
        /// <returns></returns>
        public bool LessonMapCanOutdent
        {
            get { return LessonMapEditor.CanMoveItem(MoveTypes.Outdent); }
        }

        /// <summary>
        /// Query whether lesson map can delete storyboard.
        /// </summary>
        public bool LessonMapCanDelete
        {
            get
            {
                // With one item selected, the editor's check on its selected item decides. With
                // several, the result is true only if every selected storyboard passes
                // CanDeleteItem by its SBID, so one undeletable storyboard disables delete for the
                // whole selection.
                if (!LessonMapEditor.HasMultipleSelection) return LessonMapEditor.CanDeleteItem();
                return LessonMapEditor.SelectedStoryboards.All(n => LessonMapEditor.CanDeleteItem(n.SBID));
            }
        }

        /// <summary>
        /// Gets whether a single storyboard is selected in the lesson map.
        /// </summary>
        public bool LessonMapStoryboardSelected
        {
            // SelectedItem holds the selected storyboard's SBID; a null or empty id, or a multiple
            // selection, yields false.
            get { return !HasMultipleSelection && !String.IsNullOrEmpty(LessonMapEditor.SelectedItem); }
        }

        /// <summary>
        /// Gets whether root (lesson) is selected in the lesson map.
        /// </summary>
        public bool LessonMapSelected
        {
            // Map root nodes carry the SBType "_root", so this is true when the selection is a map
            // itself rather than a storyboard inside it.
            get { return LessonMapEditor.SelectedStoryboard != null && LessonMapEditor.SelectedStoryboard.SBType == "_root"; }
        }

        /// <summary>
        /// True when multiple storyboards are selected in the map.
        /// </summary>
        public bool HasMultipleSelection
        {
            get { return LessonMapEditor.HasMultipleSelection; }
        }

        /// <summary>
        /// Deletes the selected storyboards when several are selected.  Returns true if
        /// multiple storyboards are selected and the caller should not
        /// additionally invoke the single-item delete flow.
        /// </summary>
        private bool HandleBulkDelete()
        {
            // Returns true whenever several storyboards are selected, even when nothing is deleted
            // because the lesson is read-only, no database is open or the user cancels. Callers
            // therefore never fall through to the single-item delete with a multiple selection.
            if (!HasMultipleSelection) return false;

            if (StateData.LessonIsEditable == false) return true;
            if (StateData.Database == null) return true;

            var selected = LessonMapEditor.SelectedStoryboards;
            // The three-way prompt appears only when some selected storyboard has children. For
            // example, with three selected and one of them a parent, Yes deletes the three with
            // their descendants, No deletes only the three, and Cancel deletes nothing.
            bool anyHasChildren = selected.Any(n => n.Children.Count > 0);
            bool includeChildren = false;

            if (anyHasChildren)
            {
                var r = MessageBox.Show(Application.Current.MainWindow,
                    "Delete " + selected.Count + " selected storyboards?\n\n" +
                    "Yes: also delete their descendants.\nNo: keep unselected descendants in the map.\nCancel: keep everything.",
                    "Delete selected storyboards", MessageBoxButton.YesNoCancel, MessageBoxImage.Question);
                if (r == MessageBoxResult.Cancel) return true;
                includeChildren = r == MessageBoxResult.Yes;
            }
            else if (ImpressionScribe.Properties.Settings.Default.Preferences.PromptWhenDelete == true)
            {
                // Without children, the PromptWhenDelete preference decides whether a Yes/No
                // confirmation is shown; any answer but Yes aborts, and with the preference off
                // deletion proceeds without asking.
                if (MessageBox.Show(Application.Current.MainWindow,
                        "Delete " + selected.Count + " selected storyboards?",
                        "Delete selected storyboards", MessageBoxButton.YesNo, MessageBoxImage.Question)
                    != MessageBoxResult.Yes) return true;
            }

            // includeChildren stays false unless the three-way prompt returned Yes.
            LessonMapEditor.DeleteSelection(includeChildren);
            return true;
        }

        /// <summary>
        /// Gets or sets the current LabelStyle of map entries.
        /// </summary>
        public LabelStyles LabelStyle
        {
            // Passes straight through to the editor; this control keeps no copy.
            get { return LessonMapEditor.LabelStyle; }
            set { LessonMapEditor.LabelStyle = value; }
        }

        /// <summary>
        /// Gets/sets the current storyboard.  If the storyboard has been deleted, the first storyboard in the map is used.
        /// </summary>
        public Storyboard CurrentStoryboard
        {
            // Writing this dependency property runs OnStoryboardChanged and so SetStoryboard,
            // which moves the editor's selection to the storyboard. OnSelectionChanged writes it
            // back as null when the selection is empty or multiple.
            get { return (Storyboard)GetValue(CurrentStoryboardProperty); }
            set { SetValue(CurrentStoryboardProperty, value); }
        }

        /// <summary>
        /// Gets/sets the Lesson object.
        /// </summary>
        public Lesson Lesson
        {
            // Lesson is an inheritable attached property that binds two-way by default. A value
            // set on an ancestor therefore flows down to this control, and any change runs
            // OnLessonChanged, which reloads the editor through SetLesson.
            get { return (Lesson)GetValue(LessonProperty); }
            set { SetValue(LessonProperty, value); }
        }
        #endregion
        //---------------------------------------------------------------
        #region Private attributes
        private static void OnStoryboardChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            (d as LessonMapController).SetStoryboard();
        }

        /// <summary>
        /// Because the property inherits down the element tree, this callback can run for elements
        /// that are not a LessonMapController; the conditional cast skips them.
        /// </summary>
        private static void OnLessonChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            (d as LessonMapController)?.SetLesson();
        }
        #endregion
        //---------------------------------------------------------------
        #region Public member functions
        /// <summary>
        /// Refreshes the viewing of the maps in LessonMapEditor.
        /// </summary>
        public void Refresh()
        {
            // Redraws the editor's maps without fetching anything from the database.
            LessonMapEditor.RefreshMap();
        }

        /// <summary>
        /// Reload the map from the database.  If a storyboard has been deleted, it will display the current storyboard.
        /// </summary>
        public void Reload()
        {
            try
            {
                // With no lesson loaded there is nothing to fetch. The lookup uses the current
                // LessonID, and any failure, including a null database, is handed to
                // DatabaseFailure.Report instead of propagating.
                if (Lesson == null) return;

                Lesson = StateData.Database.Lessons.GetLesson(Lesson.LessonID);
                // Assigning Lesson only runs OnLessonChanged when the property system sees a
                // different value, so this direct call reloads the editor either way.
                SetLesson();
            }
            catch (Exception ex)
            {
                DatabaseFailure.Report("reload the lesson", ex, true);
            }
        }

        /// <summary>
        /// Refreshes the maps for the control using the specified LessonMapCollection.
        /// </summary>
        /// <param name="lmc"></param>
        public void RefreshMap(LessonMapCollection lmc)
        {
            // Reloads the editor from a collection chosen by the caller, which need not be
            // Lesson.Maps.
            LessonMapEditor.RefreshMaps(lmc);
        }

        /// <summary>
        /// Invokes DuplicateStoryboard method and makes the duplicated storyboard current and in edit mode.
        /// </summary>
        public Storyboard DuplicateCurrentStoryboard(string identifier)
        {
            if (Lesson == null) return null;

            // The copy is taken from the editor's selected SBID rather than from
            // CurrentStoryboard; if the lesson yields no storyboard for that id, null is returned
            // and nothing is added.
            string sbid = LessonMapEditor.SelectedItem;

            Storyboard sb = Lesson.Storyboards[sbid];
            if (sb == null) return null;

            Storyboard newSB = sb.Clone(null) as Storyboard;
            // For example, a storyboard titled "Intro" is copied as "Copy of Intro" with the
            // caller's identifier, then added and selected through AddNewStoryboard.
            newSB.Title = "Copy of " + sb.Title;
            newSB.Identifier = identifier;

            AddNewStoryboard(newSB);

            return newSB;
        }

        /// <summary>
        /// Invokes AddStoryboard method and makes the added storyboard current and in edit mode.
        /// </summary>
        public void AddNewStoryboard(Storyboard sb)
        {
            if (Lesson == null) return; // No-op
            // The snapshot must be taken before the storyboard is added, because it becomes the
            // old collection in the StoryboardAdded event.
            LessonMapCollection LMC = StateData.Lesson.Maps.Clone() as LessonMapCollection;

            // Add the storyboard to the lesson and the map.
            Lesson.Storyboards.Add(sb);
            LessonMapEditor.AddItem(sb.SBID, true);

            // Store the current storyboard.
            this.CurrentStoryboard = sb;

            // Passes the current multi-selection state to ConnectServerManager when one is
            // present.
            Components.ConnectServerManager?.SetMultipleStoryboardSelection(HasMultipleSelection);

            // Counts are refreshed before the maps are copied back, so both Lesson.Maps and the
            // event's new collection reflect the added item.
            LessonMapEditor.UpdateMapCounts();
            Lesson.Maps = LessonMapEditor.GetMaps();

            // Listeners receive the new maps, the earlier snapshot, a clone of the storyboard
            // collection and the added storyboard, tagged StoryboardAdded.
            LessonMapChanged?.Invoke(this, new LessonMapChangedEventArgs(StateData.Lesson.Maps.Clone() as LessonMapCollection, LMC, StateData.Lesson.Storyboards.Clone() as StoryboardCollection, sb, DataChangeTypes.StoryboardAdded));

            // The Lesson object was changed in place, so its dependency property value did not
            // change and bindings are told through INotifyPropertyChanged instead.
            NotifyPropertyChanged("Lesson");
        }

        /// <summary>
        /// Invokes the UpdateItem method on the lesson map editor passing in the current storyboard.
        /// </summary>
        public void UpdateStoryboard()
        {
            LessonMapEditor.UpdateItem(CurrentStoryboard);
        }

        public void UpdateStoryboard(string sbid)
        {
            // Looks up the storyboard by SBID in the current lesson and refreshes its map entry; a
            // null id, no lesson or no match leaves the editor untouched.
            if (sbid == null) return;

            Storyboard s = Lesson?.Storyboards[sbid];
            if (s == null) return;
            LessonMapEditor.UpdateItem(s);
        }
        #endregion
        //---------------------------------------------------------------
        #region Protected member functions
        /// <summary>
        /// Throws the PropertyChanged event when a property changes.
        /// </summary>
        /// <param name="info">The name of the property.</param>
        protected void NotifyPropertyChanged(string info)
        {
            // With no subscribers, nothing is raised.
            if (PropertyChanged != null)
                PropertyChanged(this, new PropertyChangedEventArgs(info));
        }
        #endregion
        #region INotifyPropertyChanged Members
        /// <summary>
        /// Event that is thrown when a property changes.
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged;
        #endregion
        //---------------------------------------------------------------
        #region Private window event handlers
        private void OnKeyUp(object sender, KeyEventArgs e)
        {
            // Only the Delete key is handled. It is ignored for a read-only lesson or with no
            // lesson, and a multiple selection goes to HandleBulkDelete, which consumes the key
            // whether or not anything was deleted.
            if (e.Key == Key.Delete)
            {
                if (StateData.LessonIsEditable == false) return;
                if (this.Lesson == null) return;

                if (HandleBulkDelete())
                {
                    e.Handled = true;
                    return;
                }

                // The old maps and the selected storyboard are captured before DeleteStoryboard
                // runs, so the StoryboardDeleted event can report the state before removal and
                // which storyboard went.
                LessonMapCollection LMC = LessonMapEditor.Lesson.Maps.Clone() as LessonMapCollection;
                Storyboard sb = LessonMapEditor?.Storyboards[LessonMapEditor?.SelectedItem ?? ""] ?? null;

                if (DeleteStoryboard())
                {
                    LessonMapChanged?.Invoke(this, new LessonMapChangedEventArgs(LessonMapEditor.Lesson.Maps.Clone() as LessonMapCollection, LMC, Lesson.Storyboards.Clone() as StoryboardCollection, sb, DataChangeTypes.StoryboardDeleted));
                }

                // The key is marked handled even when the user declines or the delete fails.
                e.Handled = true;
            }
        }

        private void OnSelectionChanged(object sender, EventArgs e)
        {
            if (Lesson == null) return;

            // CurrentStoryboard becomes the selected storyboard only for a single, non-empty
            // selection; otherwise it is set to null.
            string sbid = LessonMapEditor.SelectedItem;
            Storyboard sb = null;
            if (!HasMultipleSelection && !string.IsNullOrEmpty(sbid))
            {
                sb = Lesson.Storyboards[sbid];
            }

            // Button flags are refreshed before CurrentStoryboard is written. Writing it runs
            // SetStoryboard, which finds the item already selected and leaves the selection alone.
            UpdateButtons();

            this.CurrentStoryboard = sb;
            // Re-evaluate the menu's multi-select gating against the new selection state.
            Components.ConnectServerManager?.SetMultipleStoryboardSelection(HasMultipleSelection);
        }

        private void OnMapChanged(object sender, MapChangedEventArgs e)
        {
            // Any map edit can change what the selection may do, so the bound can-flags are
            // refreshed first.
            UpdateButtons();

            // Add event handler to LessonMapEditor for when the storyboard has been moved.
            if (e.Description == "Drag storyboard" || e.Description.ToLower().IndexOf("pasted") >= 0)
            {
                // Drag and paste moves finish later. For the description "Drag storyboard", or any
                // description containing "pasted" in any letter case, such as "Pasted 3
                // storyboards", the move is reported from OnAfterStoryboardMoved once the editor
                // signals completion.
                LessonMapEditor.StoryboardMoveComplete += new LessonMapChangedEventHandler(OnAfterStoryboardMoved);
            }
            // Each map change writes the editor's maps back into Lesson and publishes the lesson
            // through StateData.Lesson.
            Lesson.Maps = LessonMapEditor.GetMaps();
            StateData.Lesson = Lesson;
        }

        private void OnAfterStoryboardMoved(object sender, LessonMapChangedEventArgs e)
        {
            // When the completed move names a storyboard, it becomes current so the selection
            // follows it.
            if (e.Storyboard != null)
            {
                this.CurrentStoryboard = e.Storyboard;
            }

            // The editor's arguments are re-sent with this control as sender.
            LessonMapChanged?.Invoke(this, new LessonMapChangedEventArgs(e.NewCollection, e.OldCollection, e.Storyboards, e.Storyboard, e.ChangeType));

            // Detaches itself so each subscription reports one completed move. Delegate removal
            // matches by target and method, so this new delegate instance detaches the one added
            // earlier.
            LessonMapEditor.StoryboardMoveComplete -= new LessonMapChangedEventHandler(OnAfterStoryboardMoved);
        }

        private void OnModifyLessonMapEditor(object sender, RoutedEventArgs e)
        {
            Button b = sender as Button;
            // One Click handler serves every map button and picks the action from the button's
            // Name. The map snapshot is taken first, so a delete can report the maps before
            // removal.
            LessonMapCollection LMC = LessonMapEditor.Lesson.Maps.Clone() as LessonMapCollection;

            // Drops any subscription left from an earlier move whose completion never arrived, so
            // a move started below attaches the handler at most once.
            LessonMapEditor.StoryboardMoveComplete -= new LessonMapChangedEventHandler(OnAfterStoryboardMoved);

            // When the multi-selection is active, dispatch Indent / Outdent / Move Up / Move Down to
            // the bulk path on the editor.  The single-item branches below stay as-is for the
            // non-multi-select flows.
            if (HasMultipleSelection && b.Name != "btnDeleteStoryboard")
            {
                // With several storyboards selected, the four move buttons go to MoveSelection,
                // and no StoryboardMoveComplete subscription follows. Delete is excluded above,
                // and Expand All or Collapse All leave bulk null, so both fall through to the
                // switch below.
                MoveTypes? bulk = null;
                switch (b.Name)
                {
                    case "btnMoveStoryboardUp":   bulk = MoveTypes.Up; break;
                    case "btnMoveStoryboardDown": bulk = MoveTypes.Down; break;
                    case "btnIndentStoryboard":   bulk = MoveTypes.Indent; break;
                    case "btnOutdentStoryboard":  bulk = MoveTypes.Outdent; break;
                }
                if (bulk.HasValue)
                {
                    LessonMapEditor.MoveSelection(bulk.Value);
                    return;
                }
            }

            switch (b.Name)
            {
                // A single-item move runs only if CanMoveItem allows it, and the completion
                // handler is attached only when MoveItem reports success, so a refused move
                // forwards no move event.
                case "btnMoveStoryboardUp":
                    if (this.LessonMapEditor.CanMoveItem(MoveTypes.Up))
                    {
                        if (this.LessonMapEditor.MoveItem(MoveTypes.Up))
                        {
                            LessonMapEditor.StoryboardMoveComplete += new LessonMapChangedEventHandler(OnAfterStoryboardMoved);
                        }
                    }

                    break;

                case "btnMoveStoryboardDown":
                    if (this.LessonMapEditor.CanMoveItem(MoveTypes.Down))
                    {
                        if (this.LessonMapEditor.MoveItem(MoveTypes.Down))
                        {
                            LessonMapEditor.StoryboardMoveComplete += new LessonMapChangedEventHandler(OnAfterStoryboardMoved);
                        }
                    }

                    break;

                case "btnIndentStoryboard":
                    if (this.LessonMapEditor.CanMoveItem(MoveTypes.Indent))
                    {
                        if (this.LessonMapEditor.MoveItem(MoveTypes.Indent))
                        {
                            LessonMapEditor.StoryboardMoveComplete += new LessonMapChangedEventHandler(OnAfterStoryboardMoved);
                        }
                    }

                    break;

                case "btnOutdentStoryboard":
                    if (this.LessonMapEditor.CanMoveItem(MoveTypes.Outdent))
                    {
                        if (this.LessonMapEditor.MoveItem(MoveTypes.Outdent))
                        {
                            LessonMapEditor.StoryboardMoveComplete += new LessonMapChangedEventHandler(OnAfterStoryboardMoved);
                        }
                    }

                    break;

                case "btnDeleteStoryboard":
                    // Multi-selection takes precedence over the single-item delete.
                    if (HandleBulkDelete())
                    {
                        break;
                    }
                    // Uses the same order as the Delete key: a multiple selection is handled
                    // above, then the selected storyboard is captured before DeleteStoryboard so
                    // the event can name it.
                    Storyboard sb = LessonMapEditor?.Storyboards[LessonMapEditor?.SelectedItem ?? ""] ?? null;
                    if (DeleteStoryboard())
                    {
                        LessonMapChanged?.Invoke(this, new LessonMapChangedEventArgs(this.LessonMapEditor.Lesson.Maps.Clone() as LessonMapCollection, LMC, Lesson.Storyboards.Clone() as StoryboardCollection, sb, DataChangeTypes.StoryboardDeleted));
                    }

                    break;

                case "btnExpandAllStoryboards":
                    // Expanding or collapsing only changes how the tree is shown and raises no
                    // LessonMapChanged.
                    LessonMapEditor.ExpandAll();
                    break;

                case "btnCollapseAllStoryboards":
                    LessonMapEditor.CollapseAll();
                    break;
            }
        }

        private void OnAddLessonMap(object sender, RoutedEventArgs e)
        {
            // WinForms reports the cursor in device pixels; TransformFromDevice converts them to
            // WPF device-independent units so the dialog opens at the cursor. For example, at 150%
            // scaling the device point (300, 150) becomes (200, 100).
            Matrix m = PresentationSource.FromVisual(this).CompositionTarget.TransformFromDevice;
            System.Drawing.Point p = System.Windows.Forms.Control.MousePosition;
            Point p2 = m.Transform(new Point(p.X, p.Y));

            Dialogs.SingleFieldDialog sfd = new Dialogs.SingleFieldDialog("Add Lesson Map", "Enter the name of the map you want to create.", "", p2, false);
            sfd.ShowDialog();

            // A dialog closed without a result, a cancelled dialog, or an empty name adds no map.
            if (sfd.DialogResult != null)
            {
                if (sfd.DialogResult == true)
                {
                    string name = sfd.Entry;
                    if (String.IsNullOrEmpty(name)) return;

                    LessonMap lm = new LessonMap(name);
                    // The snapshot is taken before Add, so the AddMap event carries the maps
                    // without the new one.
                    LessonMapCollection LMC = Lesson.Maps.Clone() as LessonMapCollection;

                    Lesson.Maps.Add(lm);
                    // The whole editor tree is rebuilt from the lesson's maps and storyboards.
                    LessonMapEditor.LoadMaps(Lesson.Maps, Lesson.Storyboards);

                    // Make sure the first storyboard in this map is selected
                    TreeViewStoryboard tvs = (TreeViewStoryboard)LessonMapEditor.TVW.Items[LessonMapEditor.TVW.Items.Count - 1];
                    // Selects the last top-level item after the reload, where the appended map is
                    // expected to appear; the cast relies on top-level items being
                    // TreeViewStoryboard.
                    LessonMapEditor.SelectedItem = tvs.SBID;
                    StateData.Lesson = Lesson;

                    // The event carries the new map's first storyboard and the map's name with the
                    // AddMap change type.
                    Storyboard sb = lm.FirstStoryboard(Lesson.Storyboards);
                    LessonMapChanged?.Invoke(this, new LessonMapChangedEventArgs(LessonMapEditor.Lesson.Maps.Clone() as LessonMapCollection, LMC, Lesson.Storyboards.Clone() as StoryboardCollection, sb, DataChangeTypes.AddMap, name));
                }
            }
        }

        private void OnRemoveLessonMap(object sender, RoutedEventArgs e)
        {
            if (Lesson == null) return;

            // Uses the same cursor conversion as OnAddLessonMap, so the dialog opens at the mouse.
            Matrix m = PresentationSource.FromVisual(this).CompositionTarget.TransformFromDevice;
            System.Drawing.Point p = System.Windows.Forms.Control.MousePosition;
            Point p2 = m.Transform(new Point(p.X, p.Y));

            // Check to make sure we are selecting a map storyboard, not a child storyboard.
            if (LessonMapEditor.SelectedStoryboard == null) return;
            // Only a top-level map root can be removed: the selection must exist, have SBType
            // "_root" and have no parent.
            if (LessonMapEditor.SelectedStoryboard.SBType != "_root") return;
            if (LessonMapEditor.SelectedStoryboard.Parent != null) return;

            // The map is looked up by the root item's Title, so a map root's title is its map
            // name.
            LessonMap lm = Lesson.Maps[LessonMapEditor.SelectedStoryboard.Title];
            if (lm == null) return;
            // The map named "primary", compared in any letter case, is never removed here.
            if (lm.Name.ToLower() == "primary")
            {
                MessageBox.Show("Primary map can not be removed.", "", MessageBoxButton.OK, MessageBoxImage.Asterisk);
                return;
            }

            Dialogs.RemoveMapDialog rmd = new Dialogs.RemoveMapDialog(p2, false);
            rmd.ShowDialog();

            if (rmd.DialogResult != null)
            {
                if (rmd.DialogResult == true)
                {
                    // If an exception is thrown inside this block, the removal ends quietly and no
                    // LessonMapChanged is raised.
                    try
                    {
                        // At this point we know that an entire map will be removed.
                        LessonMapCollection oldMaps = Lesson.Maps.Clone() as LessonMapCollection;
                        // The map's first storyboard is read before Remove, while the map can
                        // still resolve it for the RemoveMap event.
                        Storyboard lastSb = lm?.FirstStoryboard(Lesson.Storyboards);
                        Lesson.Maps.Remove(lm);
                        LessonMapEditor.LoadMaps(Lesson.Maps, Lesson.Storyboards);
                        // After the reload, the last remaining top-level item is selected if there
                        // is one.
                        if (LessonMapEditor.TVW.Items.Count > 0)
                        {
                            TreeViewStoryboard tvs = (TreeViewStoryboard)LessonMapEditor.TVW.Items[LessonMapEditor.TVW.Items.Count - 1];
                            LessonMapEditor.SelectedItem = tvs.SBID;
                        }
                        StateData.Lesson = Lesson;
                        LessonMapChanged?.Invoke(this, new LessonMapChangedEventArgs(LessonMapEditor.Lesson.Maps.Clone() as LessonMapCollection, oldMaps, Lesson.Storyboards.Clone() as StoryboardCollection, lastSb, DataChangeTypes.RemoveMap, lm.Name));
                    }
                    catch { }
                }
            }
        }

        private LessonMap GetMapBySBID(Lesson lesson, string sbid)
        {
            if (lesson == null) return null;

            if (String.IsNullOrEmpty(sbid)) return null;

            foreach (LessonMap lsm in lesson.Maps)
            {
                if(lsm.Contains(sbid))
                {
                    return lsm;
                }
            }

            return null;
        }
        #endregion
        //---------------------------------------------------------------
        #region Private member functions
        private void UpdateButtons()
        {
            // Each computed flag raises PropertyChanged so XAML bindings re-read it from the
            // editor.
            NotifyPropertyChanged("HasMultipleSelection");
            NotifyPropertyChanged("LessonMapCanMoveUp");
            NotifyPropertyChanged("LessonMapCanMoveDown");
            NotifyPropertyChanged("LessonMapCanIndent");
            NotifyPropertyChanged("LessonMapCanOutdent");
            NotifyPropertyChanged("LessonMapCanDelete");
            NotifyPropertyChanged("LessonMapStoryboardSelected");
            NotifyPropertyChanged("LessonMapSelected");
        }

        private bool DeleteStoryboard()
        {
            // Returns true only when the editor's DeleteItem reports success. It refuses without a
            // database, a lesson or a selection, and for a map root, which has no parent.
            if (StateData.Database == null) return false;

            if (StateData.Lesson == null) return false;

            if (LessonMapEditor.SelectedItem == null) return false;

            if (LessonMapEditor.SelectedStoryboard == null) return false;

            if (LessonMapEditor.SelectedStoryboard.Parent == null) return false;
            
            try
            {
                TreeViewStoryboard tvs = LessonMapEditor.SelectedStoryboard;
                if (tvs == null) return false;

                // A storyboard with children opens MapEditorDeleteDialog to choose between
                // removing just the storyboard or the storyboard with its descendants; a cancelled
                // dialog or any other action deletes nothing.
                if (tvs.ChildCount > 0)
                {
                    Dialogs.MapEditorDeleteDialog a = new Dialogs.MapEditorDeleteDialog(tvs);
                    bool? result = a.ShowDialog();

                    if (result.HasValue && result.Value == true)
                    {
                        // Delete this storyboard
                        if (a.Action == Dialogs.MapEditorDeleteDialog.DeleteActionTypes.StoryboardOnly)
                        {
                            if (LessonMapEditor.CanDeleteItem())
                            {
                                // The storyboard is stamped with the current user and the time in
                                // en-US format, so the stored date text has the same layout
                                // whatever the user's locale. CurrentStoryboard is the one
                                // stamped; it follows the editor's single selection through
                                // OnSelectionChanged.
                                CurrentStoryboard.Properties.SetString("DeletedBy", StateData.Database.CurrentUser);
                                CurrentStoryboard.Properties.SetString("DateDeleted", DateTime.Now.ToString(new System.Globalization.CultureInfo("en-US")));
                                bool x = LessonMapEditor.DeleteItem();
                                // Map counts are refreshed after the delete attempt, before its
                                // result is returned.
                                LessonMapEditor.UpdateMapCounts();
                                return x;
                            }

                            return false;
                        }
                        else if (a.Action == Dialogs.MapEditorDeleteDialog.DeleteActionTypes.StoryboardAndChildren)
                        {
                            // Delete the story and it's children
                            if (LessonMapEditor.CanDeleteItem())
                            {
                                // Every storyboard in the selected item's descendant map is
                                // stamped before DeleteItem(true) removes them.
                                StoryboardCollection children = LessonMapEditor.GetMapOfDescendants(true).ToCollection(LessonMapEditor.Storyboards);

                                foreach (Storyboard sb in children)
                                {
                                    sb.Properties.SetString("DeletedBy", StateData.Database.CurrentUser);
                                    sb.Properties.SetString("DateDeleted", DateTime.Now.ToString(new System.Globalization.CultureInfo("en-US")));
                                }

                                bool y = LessonMapEditor.DeleteItem(true);
                                LessonMapEditor.UpdateMapCounts();
                                return y;
                            }
                            
                            return false;
                        }

                        return false;
                    }
                    else
                    {
                        return false;
                    }
                }
                else
                {
                    // A childless storyboard is confirmed with a Yes/No prompt only when
                    // PromptWhenDelete is on; otherwise it is deleted at once, subject to
                    // CanDeleteItem.
                    if (ImpressionScribe.Properties.Settings.Default.Preferences.PromptWhenDelete == true)
                    {
                        if (MessageBox.Show("Delete this storyboard.  Are you sure?", "Delete storyboard", MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.Yes)
                        {
                            // Delete this storyboard
                            if (LessonMapEditor.CanDeleteItem())
                            {
                                CurrentStoryboard.Properties.SetString("DeletedBy", StateData.Database.CurrentUser);
                                CurrentStoryboard.Properties.SetString("DateDeleted", DateTime.Now.ToString(new System.Globalization.CultureInfo("en-US")));
                                bool x = LessonMapEditor.DeleteItem();
                                LessonMapEditor.UpdateMapCounts();
                                return x;
                            }

                            return false;
                        }
                        else
                        {
                            return false;
                        }
                    }
                    else
                    {
                        // Delete this storyboard
                        if (LessonMapEditor.CanDeleteItem())
                        {
                            CurrentStoryboard.Properties.SetString("DeletedBy", StateData.Database.CurrentUser);
                            CurrentStoryboard.Properties.SetString("DateDeleted", DateTime.Now.ToString(new System.Globalization.CultureInfo("en-US")));
                            bool x = LessonMapEditor.DeleteItem();
                            LessonMapEditor.UpdateMapCounts();
                            return x;
                        }

                        return false;
                    }
                }
            }
            catch
            {
                // Any exception counts as a failed delete, so callers raise no StoryboardDeleted
                // event.
                return false;
            }
        }

        /// <summary>
        /// A null CurrentStoryboard leaves the editor's selection unchanged.
        /// </summary>
        private void SetStoryboard()
        {
            // Step 1 - Check that storyboard exists
            // Step 2 - Check that it's not already the selected storyboard in the map
            // Step 3 - Select the storyboard
            if (CurrentStoryboard != null)
            {
                // Check if this storyboard is not already selected.
                if (LessonMapEditor.SelectedStoryboard == null || LessonMapEditor.SelectedStoryboard.SBID != this.CurrentStoryboard.SBID)
                {
                    // Assigns only when the selection differs, so an item the editor already shows
                    // is not re-selected; OnSelectionChanged writes CurrentStoryboard back from
                    // the editor.
                    LessonMapEditor.SelectedItem = this.CurrentStoryboard.SBID;
                }
            }
        }

        private void SetLesson()
        {
            // With no lesson, the editor is cleared with empty collections and disabled so nothing
            // can be edited.
            if(Lesson == null)
            {
                LessonMapEditor.LoadMaps(new LessonMapCollection(), new StoryboardCollection());
                LessonMapEditor.Enabled = false;
                return;
            }

            LessonMapEditor.Enabled = true;
            // The editor is re-enabled before the lesson's maps and storyboards are loaded.
            LessonMapEditor.LoadMaps(Lesson.Maps, Lesson.Storyboards);
        }
        #endregion
    }
}
