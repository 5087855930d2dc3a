/*
 * Builds and manages the main window's docking layout and answers the ribbon commands for lessons,
 * storyboards, notes and the editor dialogs. RestoreDefaultDockLayout takes the existing controls
 * out of their old layout items and rehosts them in a fresh layout made of the lesson map, the
 * preview and storyboard panes, and a hidden notes side. The editor dialogs and the Smart Content
 * Assistant are each kept as a single instance in a field. Their Closed handlers clear that field
 * so the next request builds a new one. The notes toggle button and OrphanedStoryboardCount are
 * recomputed from the panel and lesson state whenever it changes.
 */
using FontAwesome.WPF;
using Fluent;
using Impression.Components;
using ImpressionScribe.AI.OpenAI;
using Impression.Editors.DataEditors;
using Impression.Editors.MapEditors;
using Impression.Connect;
using Impression.Persistence;
using Impression.References;
using ImpressionScribe.Dialogs;
using ImpressionScribe.UserControls;
using MiniExcelLibs;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Security.Cryptography;
using System.Text;
using System.Text.Json;
using System.Text.Json.Nodes;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Forms;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using System.Windows.Threading;
using System.Xml.Schema;
using Xceed.Wpf.AvalonDock.Layout;
using Xceed.Wpf.Toolkit.Primitives;

namespace ImpressionScribe
{
    public partial class MainWindow : RibbonWindow, INotifyPropertyChanged
    {
		/// <summary>
		/// Each control is read into a local before its old layout item is emptied, because
		/// DetachLayoutContent clears Content on those items and the controls are needed again for
		/// the new ones.
		/// </summary>
		private void RestoreDefaultDockLayout()
		{
			var existingLessonMapContent = MainLessonMap;
			var existingPreviewContent = _livePreviewViewer;
			var existingStoryboardContent = MainStoryboardEditor;
			var existingNotesContent = _noteTaker;
			var existingWelcomeContent = WelcomeContainer;
			// Despite the local's name, this picks the anchorable whose ContentId is "storyboard",
			// compared without regard to case, so the storyboard editor's old host is emptied too.
			var existingHelpContent = _dockingManager.Layout.Descendents().OfType<LayoutAnchorable>().FirstOrDefault(a => string.Equals(a.ContentId, "storyboard", StringComparison.OrdinalIgnoreCase));

			// Emptying the old hosts first means each control belongs to only one layout item once
			// it is given to the new items below.
			DetachLayoutContent(LessonMapAnchorable);
			DetachLayoutContent(_previewTab);
			DetachLayoutContent(WelcomeTab);
			DetachLayoutContent(existingHelpContent);
			DetachLayoutContent(NotesAnchorable);
			// The assistant document's content is cleared here, and no assistant document is added
			// to the new layout.
			DetachLayoutContent(_smartContentAssistantDocument);
			DetachLayoutContent(_dockingManager.Layout.Descendents().OfType<LayoutAnchorable>().FirstOrDefault(a => a.ContentId == "scribehelp"));

			// The new layout runs left to right: the lesson map pane 400 wide, the document group,
			// then the storyboard group 500 wide.
			var layoutRoot = new LayoutRoot();
			var rootPanel = new LayoutPanel { Orientation = System.Windows.Controls.Orientation.Horizontal };
			layoutRoot.RootPanel = rootPanel;

			LessonMapAnchorable = new LayoutAnchorable
			{
				ContentId = "lessonTree",
				Title = " Lesson Map",
				Content = existingLessonMapContent,
				CanHide = false,
				CanClose = false,
				CanAutoHide = false,
				AutoHideWidth = 300,
				FloatingHeight = 800,
				FloatingWidth = 500,
				IconSource = CreateDockIcon("Images/icon-tree-group16.png")
			};

			var mapPane = new LayoutAnchorablePane { DockWidth = new GridLength(400) };
			mapPane.Children.Add(LessonMapAnchorable);
			rootPanel.Children.Add(mapPane);

			var documentPaneGroup = new LayoutDocumentPaneGroup();
			var documentPane = new LayoutDocumentPane();

			// The Getting Started document is added only when welcome content exists. Otherwise
			// the document pane starts with the preview alone.
			if (existingWelcomeContent != null)
			{
				WelcomeTab = new LayoutDocument
				{
					ContentId = "Welcome",
					Title = "Getting Started",
					Content = existingWelcomeContent,
					CanClose = true
				};
				documentPane.Children.Add(WelcomeTab);
			}

			// Preview is created after Welcome in the same pane and marked active, so it is the
			// tab in front.
			_previewTab = new LayoutDocument
			{
				ContentId = "preview",
				Title = "Preview",
				Content = existingPreviewContent,
				CanClose = false,
				IsActive = true
			};
			documentPane.Children.Add(_previewTab);
			documentPaneGroup.Children.Add(documentPane);
			rootPanel.Children.Add(documentPaneGroup);

			var storyboardGroup = new LayoutAnchorablePaneGroup { DockWidth = new GridLength(500), DockMinWidth = 420 };
			var storyboardPane = new LayoutAnchorablePane();
			// No field keeps this storyboard anchorable. Other code finds it by its "storyboard"
			// ContentId.
			storyboardPane.Children.Add(new LayoutAnchorable
			{
				ContentId = "storyboard",
				Title = "  Storyboard Editor",
				Content = existingStoryboardContent,
				AutoHideWidth = 500,
				CanAutoHide = false,
				CanHide = false,
				CanClose = false,
				FloatingHeight = 800,
				FloatingWidth = 500,
				FloatingLeft = 300,
				FloatingTop = 300,
				IconSource = CreateDockIcon("Images/icon-storyboard16.png")
			});
			storyboardGroup.Children.Add(storyboardPane);
			rootPanel.Children.Add(storyboardGroup);

			// Notes live on the bottom anchor side rather than in the root panel, and CanHide is
			// true so the toggle button can show and hide them.
			NotesAnchorable = new LayoutAnchorable
			{
				ContentId = "notes",
				Title = "Notes",
				Content = existingNotesContent,
				AutoHideHeight = 300,
				CanAutoHide = false,
				CanHide = true,
				CanClose = false,
				IconSource = CreateDockIcon("Images/icon-comment16.png")
			};
			var bottomSide = new LayoutAnchorSide();
			var bottomGroup = new LayoutAnchorGroup();
			bottomGroup.Children.Add(NotesAnchorable);
			bottomSide.Children.Add(bottomGroup);
			layoutRoot.BottomSide = bottomSide;
			_dockingManager.Layout = layoutRoot;

			// Rebinding runs only after the new root is assigned to the docking manager, so it
			// sees the new items.
			RebindNamedDockLayoutItems();
			// Notes start hidden, and the toggle button is then synced to match, which leaves it
			// unchecked.
			NotesAnchorable.Hide(true);
			UpdateNotesToggleButton();
		}

		/// <summary>
		/// Null is ignored, so callers may pass the result of a lookup that found nothing.
		/// </summary>
		private void DetachLayoutContent(Xceed.Wpf.AvalonDock.Layout.LayoutContent layoutContent)
		{
			if (layoutContent == null)
			{
				return;
			}

			layoutContent.Content = null;
		}

		/// <summary>
		/// The relative URI is resolved against the application when the bitmap loads. An image
		/// that is missing fails at that point, not here.
		/// </summary>
		private System.Windows.Media.ImageSource CreateDockIcon(string relativePath)
		{
			return new System.Windows.Media.Imaging.BitmapImage(new Uri(relativePath, UriKind.Relative));
		}

		/// <summary>
		/// Handles NotesAnchorable visibility changes to update the notes toggle button.
		/// </summary>
		private void OnNotesAnchorableIsVisibleChanged(object sender, System.EventArgs e)
		{
			UpdateNotesToggleButton();
		}

		private void OnNotesAnchorablePropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
		{
			// Respond to visibility and auto-hide changes
			if (e.PropertyName == "IsVisible" || e.PropertyName == "IsHidden" || e.PropertyName == "IsAutoHidden")
			{
				UpdateNotesToggleButton();
			}
		}

		/// <summary>
		/// Syncs the notes toggle button with the visibility of the notes panel.
		/// </summary>
		private void UpdateNotesToggleButton()
		{
			// Both may be null while the window is still being built, so this returns without
			// touching the button.
			if (btnNotesToggle == null || NotesAnchorable == null)
			{
				return;
			}

			// SetCurrentValue changes IsChecked without overwriting any binding on it. The button
			// is checked only for a pane that is visible and not auto-hidden, so a visible but
			// auto-hidden pane leaves it unchecked.
			btnNotesToggle.SetCurrentValue(System.Windows.Controls.Primitives.ToggleButton.IsCheckedProperty, NotesAnchorable.IsVisible && !NotesAnchorable.IsAutoHidden);
		}

		/// <summary>
		/// Logs the parent chain of a AvalonDock LayoutAnchorable for diagnostics.
		/// </summary>
		private void LogAnchorableParentChain(LayoutAnchorable a)
		{
			// Walks from the given element up through Parent until it reaches null and logs every
			// type name, innermost first. The message always says NotesAnchorable, whatever
			// element is passed in. Any exception is swallowed.
			try
			{
				var names = new System.Collections.Generic.List<string>();
				Xceed.Wpf.AvalonDock.Layout.ILayoutElement el = a;
				while (el != null)
				{
					names.Add(el.GetType().FullName);
					el = el.Parent;
				}
				Logger.LogText("NotesAnchorable parent chain:\r\n" + string.Join("\r\n -> ", names));
			}
			catch { }
		}

		/// <summary>
		/// Set the lesson map style for the display.
		/// </summary>
		private void OnLessonMapStyleToggle(object sender, EventArgs e)
		{
			// The command is chosen by the radio button's Name. Any name other than the two below
			// leaves LabelStyle as it is.
			string command = (sender as Fluent.RadioButton).Name;

			switch (command)
			{
				case "rbShowTitles":
					MainLessonMap.LabelStyle = LabelStyles.Title;
					return;

				case "rbShowIdentifiers":
					MainLessonMap.LabelStyle = LabelStyles.Identifier;
					return;

				default:
					return;
			}
		}
		
		/// <summary>
		/// Open a lesson.
		/// </summary>
		private void OnOpenLessonDialogClick(object sender, RoutedEventArgs e)
		{
			var dialog = new OpenLessonDialog();
			dialog.ShowDialog();

			// The recent list is refreshed only when the dialog closed with a true result. Null
			// and false both skip it.
			if(dialog.DialogResult != null)
				if (dialog.DialogResult == true)
					RecentListDisplay.Refresh();
		}

		/// <summary>
		/// Add a new storyboard to a lesson.
		/// </summary>
		private void OnAddNewStoryboardClick(object sender, RoutedEventArgs e)
		{
			// A database and an open lesson are both required, since the identifier generator
			// below uses both.
			if (StateData.Database == null)
				return;

			if (StateData.Lesson == null)
				return;

            // The storyboard type comes from the clicked menu item's DataContext.
            StoryboardType type = (sender as Fluent.MenuItem).DataContext as StoryboardType;

            Storyboard story = new Storyboard();
			story.Title = "New storyboard";
			story.SBType = type.Name;
			story.Category = type.Category;

			IdentifierGenerator generator = new IdentifierGenerator(StateData.Lesson.LessonID, StateData.Database);
			// The identifier is drawn from the lesson and database in use, keyed by the new
			// storyboard's SBID.
			story.Identifier = generator.GetNextIdentifier(story.SBID);

			MainLessonMap.AddNewStoryboard(story);

            // The new storyboard is made current only after the lesson map has added it.
            StateData.Storyboard = story;
		}

		/// <summary>
		/// Open and close the side panel with the notes.
		/// </summary>
		private void OnNotesToggleClick(object sender, RoutedEventArgs e)
		{
			var toggle = sender as Fluent.ToggleButton;
			// A sender that is not a Fluent ToggleButton counts as unchecked and hides the pane.
			// The button is resynced after either branch.
			if (toggle != null && toggle.IsChecked == true)
			{
				NotesAnchorable.Show();
				NotesAnchorable.IsActive = true;
			}
			else
			{
				// Hide(true) is the same call the layout reset uses to keep Notes hidden.
				NotesAnchorable.Hide(true);
			}

			UpdateNotesToggleButton();
        }

		/// <summary>
		/// This will duplicate the current storyboard and add it to the lesson.
		/// </summary>
		private void OnDuplicateStoryboardClick(object sender, EventArgs e)
		{
			// Needs a database, a lesson and a storyboard selected in the map. If any is missing,
			// the click does nothing.
			if (StateData.Database == null)
				return;
			else if (StateData.Lesson == null)
				return;
			else if (MainLessonMap.CurrentStoryboard == null)
				return;

            IdentifierGenerator generator = new IdentifierGenerator(StateData.Lesson.LessonID, StateData.Database);

			// The map makes the copy with an identifier that the generator derives from the
			// current storyboard's SBID. The copy becomes current only when the map returns one.
			Storyboard copy = MainLessonMap.DuplicateCurrentStoryboard(generator.GetNextIdentifier(MainLessonMap.CurrentStoryboard.SBID));
			if (copy != null)
				StateData.Storyboard = copy;
		}
		
		/// <summary>
		/// Open the canvas editor dialog.
		/// </summary>
		private void OnCanvasEditorButtonClick(object sender, RoutedEventArgs e)
		{
			// Only one canvas editor exists at a time. A loaded one is focused instead of being
			// opened a second time.
			if (_canvasEditorDialog != null && _canvasEditorDialog.IsLoaded)
			{
				_canvasEditorDialog.Focus();
				return;
			}
			else
			{
				_canvasEditorDialog = new CanvasEditorDialog { Owner = this };
				_canvasEditorDialog.DataChanged += this.OnDataChanged;
				_canvasEditorDialog.Closed += this.OnCanvasEditorClose;
				_canvasEditorDialog.SaveRequest += (o, i) => SaveLesson(false);
				// ActiveWindows.CanvasEditor is set on Loaded, after the dialog's Canvas exists,
				// not at construction.
				_canvasEditorDialog.Loaded += (o, i) => ActiveWindows.CanvasEditor = _canvasEditorDialog.Canvas;
				_canvasEditorDialog.PropertyFocusChanged += this.OnPropertyFocusChanged;
				_canvasEditorDialog.UndoExecuted += OnUndoCommandExecuted;
				_canvasEditorDialog.RedoExecuted += OnRedoCommandExecuted;

				_canvasEditorDialog.Show();
			}
		}
		/// <summary>
		/// Disposes the dialog, removes this handler and clears both references, so the next click
		/// builds a new editor.
		/// </summary>
		private void OnCanvasEditorClose(object sender, EventArgs e)
		{
			_canvasEditorDialog.Dispose();
			_canvasEditorDialog.Closed -= this.OnCanvasEditorClose;
			_canvasEditorDialog = null;
			ActiveWindows.CanvasEditor = null;
		}
		
		/// <summary>
		/// Open the current storyboard in the ConnectServer browser.
		/// </summary>
		private void OnBrowserPreviewClick(object sender, RoutedEventArgs e)
		{
			// Nothing happens when there is no ConnectServer manager.
			if (Components.ConnectServerManager != null)
			{
				try
				{
					// ViewerPath defaults to an empty string, and tokens are expanded before the
					// file check. A blank or missing path shows an error and stops.
					string filename = HelperFunctions.DetokenizePath(ProjectProperties.General.GetString("ViewerPath", ""));
                    if (string.IsNullOrWhiteSpace(filename) || File.Exists(filename) == false)
                    {
                        System.Windows.MessageBox.Show("Viewer path does not exist.  The viewer path can be set in Project Settings.", "Preview Error", MessageBoxButton.OK, MessageBoxImage.Hand);
                        return;
                    }

					PersistedPropertiesCollection properties = new PersistedPropertiesCollection("properties");

					// Each preview registers as a new application under a fresh GUID, typed as
					// Browser and pointing at the viewer file.
					properties.SetString("ApplicationID", Guid.NewGuid().ToString());
					properties.SetInt("ApplicationType", (int)ApplicationTypes.Browser);
					properties.SetString("ApplicationFilename", filename);

					Components.ConnectServerManager.AddApplication(properties);
				}
				catch (Exception ex)
				{
					// Any failure while registering is shown to the user in a message box, not
					// rethrown.
					System.Windows.MessageBox.Show(ex.Message);
				}
			}
		}

		/// <summary>
		/// Open the find dialog.
		/// </summary>
		private void OnFindClick(object sender, EventArgs e)
		{
			FindDialog dialog = new FindDialog();
			dialog.Show();
		}

		/// <summary>
		/// Open the go to dialog.
		/// </summary>
		private void OnNavigateClick(object sender, EventArgs e)
		{
			GoToStoryboardDialog dialog = new GoToStoryboardDialog();
			dialog.Show();
		}

		/// <summary>
		/// Open the lesson properties dialog.
		/// </summary>
		private void OnLessonDataClick(object sender, EventArgs e)
		{
			if (StateData.Lesson == null)
				return;

			// Same single-instance pattern as the canvas editor: a loaded dialog is focused,
			// otherwise a new one is built for the current lesson.
			if (_lessonPropertiesDialog != null && _lessonPropertiesDialog.IsLoaded)
			{
				_lessonPropertiesDialog.Focus();
				return;
			}
			else
			{
				_lessonPropertiesDialog = new LessonProperties(StateData.Lesson);
				_lessonPropertiesDialog.DataChanged += this.OnDataChanged;
				_lessonPropertiesDialog.PropertyFocusChanged += this.OnPropertyFocusChanged;
				_lessonPropertiesDialog.Closed += this.OnLessonPropertiesDialogClose;
				_lessonPropertiesDialog.Loaded += (o, i) => ActiveWindows.LessonPropertiesEditor = _lessonPropertiesDialog;
				_lessonPropertiesDialog.UndoExecuted += OnUndoCommandExecuted;
				_lessonPropertiesDialog.RedoExecuted += OnRedoCommandExecuted;

				_lessonPropertiesDialog.Show();

				// This second Closed handler is attached after Show and tells the ConnectServer
				// manager that lesson data was updated each time the dialog closes.
				_lessonPropertiesDialog.Closed += (s, ev) => Components.ConnectServerManager.LessonDataUpdated();
			}
		}
		private void OnLessonPropertiesDialogClose(object sender, EventArgs e)
		{
			// Removes the handlers from the closed dialog and clears both references, so the next
			// click creates a new dialog.
			_lessonPropertiesDialog.Closed -= this.OnCanvasEditorClose;
			_lessonPropertiesDialog.DataChanged -= this.OnDataChanged;
			_lessonPropertiesDialog.PropertyFocusChanged -= this.OnPropertyFocusChanged;
			_lessonPropertiesDialog = null;
			ActiveWindows.LessonPropertiesEditor = null;
		}

		/// <summary>
		/// Open the storyboard classification manager.
		/// </summary>
		private void OnSbClassificationsClick(object sender, RoutedEventArgs e)
		{
			ClassificationAssignerDialog dialog = new ClassificationAssignerDialog();
			dialog.LessonChanged += this.OnLessonDataChanged;
			// ShowDialog blocks until the dialog closes, so LessonChanged is removed only after
			// the dialog is finished.
			dialog.ShowDialog();
			dialog.LessonChanged -= this.OnLessonDataChanged;
		}

		/// <summary>
		/// Open the purged storyboards dialog.
		/// </summary>
		private void OnPurgeRecoverClick(object sender, EventArgs e)
		{
			// Unlike the other dialogs, an open instance is detected only by a non-null field,
			// which the Closed handler below clears.
			if (_recoverPurgeDialog != null)
			{
				_recoverPurgeDialog.Activate();
			}
			else
			{
				_recoverPurgeDialog = new RecoverPurgeStoryboardsDialog();
				_recoverPurgeDialog.LessonChanged += this.OnLessonDataChanged;
				_recoverPurgeDialog.StoryboardsChanged += this.OnStoryboardCollectionChanged;

				// On close, the lambda unsubscribes both handlers before clearing the field.
				_recoverPurgeDialog.Closed += ((object s, EventArgs args) =>
				{
					_recoverPurgeDialog.LessonChanged -= this.OnLessonDataChanged;
					_recoverPurgeDialog.StoryboardsChanged -= this.OnStoryboardCollectionChanged;

					_recoverPurgeDialog = null;
				});

				_recoverPurgeDialog.Show();
			}
		}

		/// <summary>
		/// Only UpdateOrphanedStoryboardCount sets this value, and it raises change notifications
		/// for both properties.
		/// </summary>
		public int OrphanedStoryboardCount { get; private set; }
		public bool HasOrphanedStoryboards => OrphanedStoryboardCount > 0;

		private void UpdateOrphanedStoryboardCount()
		{
			int count = 0;
			// Any exception from the lookup is swallowed and the count is treated as 0.
			try { count = LessonForAi.UnmappedStoryboardIds(StateData.Lesson).Count; } catch { }
			// Notifications are raised only on a real change. Going from 3 to 3 raises nothing.
			// Going from 3 to 0 updates the value and notifies both properties, so
			// HasOrphanedStoryboards becomes false.
			if (count == OrphanedStoryboardCount)
				return;
			OrphanedStoryboardCount = count;
			NotifyPropertyChanged(nameof(OrphanedStoryboardCount));
			NotifyPropertyChanged(nameof(HasOrphanedStoryboards));
		}

		/// <summary>
		/// Opens the lesson metadata editor
		/// </summary>
		private void OnShowMetadataEditor(object sender, System.Windows.RoutedEventArgs e)
		{
			LessonMetadataEditor editor = new LessonMetadataEditor();
			editor.Show();
		}

		private void EnsureSmartContentAssistantDocument()
		{
			// An existing document is reused only while it still sits in the layout. One with no
			// Parent is replaced by a new document.
			if (_smartContentAssistantDocument != null && _smartContentAssistantDocument.Parent != null)
			{
				return;
			}

			// The assistant goes into the pane that holds the preview tab when one is found,
			// otherwise into the first document pane in the layout. If no pane exists, nothing is
			// added.
			LayoutDocumentPane targetPane = FindParent<LayoutDocumentPane>(_previewTab) ?? _dockingManager.Layout.Descendents().OfType<LayoutDocumentPane>().FirstOrDefault();
			if (targetPane == null)
			{
				return;
			}

			var document = new LayoutDocument
			{
				ContentId = SmartContentAssistantContentId,
				Title = "Smart Content Assistant",
				Content = EnsureSmartContentAssistant(),
				CanClose = false
			};

			targetPane.Children.Add(document);
			AttachSmartContentAssistantDocument(document);
		}

		/// <summary>
		/// Creates the assistant lazily and keeps a single instance until
		/// ShutDownSmartContentAssistant clears it.
		/// </summary>
		private SmartContentAssistant EnsureSmartContentAssistant()
		{
			if (_smartContentAssistant != null)
			{
				return _smartContentAssistant;
			}

			_smartContentAssistant = new SmartContentAssistant();
			_smartContentAssistant.StoryboardUpdated += this.SmartContentAssistant_StoryboardUpdatedInLesson;
			_smartContentAssistant.DataChanged += this.OnDataChanged;
			// Routes by change type. For StoryboardUpdated, the updated storyboard's SBID is used
			// when one is given, otherwise the current storyboard's SBID. LessonUpdated refreshes
			// the current storyboard with no ID. Every other type queues a refresh of the open
			// canvas.
			_smartContentAssistant.DataChanged += (o, args) =>
			{
				if (args.ChangeType == DataChangeTypes.StoryboardUpdated)
				{
					var updated = args.NewData as Storyboard;
					MainLessonMap.UpdateStoryboard(updated?.SBID ?? StateData.Storyboard?.SBID);
					RefreshCurrentStoryboardFromLesson(updated?.SBID);
					return;
				}

				if (args.ChangeType == DataChangeTypes.LessonUpdated)
				{
					RefreshCurrentStoryboardFromLesson(null);
					return;
				}

				QueueOpenCanvasRefresh();
			};

			return _smartContentAssistant;
		}

		private void AttachSmartContentAssistantDocument(LayoutDocument document)
		{
			// Passing the document that is already attached returns early, so its Closed handler
			// is never subscribed twice.
			if (ReferenceEquals(document, _smartContentAssistantDocument))
			{
				return;
			}

			// Closed is moved from the old document to the new one, so at most one document is
			// watched at a time. Passing null just stops watching.
			if (_smartContentAssistantDocument != null)
			{
				_smartContentAssistantDocument.Closed -= OnSmartContentAssistantDocumentClosed;
			}

			_smartContentAssistantDocument = document;

			if (_smartContentAssistantDocument != null)
			{
				_smartContentAssistantDocument.Closed += OnSmartContentAssistantDocumentClosed;
			}
		}

		private void OnSmartContentAssistantDocumentClosed(object sender, EventArgs e)
		{
			// The document is detached before the assistant shuts down. Ensuring the document
			// again later builds a fresh assistant.
			AttachSmartContentAssistantDocument(null);
			ShutDownSmartContentAssistant();
		}

		private void ShutDownSmartContentAssistant()
		{
			if (_smartContentAssistant == null)
			{
				return;
			}

			// Shutdown runs on the assistant before its handlers are removed and the field is
			// cleared.
			_smartContentAssistant.Shutdown();
			_smartContentAssistant.StoryboardUpdated -= this.SmartContentAssistant_StoryboardUpdatedInLesson;
			_smartContentAssistant.DataChanged -= this.OnDataChanged;
			_smartContentAssistant = null;
		}

		private void RebindSmartContentAssistantDocument()
		{
			// Looks up the document by its ContentId without regard to case, attaches it, then
			// ensures one exists in case none was found.
			var document = _dockingManager.Layout.Descendents().OfType<LayoutDocument>().FirstOrDefault(d => string.Equals(d.ContentId, SmartContentAssistantContentId, StringComparison.OrdinalIgnoreCase));
			AttachSmartContentAssistantDocument(document);
			EnsureSmartContentAssistantDocument();
			if (_smartContentAssistantDocument != null)
			{
				// CanClose and the icon are set again on whichever document ends up attached. The
				// preview tab gets its eye icon here too.
				_smartContentAssistantDocument.CanClose = false;
				_smartContentAssistantDocument.IconSource = CreateDockIcon("Images/icon-AI_assistant.png");
			}
			if (_previewTab != null)
			{
				_previewTab.IconSource = CreateTabIcon(FontAwesomeIcon.Eye);
			}
		}
	}
}
