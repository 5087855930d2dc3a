/*
 * Hosts an AI chat panel that turns a typed lesson description into lesson JSON through a
 * LessonResponsesService and applies that JSON to StateData.Lesson, raising DataChanged so the
 * host can record an undoable update. Setting Session builds the service, loads the lesson and
 * storyboard JSON schemas from the application folder and raises ClientReady.
 * InitializeAsssistantAsync then gives the service the project's layout summaries, common layout
 * and guideline markdown, and sets IsInititialized. A generate click first builds a base lesson
 * when the default map is empty, then runs the main workflow in the chosen GenerationMode.
 * Results, warnings and source lists are shown as chat rows, and the settings properties forward
 * to LessonMediaSettings and AiDiagnosticsLog while raising PropertyChanged for XAML bindings.
 */
using ImpressionScribe.AI.OpenAI;
using ImpressionCanvas;
using Impression.Components;
using Impression.Connect;
using Impression.DB;
using Impression.Editors.DataEditors;
using Impression.Editors.MapEditors;
using Impression.Persistence;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Newtonsoft.Json.Schema;
using OpenAI.Chat;
using Microsoft.Web.WebView2.Core;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Text.RegularExpressions;
using System.Text.Json;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Interop;
using System.Windows.Media;
using System.Windows.Media.Effects;
using System.Windows.Media.Imaging;
using System.Xml;
using System.Xml.Linq;
using Xceed.Wpf.Toolkit;
using Grid = System.Windows.Controls.Grid;

namespace ImpressionScribe.AI.OpenAI
{
	public partial class LessonAssistant : UserControl, INotifyPropertyChanged
    {
		/// <summary>
		/// Selects the workflow that GenerateLessonWorkflowAsync runs; ConfirmOverwrite asks before
		/// continuing only for OnePass and TwoPass.
		/// </summary>
		public enum LessonGenerationMode
		{
			OnePass, TwoPass, Pass2Only, AddToLesson
		}

		/// <summary>
		/// Placement for the AddToLesson mode, built by ResolveAddToLessonRequest before the
		/// request starts and passed unchanged to the service.
		/// </summary>
		public class AddToLessonRequest
		{
			public AddToLessonPlacement Placement { get; set; }

			/// <summary>
			/// Set only for the two selection-based placements; prepend and append requests leave
			/// it null.
			/// </summary>
			public string AnchorSbid { get; set; }

			/// <summary>
			/// The default map's name, or "primary" when the lesson has no default map.
			/// </summary>
			public string MapName { get; set; }
		}

		/// <summary>
		/// The first two values come from a selected storyboard; the last two come from the
		/// placement dialog when there is no usable selection.
		/// </summary>
		public enum AddToLessonPlacement { AsChildrenOfSelected, AfterSelected, PrependToMap, AppendToMap }

		private bool _isInititialized;
        private LessonResponsesService _lessonResponseService;
		private LessonGenerationMode _lessonGenerationMode;
		/// <summary>
		/// Identifier of the lesson written by a generate in this chat; ConfirmOverwrite compares
		/// against it, and ClearChat sets it back to null.
		/// </summary>
		private string _lessonWrittenThisConversation;
		private bool _hasConversation;
		/// <summary>
		/// Re-raised from the service's own event, always queued onto this control's dispatcher.
		/// </summary>
		public event StoryboardUpdatedEventHandler StoryboardUpdated;
        public event EventHandler ClientReady;
        public event DataChangedEventHandler DataChanged;
		/// <summary>
		/// Raised only by the busy overlay's cancel button; the control itself only reads Token and
		/// never cancels a request directly.
		/// </summary>
		public event EventHandler CancelRequested;
		
		public bool IsInititialized 
		{
			get { return _isInititialized; }
			set 
			{ 
				// Raises PropertyChanged only on a real change, so repeated sets do not refresh
				// bindings.
				if (_isInititialized != value)
				{
					_isInititialized = value;
					OnPropertyChanged(nameof(IsInititialized));
				}
			}
		}

		public LessonGenerationMode GenerationMode
		{
			get { return _lessonGenerationMode; }
			set 
			{ 
				// Besides GenerationMode, all four Is* flags are raised because each one derives
				// from it, which keeps every bound radio button in step.
				if (_lessonGenerationMode != value)
				{
					_lessonGenerationMode = value;
					OnPropertyChanged(nameof(GenerationMode));
					OnPropertyChanged(nameof(IsOnePass));
					OnPropertyChanged(nameof(IsTwoPass));
					OnPropertyChanged(nameof(IsPass2Only));
					OnPropertyChanged(nameof(IsAddToLesson));
				}
			 
			}
		}

		public bool IsOnePass
		{
			get { return GenerationMode == LessonGenerationMode.OnePass; }
			set
			{
				// False is ignored, so a radio button unchecking itself when another is chosen
				// cannot overwrite the mode the other button just set.
				if (value) GenerationMode = LessonGenerationMode.OnePass;
			}
		}

        public bool IsTwoPass
        {
            get { return GenerationMode == LessonGenerationMode.TwoPass; }
            set
            {
                if (value) GenerationMode = LessonGenerationMode.TwoPass;
            }
        }

        public bool IsPass2Only
		{
			get { return GenerationMode == LessonGenerationMode.Pass2Only; }
			set
			{
				if (value) GenerationMode = LessonGenerationMode.Pass2Only;
			}
		}

		public bool IsAddToLesson
		{
			get { return GenerationMode == LessonGenerationMode.AddToLesson; }
			set
			{
				if (value) GenerationMode = LessonGenerationMode.AddToLesson;
			}
		}

        /// <summary>
        /// Pass-through lists from LessonMediaSettings that supply the choices for the settings
        /// combo boxes.
        /// </summary>
        public IReadOnlyList<string> GraphicsModes => LessonMediaSettings.GraphicsModes;
		public IReadOnlyList<string> GraphicsQualities => LessonMediaSettings.GraphicsQualities;
		public IReadOnlyList<string> NarrationModes => LessonMediaSettings.NarrationModes;
		public IReadOnlyList<string> Voices => LessonMediaSettings.Voices;

        public string SelectedGraphicsMode
		{
			get { return LessonMediaSettings.GraphicsModeLabel; }
			set
			{
				// The label is stored in LessonMediaSettings, and IsProductionGraphics is raised
				// too because it is read back from the graphics mode that this label sets.
				LessonMediaSettings.GraphicsModeLabel = value;
				OnPropertyChanged(nameof(SelectedGraphicsMode));
				OnPropertyChanged(nameof(IsProductionGraphics));
			}
		}

		public bool IsProductionGraphics => LessonMediaSettings.GraphicsMode == LessonGraphicsMode.Production;

		public string SelectedGraphicsQuality
		{
			get { return LessonMediaSettings.GraphicsQualityLabel; }
			set
			{
				LessonMediaSettings.GraphicsQualityLabel = value;
				OnPropertyChanged(nameof(SelectedGraphicsQuality));
			}
		}

		public string SelectedNarrationMode
		{
			get { return LessonMediaSettings.NarrationModeLabel; }
			set
			{
				// IsNarrationEnabled is read from LessonMediaSettings, so it is raised alongside
				// the label after every set.
				LessonMediaSettings.NarrationModeLabel = value;
				OnPropertyChanged(nameof(SelectedNarrationMode));
				OnPropertyChanged(nameof(IsNarrationEnabled));
			}
		}

		public bool IsNarrationEnabled => LessonMediaSettings.NarrationEnabled;

		public string SelectedVoice
		{
			get { return LessonMediaSettings.VoiceLabel; }
			set
			{
				LessonMediaSettings.VoiceLabel = value;
				OnPropertyChanged(nameof(SelectedVoice));
			}
		}

		public IReadOnlyList<string> PolygonPointSpacings => LessonMediaSettings.PolygonPointSpacings;

		public bool KeepDiagnosticsLog
		{
			get { return AiDiagnosticsLog.Enabled; }
			set
			{
				// Writes a static flag, so the setting is shared by everything that uses
				// AiDiagnosticsLog, not only this control.
				AiDiagnosticsLog.Enabled = value;
				OnPropertyChanged(nameof(KeepDiagnosticsLog));
			}
		}

		private void OnOpenDiagnosticsFolderClick(object sender, RoutedEventArgs e)
		{
			try
			{
				// The folder is created first so Explorer always opens an existing path; the path
				// is quoted so spaces survive as one argument.
				Directory.CreateDirectory(AiDiagnosticsLog.Folder);
				System.Diagnostics.Process.Start("explorer.exe", "\"" + AiDiagnosticsLog.Folder + "\"");
			}
			catch (Exception ex)
			{
				AiMessageBox.Show(this, "The log folder could not be opened: " + ex.Message, "AI Diagnostics", MessageBoxButton.OK, MessageBoxImage.None);
			}
		}

		public string SelectedPolygonPointSpacing
		{
			get { return LessonMediaSettings.PolygonPointSpacingLabel; }
			set
			{
				LessonMediaSettings.PolygonPointSpacingLabel = value;
				OnPropertyChanged(nameof(SelectedPolygonPointSpacing));
			}
		}
		
		// File lists
		private string _layout = string.Empty;
		private string _storyboardGuidelinesMarkdown = string.Empty;
		private string _lessonGuidelinesMarkdown = string.Empty;
		/// <summary>
		/// Holds the same list instance as the ReferenceFiles dependency property, and is passed to
		/// both the base and the main generation calls.
		/// </summary>
		private List<UploadedAssistantFile> _referenceFiles = new List<UploadedAssistantFile>();

		/// <summary>
		/// Stays CancellationToken.None until a caller sets Token; it is then passed to the
		/// operation hub and to service initialization.
		/// </summary>
		private CancellationToken _token = CancellationToken.None;

		//Token to add to the OpenAI request to allow operations to be cancelled
		public CancellationToken Token { get { return _token; } set { _token = value; } }

		public LessonAssistant()
        {
            InitializeComponent();
			// DataContext is this control itself, so the XAML binds directly to the properties
			// defined here.
			this.DataContext = this;
			// Read the storyboard and lesson guidelines
			_storyboardGuidelinesMarkdown = SmartContentAssistant.ReadGuide("StoryboardGenerationGuidelines.md");
            _lessonGuidelinesMarkdown = SmartContentAssistant.ReadGuide("LessonGenerationGuidelines.md");
			// The field already defaults to OnePass, so this assignment does not raise a change
			// notification.
			GenerationMode = LessonGenerationMode.OnePass;
		}

        #region Session
        // Dependency Property for Session
        public static readonly DependencyProperty SessionProperty =
			DependencyProperty.Register(
				"Session",
				typeof(IAiSession),
				typeof(LessonAssistant),
				new FrameworkPropertyMetadata(default(IAiSession), OnSessionChanged));

		public IAiSession Session
		{
			get { return (IAiSession)GetValue(SessionProperty); }
			set { SetValue(SessionProperty, value); }
		}

		/// <summary>
		/// Replacing the session builds a fresh service but leaves IsInititialized unchanged; Reset
		/// clears that flag so InitializeAsssistantAsync runs again.
		/// </summary>
		private static void OnSessionChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
		{
            //Clear the service if the session is set to null
            if (e.NewValue == null)
			{
				(d as LessonAssistant)._lessonResponseService = null;
				// With a null session, the service is dropped and ClientReady is not raised.
				return;
            }

			//Set the session
			(d as LessonAssistant).SetSession();

			//Invoke the ClientReady event to notify that the lesson assistant is ready for use					
			(d as LessonAssistant).ClientReady?.Invoke(d, EventArgs.Empty);
        }
   
		/// <summary>
		/// If SetSession throws, the exception leaves through the property setter and ClientReady
		/// is never raised for that session.
		/// </summary>
		private void SetSession()
		{
            // Initialize the LessonResponsesService with the validated session
            try
			{
                // The service's StoryboardUpdated event is relayed through this control so that
                // listeners receive it on the UI thread.
                _lessonResponseService = new LessonResponsesService(Session);
                _lessonResponseService.StoryboardUpdated += LessonResponseService_StoryboardUpdated;

				// Both schema files are read relative to the application base directory; a missing
				// file ends as an InvalidOperationException from the catch below.
				string lessonSchemaContent = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "AI/Resources/Lesson.schema.json"));
				string storyboardSchemaCOntent = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "AI/Resources/Storyboard.schema.json"));

				//Parse the schema
				_lessonResponseService.SetLessonJsonSchema(lessonSchemaContent);
				_lessonResponseService.SetStoryboardJsonSchema(storyboardSchemaCOntent);

            }
            catch (ArgumentException argEx)
			{
				// ArgumentException is rewrapped with a message about the session, while any other
				// failure gets the generic wrapper below.
				throw new ArgumentException("Invalid AI session provided. Ensure the provider is properly initialized.", argEx);
			}
			catch (Exception ex)
			{
				throw new InvalidOperationException("Failed to initialize LessonResponsesService. See inner exception for details.", ex);
			}
        }
        #endregion

        #region AI Request Options
        // Reasoning options
        public IReadOnlyList<ReasoningOption> ReasoningOptions => AiReasoningOptions.All;
		/// <summary>
		/// Starts at the shared default instance; the setter uses reference equality because the
		/// options are the objects listed in AiReasoningOptions.All.
		/// </summary>
		private ReasoningOption _selectedReasoningOption = AiReasoningOptions.Default;
		public ReasoningOption SelectedReasoningOption
		{
			get => _selectedReasoningOption;
			set
			{
				if (!ReferenceEquals(_selectedReasoningOption, value))
				{
					_selectedReasoningOption = value;
					OnPropertyChanged(nameof(SelectedReasoningOption));
				}
			}
		}
		#endregion

		// Files the Assistant uses for the lesson
		#region Files 
		// Dependency Property for Files
		public static readonly DependencyProperty ReferenceFilesProperty =
			DependencyProperty.Register(
				"ReferenceFiles",
				typeof(List<UploadedAssistantFile>),
				typeof(LessonAssistant),
				new FrameworkPropertyMetadata(default(List<UploadedAssistantFile>), OnReferenceFilesChanged));

		public List<UploadedAssistantFile> ReferenceFiles
		{
			get { return (List<UploadedAssistantFile>)GetValue(ReferenceFilesProperty); }
			set { SetValue(ReferenceFilesProperty, value); }
		}

		private static void OnReferenceFilesChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
		{
			if ((d as LessonAssistant) is LessonAssistant control)
			{
				control.SetReferenceFiles();
			}
        }

		private void SetReferenceFiles()
		{
			// Copies the reference only, so later edits to that list are visible here, and
			// clearing the property leaves this field null.
			_referenceFiles = ReferenceFiles;
		}
		#endregion

		public event PropertyChangedEventHandler PropertyChanged;

		protected virtual void OnPropertyChanged(string propertyName)
		{
			PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
		}

		/// <summary>
		/// Sets the IsInitialize flag to false.
		/// This is required to allow the Lesson Assistant attached to a project to be reinitialized.  
		/// </summary>
		public void Reset()
		{
			IsInititialized = false;
        }

        private void OnLoaded(object sender, RoutedEventArgs e)
		{

		}

		private void OnCancelBusyOperationClick(object sender, RoutedEventArgs e)
		{
			CancelRequested?.Invoke(this, EventArgs.Empty);
		}



        void LessonResponseService_StoryboardUpdated(object sender, StoryboardUpdatedEventArgs e)
		{
			// Pass the update on to the listeners on the UI thread
			Dispatcher.BeginInvoke(new Action(() =>
			{
				StoryboardUpdated?.Invoke(this, e);
			}));
		}

		private void OnResetConversationClick(object sender, RoutedEventArgs e)
		{
            // Reset the conversation
            _lessonResponseService.ResetThread();
			ClearChat();
		}

		/// <summary>
		/// Returns true without asking unless this chat already wrote the current lesson. Example:
		/// in TwoPass mode, after a run wrote lesson "L1", a second run on "L1" asks; after
		/// ClearChat, or on another lesson, it does not.
		/// </summary>
		private bool ConfirmOverwrite()
		{
			if (GenerationMode != LessonGenerationMode.OnePass && GenerationMode != LessonGenerationMode.TwoPass) return true;
			string identifier = StateData.Lesson?.Identifier;
			if (string.IsNullOrEmpty(_lessonWrittenThisConversation)
				|| !string.Equals(identifier, _lessonWrittenThisConversation, StringComparison.Ordinal)) return true;
			return AiMessageBox.Show(this,
				"The storyboards in this lesson will be overwritten if you continue. Only their titles are kept.\n\nTo update the lesson instead, choose Pass 2 only (enhance).\n\nOverwrite the storyboards?",
				"Overwrite the lesson", MessageBoxButton.YesNo, MessageBoxImage.Warning) == MessageBoxResult.Yes;
		}

		#region Generate
		private async void OnGenerateLessonClick(object sender, RoutedEventArgs e)
		{
			// Checks run in order: description, then layout data (empty until
			// InitializeAsssistantAsync succeeds), then overwrite confirmation. No busy state is
			// shown until all three pass.
			if (string.IsNullOrWhiteSpace(LessonDescriptionInput.Text))
			{
				AiMessageBox.Show(this, "Please enter a lesson description.", "Error", MessageBoxButton.OK, MessageBoxImage.Error);
				return;
            }

            if (string.IsNullOrWhiteSpace(_layout))
			{
				AiMessageBox.Show(this, "No layout data available. Please ensure the project properties are set correctly.", "Error", MessageBoxButton.OK, MessageBoxImage.Error);
				return;
			}

			if (!ConfirmOverwrite())
			{
				return;
			}

			try
            {
                // Set the busy indicator message
                _busyIndicator.BusyContent = @"Generating lesson.  This may take a while.";
				_busyIndicator.IsBusy = true;

				// Add the user's message to the chat
				AddChatMessage(LessonDescriptionInput.Text, true);

				// Capture input before clearing
				string currentInput = LessonDescriptionInput.Text;
				LessonDescriptionInput.Text = string.Empty;

				System.Diagnostics.Stopwatch sw = System.Diagnostics.Stopwatch.StartNew();
				// The mode is captured before any await, so switching modes while a request runs
				// does not change how its result is handled.
				LessonGenerationMode requestedGenerationMode = GenerationMode;
				LessonGenerationResponse response;
				// An empty default map means there is no structure yet, so a base pass runs first.
				// Any early return below still passes through the finally block, which clears the
				// busy indicator.
				if (StateData.Lesson.Maps.DefaultMap.Length == 0)
				{
					_busyIndicator.BusyContent = @"Generating base lesson structure...";
					LessonGenerationResponse baseResponse = await GenerateBaseLessonAsync(currentInput, _referenceFiles);

					switch (baseResponse.ResponseType)
					{
						case LessonGenerationResponseTypes.Lesson:
							
							// The base lesson is applied as its own undo command; the clone taken
							// next therefore captures the lesson after the base pass.
							UpdateLessonFromJson(baseResponse.LessonJson);
							AddSourcesRow(baseResponse.ServiceResult?.References);

							break;

						case LessonGenerationResponseTypes.ValidationFailed:
							HandleLessonValidationFailure(baseResponse.LessonJson, baseResponse.Message);
							return;
						
						case LessonGenerationResponseTypes.Message:
							AddChatMessage(baseResponse.Message, true);
							return;
						default:
							AddChatMessage("Failed to generate the base lesson structure.", true);
							return;
					}
				}

				// Clone the lesson before generation so the update command knows what it changed (its OldValue in the undo bar)
				Lesson baseLesson = (Lesson)StateData.Lesson.Clone();

				_busyIndicator.BusyContent = @"Generating lesson content...";
                response = await GenerateLessonAsync(currentInput, _referenceFiles);

                sw.Stop();

                switch (response.ResponseType)
				{
					case LessonGenerationResponseTypes.Message:
						AddChatMessage(response.Message, false);
						break;

					case LessonGenerationResponseTypes.Lesson:
						// Counts only the storyboards that belong to the lesson, so storyboards
						// parked during add-to-lesson are not reported.
						int storyboardCount = CountStoryboards(response.LessonJson);
						LessonResponsesService.LessonServiceResult result = response.ServiceResult;
						AddChatMessage($"Lesson updated. Generated {storyboardCount} Storyboards in {FormatDuration(sw.Elapsed)}.", false);
						_lessonWrittenThisConversation = StateData.Lesson?.Identifier;
						if (result != null)
						{
							// Only an add-to-lesson run that actually added storyboards applies
							// the returned JSON here; in every other case the update below
							// compares StateData.Lesson as the workflow left it against
							// baseLesson.
							bool addToLessonAppliedExplicitly = requestedGenerationMode == LessonGenerationMode.AddToLesson
								&& result.AddedStoryboardSbids.Count > 0;
							if (addToLessonAppliedExplicitly)
							{
								UpdateLessonFromJson(response.LessonJson, baseLesson);
								AddChatMessage($"Added {result.AddedStoryboardSbids.Count} storyboard(s) to the lesson map.", false);
							}

							if (result.PartiallyUpdatedStoryboardSbids.Count > 0)
							{
								AddChatMessage("Some storyboards were only partially updated: " + string.Join(", ", result.PartiallyUpdatedStoryboardSbids), false);
							}

							if (result.FailedStoryboardSbids.Count > 0)
							{
								AddChatMessage("Some storyboards could not be updated: " + string.Join(", ", result.FailedStoryboardSbids), true);
							}

							// If add-to-lesson already UpdateLessonFromJson'd, the map and storyboards are in the command that
							// just fired (undoing it reverts the whole request). Adding the per-storyboard commands too would
							// put one storyboard back a second time on undo.
							if (!addToLessonAppliedExplicitly
								&& (result.FullyUpdatedStoryboardSbids.Count > 0 || result.PartiallyUpdatedStoryboardSbids.Count > 0))
							{
								// One lesson-level command covers every storyboard change in this
								// run, with the pre-generation clone as its old value.
								DataChanged?.Invoke(this, new DataChangedEventArgs(
									"Lesson",
									StateData.Lesson.Clone(),
									baseLesson,
									DataChangeTypes.Update,
									sender: null,
									owner: null,
									parent: null));
							}

							foreach (string warning in result.StoryboardWarnings)
							{
								AddChatMessage(warning, false);
							}
							AddSourcesRow(result.References);
						}

						break;
                    default:
                        AddChatMessage("No lesson was generated.", false);
                        break;
                }
			}
			catch (OperationCanceledException ex)
            {
                // Cancellation is shown both in the chat and in a message box owned by the parent
                // window.
                AddChatMessage($"AI request canceled. {ex.Message}", true);
                AiMessageBox.Show(Window.GetWindow(this),
				$"AI request canceled. {ex.Message}",
				"Request Canceled",
				MessageBoxButton.OK,
				MessageBoxImage.None);
            }
			catch (Exception ex)
			{
                AddChatMessage(ex.Message, true);
				AiMessageBox.Show(this, $"Error generating lesson.\n\nError:{ex.Message}", "Error", MessageBoxButton.OK, MessageBoxImage.Error);
			}
			finally
            {
                //Clear the busy indicator
                _busyIndicator.IsBusy = false;
            }
        }

		/// <summary>
		/// Guard failures are returned as Message responses rather than thrown, and the caller
		/// writes them to the chat.
		/// </summary>
		private async Task<LessonGenerationResponse> GenerateBaseLessonAsync(
	        string input,
	       IEnumerable<UploadedAssistantFile> refFiles)
        {

	        if (StateData.Lesson == null)
		        return new LessonGenerationResponse { ResponseType = LessonGenerationResponseTypes.Message, Message = "No Active Lesson." };

	        if (_lessonResponseService == null)
		        return new LessonGenerationResponse { ResponseType = LessonGenerationResponseTypes.Message, Message = "Lesson Assistant Service is not initialized." };

	        if (string.IsNullOrWhiteSpace(input))
		        return new LessonGenerationResponse { ResponseType = LessonGenerationResponseTypes.Message, Message = "Please enter a lesson description." };

            // Opens an operation in the "lesson" lane; op.Token is passed to the service, and
            // op.IsCurrent reports whether a later operation has replaced this one.
            using (AiOperationHub.OperationScope op = AiOperationHub.Instance.Begin("lesson", _token))
            {
                // The lesson's hash code is taken before the request and again after it; a
                // different value marks the result as stale.
                string lessonStamp = StateData.Lesson?.GetHashCode().ToString() ?? "no-lesson";
                try
                {
                    // Model choice falls back from the selector's item to the first session model,
                    // and then to a fixed model name.
                    string selectedModel = ModelSelector.SelectedItem?.ToString() ?? SessionModelList.Models[0] ?? "gpt-5";
                    // Progress<T> captures the synchronization context of the UI thread here, so
                    // its callbacks can safely add chat rows and update the busy text.
                    IProgress<string> progressLog = new Progress<string>(msg =>
                    {
                        AddChatMessage(msg, false);
                        _busyIndicator.BusyContent = msg;
                    });

                    LessonResponsesService.LessonServiceResult result =
                        await _lessonResponseService.GenerateBaseLessonWithValidationAsync(
                            input,
                            refFiles,
                            selectedModel,
                            SelectedReasoningOption,
                            "Return ONLY the corrected lesson JSON (no markdown, no commentary)." +
                            "Output MUST be valid JSON with double quotes and no trailing commas." +
                            "Generate a base lesson only. Keep storyboard objects empty/minimal." +
                            "Every map item must have a matching storyboard." +
                            "Keep property objects in the form { \"type\": \"...\", \"value\": ... }.",
                            maxRepairAttempts: 3,
                            progress: progressLog,
                            token: op.Token);

                    // Drop the result if the lesson editor changed or the lane was superseded while the request was out
                    string currentStamp = StateData.Lesson?.GetHashCode().ToString() ?? "no-lesson";
                    // A stale result is turned into a cancellation, so the caller reports it as a
                    // canceled request and never applies it.
                    if (!op.IsCurrent() || lessonStamp != currentStamp)
                        throw new OperationCanceledException("Lesson generation became stale (lane superseded).", null, op.Token);

                    if (result.IsValid)
                    {
                        return new LessonGenerationResponse
                        {
                            ResponseType = LessonGenerationResponseTypes.Lesson,
                            LessonJson = result.LessonJson ?? string.Empty,
                            ServiceResult = result
                        };
                    }

                    // An invalid result still carries its JSON, so the caller can offer it for
                    // manual correction in HandleLessonValidationFailure.
                    return new LessonGenerationResponse
                    {
                        ResponseType = LessonGenerationResponseTypes.ValidationFailed,
                        LessonJson = result.LessonJson ?? string.Empty,
                        Message = result.ValidationErrors ?? "Unknown validation error.",
                        ServiceResult = result
                    };

                }
                catch (OperationCanceledException)
                {
                    // Cancellation passes through unchanged so the caller's cancellation branch
                    // handles it.
                    throw;
                }
                catch (Exception ex)
                {
                    // Other failures are rewrapped with the same message, so the caller's error
                    // box shows the original text.
                    throw new Exception(ex.Message, ex);
                }
            }
        }

		private async Task<LessonGenerationResponse> GenerateLessonAsync(string input, IEnumerable<UploadedAssistantFile> refFiles)
		{
			if (StateData.Lesson == null)
				return new LessonGenerationResponse
				{
					ResponseType = LessonGenerationResponseTypes.Message,
					Message = "No Active Lesson."
				};

			if (_lessonResponseService == null)
				return new LessonGenerationResponse
				{
					ResponseType = LessonGenerationResponseTypes.Message,
					Message = "Lesson Assistant Service is not initialized."
				};

			if (string.IsNullOrWhiteSpace(input))
				return new LessonGenerationResponse
				{
					ResponseType = LessonGenerationResponseTypes.Message,
					Message = "Please enter a lesson description."
				};

			// Resolve the add-to-lesson placement before any slow work
			AddToLessonRequest addToLessonRequest = null;
			// The placement is resolved before the operation starts, so a placement dialog is
			// never open while a request is running.
			if (GenerationMode == LessonGenerationMode.AddToLesson)
			{
				addToLessonRequest = ResolveAddToLessonRequest();
				if (addToLessonRequest == null)
					return new LessonGenerationResponse
					{
						ResponseType = LessonGenerationResponseTypes.Message,
						Message = "Select a storyboard in the lesson map, or run Add to Lesson again and choose prepend/append."
					};
			}

            using (AiOperationHub.OperationScope op = AiOperationHub.Instance.Begin("lesson", _token))
            {
                string lessonStamp = StateData.Lesson?.GetHashCode().ToString() ?? "no-lesson";
                try
                {
                    string selectedModel = ModelSelector.SelectedItem?.ToString() ?? SessionModelList.Models[0] ?? "gpt-5";

					// Two reporters are used: one adds log lines to the chat, and the other only
					// changes the busy overlay text.
					IProgress<string> progressLog = new Progress<string>(msg =>
					{
						AddChatMessage(msg, false);
					});

					IProgress<string> progressStatus = new Progress<string>(msg =>
					{
						_busyIndicator.BusyContent = msg;
					});

					// Call the service method
					LessonResponsesService.LessonServiceResult result =
						await _lessonResponseService.GenerateLessonWorkflowAsync(
							input,
							refFiles,
							selectedModel,
							SelectedReasoningOption,
							GenerationMode,
							addToLessonRequest,
							invalidResponseHintFromAssistant:
								"Return ONLY the corrected lesson JSON (no markdown, no commentary)."
								+ "Output MUST be valid JSON with double quotes and no trailing commas."
								+ "Preserve existing IDs (lessonid, documentid, sbid) and map structure unless the schema requires changes."
								+ "Do not create duplicate empty storyboards."
								+ "Keep property objects in the form { \"type\": \"...\", \"value\": ... }.",
							logProgress: progressLog,
							busyProgress: progressStatus,
							token: op.Token);

                    // Drop the result if the lesson editor changed or the lane was superseded while the request was out
                    string currentStamp = StateData.Lesson?.GetHashCode().ToString() ?? "no-lesson";
                    if (!op.IsCurrent() || lessonStamp != currentStamp)
                        throw new OperationCanceledException("Lesson generation became stale (lane superseded).", null, op.Token);

                    // The service signals "not in the attached documents" with this sentinel text;
                    // it is compared after trimming and becomes a chat message, not a lesson.
                    if (string.Equals(result.LessonJson?.Trim(), "CAN_NOT_FIND", StringComparison.Ordinal))
                    {
                        return new LessonGenerationResponse
                        {
                            ResponseType = LessonGenerationResponseTypes.Message,
                            Message = "Can not find requested information in any of the attached documents."
                        };
                    }

                    // LessonJson may be null here; CountStoryboards then reports 0.
                    return new LessonGenerationResponse
                    {
                        ResponseType = LessonGenerationResponseTypes.Lesson,
                        LessonJson = result.LessonJson,
                        ServiceResult = result
                    };
                }
                catch (OperationCanceledException)
                {
                    throw;
                }
                catch (Exception ex)
                {
                    throw new Exception(ex.Message, ex);
                }
            }
        }

		/// <summary>
		/// Work out the add-to-lesson placement for generate (Add to Lesson): the selected storyboard and its map from <see cref="StateData"/>,
		/// falling back to the placement dialog when there is no usable selection (closed storyboard, not in the map).
		/// </summary>
		private AddToLessonRequest ResolveAddToLessonRequest()
		{
			// A selected storyboard is used as the anchor when it has an SBID and either there is
			// no default map or the map contains it; otherwise the dialog decides.
			LessonMap map = StateData.Lesson?.Maps?.DefaultMap;
			string mapName = map?.Name ?? "primary";

			Storyboard selected = StateData.Storyboard;
			if (selected != null && !string.IsNullOrWhiteSpace(selected.SBID) && (map == null || map.Contains(selected.SBID)))
			{
				LayoutSummary layoutSummary = null;
				try
				{
					// The layout XML comes from the template for the selected storyboard's type;
					// an empty string leaves layoutSummary null.
					string layoutXml = ProjectProperties.Templates
						.GetPPC(selected.SBType, new PersistedPropertiesCollection("properties"))
						.GetString("layout", string.Empty);
					if (!string.IsNullOrWhiteSpace(layoutXml)) layoutSummary = LayoutSummarizer.SummarizeStoryboardLayoutXml(layoutXml);
				}
				catch (Exception)
				{
					// No layout summary for the decision, which falls back to the category checks below
				}

				// Sections and lists always take children; other types do so only when
				// ChildStoryboardRules requires children for their layout. Example: a type whose
				// requirement is None gets AfterSelected.
				bool canNest = selected.Category == StoryboardCategories.Section
					|| selected.Category == StoryboardCategories.List
					|| ChildStoryboardRules.GetRequirement(selected.SBType, layoutSummary, selected.Category.ToString()) != ChildRequirement.None;
				return new AddToLessonRequest
				{
					Placement = canNest ? AddToLessonPlacement.AsChildrenOfSelected : AddToLessonPlacement.AfterSelected,
					AnchorSbid = selected.SBID,
					MapName = mapName
				};
			}

			AddToLessonPlacementDialog dialog = new AddToLessonPlacementDialog(Window.GetWindow(this));
			// Closing or cancelling the dialog returns null, which GenerateLessonAsync turns into
			// a prompt to select a storyboard.
			if (dialog.ShowDialog() != true) return null;

			switch (dialog.Choice)
			{
				case AddToLessonNoSelectionChoice.PrependToLesson:
					return new AddToLessonRequest { Placement = AddToLessonPlacement.PrependToMap, MapName = mapName };
				case AddToLessonNoSelectionChoice.AppendToLesson:
					return new AddToLessonRequest { Placement = AddToLessonPlacement.AppendToMap, MapName = mapName };
				default:
					return null;
			}
		}

        // Called when the control is "initialized" after a user session is established.
        public async Task InitializeAsssistantAsync()
		{
            // These two checks throw before the busy indicator is shown; once the control is
            // initialized, repeat calls return without doing anything.
            if (StateData.Lesson == null)
                throw new InvalidOperationException("Lesson not available.");

            if (_lessonResponseService == null)
                throw new InvalidOperationException("Service not available.");

            if (IsInititialized)
                return;

            try
			{
				// Show a busy indicator
				_busyIndicator.BusyContent = @"Initializing Lesson Assistant. One moment please...";
				_busyIndicator.IsBusy = true; 

				// Clear the chat
				ClearChat();
				LessonDescriptionInput.Text = string.Empty;

				// Builds the layouts XML from the project templates; empty templates throw
				// ArgumentException, which the catch below reports.
				_layout = GenerateCleanedLayoutsXmlString(ProjectProperties.Templates);

				var layouts = LayoutSummarizer.SummarizeLayoutsXml(_layout);
				if (layouts.Count == 0)
				{
					// Templates are present but nothing is usable: the project's templates have no AI descriptions
					// (meta tags).
					string templatesXml = ProjectProperties.Templates?.ToXmlString(true) ?? "";
					// An error is raised only when the templates do contain a Layout property;
					// with no layouts at all, initialization goes on with an empty list.
					if (templatesXml.IndexOf("name=\"Layout\"", StringComparison.Ordinal) >= 0)
					{
						throw new InvalidOperationException(
							"None of this project's storyboard templates have AI descriptions (meta tags), so the Lesson Assistant cannot use them. "
							+ "Templates from a converted Impression CCT project, and custom templates, need descriptions before the assistant can generate content. "
							+ "Go to Project > Edit Storyboard Layouts to add meta tags to the templates. "
							+ "For how to write them, see \"Meta Tags and Generation\" in Help (Customization and Development > Layout Authoring).");
					}
				}

				// Read the project's common layout settings (empty when the project does not use them)
				CommonLayoutSummary commonLayout =
					CommonLayoutSummarizer.FromXml(ProjectProperties.SbGeneral.GetString("CommonLayout", ""));

				// Initialize the assistant
				await _lessonResponseService.InitializeLessonsAssistantAsync(
					layouts,
					commonLayout, 
					_storyboardGuidelinesMarkdown, 
					_lessonGuidelinesMarkdown, 
					_token);

				// Set only after the service call completes, so any failure above leaves the
				// control uninitialized and a later call retries.
				IsInititialized = true;
			}
			catch (OperationCanceledException)
			{
                // Cancellation ends initialization silently, with no message box, and the flag
                // stays false.
                return;
			}
			catch (Exception ex)
			{
				AiMessageBox.Show(this, "Failed to initialize the Lesson assistant:\n" + ex.Message,
					"Initialization Error", MessageBoxButton.OK, MessageBoxImage.Error);

				// Throw a new exception with the original as InnerException,
				// and add a marker in the Data so outer handlers know it's already been reported.
				throw new Exception("Initialization failed", ex)
				{
					Data = { ["AlreadyReported"] = true }
				};
            }
			finally
			{
				_busyIndicator.IsBusy = false;
                _busyIndicator.BusyContent = null;
            }
		}
        #endregion

        // Lesson update
        #region Update Lesson
		private void UpdateLessonFromJson(string LessonJson)
        {
			UpdateLessonFromJson(LessonJson, null);
		}

		/// <summary>
		/// Apply the generated lesson. The undo command's OldValue is a copy of the lesson from before the map or storyboard bytes
		/// changed, so undo takes the lesson, its maps, its storyboards and every edited storyboard back together. Without an
		/// override the lesson's current state is the copy.
		/// </summary>
		private void UpdateLessonFromJson(string LessonJson, Lesson oldValueOverride)
		{
            // Returns silently when the lesson cannot be edited.
            if (!StateData.CanEditLesson)
                return;

			try
			{
                //  Save the original lesson.
                Lesson oldValue = oldValueOverride is Lesson ? (Lesson)oldValueOverride.Clone() : (Lesson)StateData.Lesson.Clone();

                Lesson newLesson = Lesson.FromJson(LessonJson);
				// JSON that parses to no lesson is dropped without any message.
				if (newLesson == null)
				{
					return;
				}

				if (StateData.Lesson == null)
					return; 
				
				//If the lesson ids do not match, ask whether the generated lesson takes the current lesson's ID
				if (StateData.Lesson.LessonID != newLesson.LessonID)
				{
					var rc = AiMessageBox.Show(this, "The lesson ID of the generated lesson does not match the current lesson.\n\nDo you want to change the lesson ID of the generated lesson to the lesson ID of the current lesson?",
						"Lesson ID Mismatch",
						MessageBoxButton.YesNoCancel,
						MessageBoxImage.Error);

					switch (rc)
					{
						case MessageBoxResult.Yes:
							newLesson.LessonID = StateData.Lesson.LessonID;
							break;
							
						case MessageBoxResult.No:
							AiMessageBox.Show(this, "The lesson ID of the generated lesson will not be changed. The generated lesson will not be saved.",
								"Lesson ID Mismatch",
								MessageBoxButton.OK,
								MessageBoxImage.Warning);
							return;

						case MessageBoxResult.Cancel:
							return;

						default:
							break;
					}
				}

				// The command carries a copy of the new lesson
				Lesson cloneLesson = (Lesson)newLesson.Clone();
				// Edit permission is checked again just before the swap, after the possible ID
				// dialog.
				if (!StateData.CanEditLesson)
				{
					return;
				}

				StateData.Lesson = newLesson;

				var command = new DataChangedEventArgs(
					"Lesson",
					cloneLesson,
					oldValue,
					DataChangeTypes.Update,
					null,
					owner:null,
					parent:null);

				DataChanged?.Invoke(this, command);
			}
			catch (Exception ex)
			{
				//Report an error
				AiMessageBox.Show(this, "ConnectServerManager OnUpdateLessonXML Error\n\n" + ex.Message, "Connect Server Manager Error", MessageBoxButton.OK, MessageBoxImage.Error);
			}
		}

		#endregion

		/// <summary>
		/// Example: a parsed lesson with 10 storyboards, 2 of which are orphaned, gives 8. Blank or
		/// unparsable JSON gives 0.
		/// </summary>
		private int CountStoryboards(string lessonJson)
		{
			if (string.IsNullOrWhiteSpace(lessonJson)) return 0;
			try
			{
				var lesson = Lesson.FromJson(lessonJson);
				// Orphaned storyboards (written and parked during add-to-lesson) are not part of the lesson.
				return (lesson?.Storyboards?.Length ?? 0) - LessonForAi.OrphanedStoryboardIds(lesson).Count;
			}
			catch { return 0; }
		}

		/// <summary>
		/// Examples: 42.37 s gives "42.4s"; 125 s gives "2m 05s"; 3725 s gives "1h 02m 05s".
		/// </summary>
		private string FormatDuration(TimeSpan elapsed)
		{
			if (elapsed.TotalSeconds < 60) return $"{elapsed.TotalSeconds:0.0}s";
			if (elapsed.TotalMinutes < 60) return $"{(int)elapsed.TotalMinutes}m {elapsed.Seconds:00}s";
			return $"{(int)elapsed.TotalHours}h {elapsed.Minutes:00}m {elapsed.Seconds:00}s";
		}


		/// <summary>
		/// Builds one &lt;layouts&gt; element holding every template Layout that contains at least
		/// one meta element. Each Layout is tagged with sbType set to its ppcProp name, or
		/// "unknown" when the name is missing.
		/// </summary>
		private string GenerateCleanedLayoutsXmlString(Impression.Persistence.PersistedPropertiesCollection ppc)
		{
			// Extract XML string from the PersistedPropertiesCollection
            string ppcXmlString = ppc?.ToXmlString(saveNamespace: true);

            if (string.IsNullOrWhiteSpace(ppcXmlString))
				throw new ArgumentException("ppcXmlString cannot be null or empty.");

			// Parse the input XML string into an XElement object using LINQ to XML
			XElement root = XElement.Parse(ppcXmlString);

			// Create an empty XElement for storing the results in the new XML structure
			XElement output = new XElement("layouts");

			// Process each ppcProp element and transform it into the new format
			foreach (var ppcProp in root.Descendants("ppcProp"))
			{
				string elementName = ppcProp.Attribute("name")?.Value ?? "unknown";
				int termsIndex = elementName.IndexOf("Terms", StringComparison.OrdinalIgnoreCase);

				var layoutProp = ppcProp.Descendants("stringProp")
					.FirstOrDefault(sp => sp.Attribute("name")?.Value == "Layout");
				// Templates whose Layout lacks meta elements are left out, which is why
				// InitializeAsssistantAsync can end up with no usable layouts.
				if (layoutProp != null
					&& TryGetLayoutElement(layoutProp, out XElement layoutEl)
					&& layoutEl.Descendants("meta").Any()
					&& layoutEl.Descendants("meta").Any())
				{
					// Append the type attribute to the Layout element
					layoutEl.Add(new XAttribute("sbType", elementName));

					// Add to output
					output.Add(layoutEl);
				}
			}

			// Convert the XElement to a string
			return output.ToString();
		}

        /// <summary>
        /// Offers the invalid JSON and its errors for manual correction; declining leaves the
        /// lesson unchanged and records that in the chat.
        /// </summary>
        private void HandleLessonValidationFailure(string json, string validationErrors)
		{
			string message =
				"The generated lesson JSON is not valid.\n\n" +
				"Last validation errors:\n" +
				validationErrors + "\n\n" +
				"Would you like to review and fix the Json manually?";

			var rc = AiMessageBox.Show(Window.GetWindow(this), message, "Lesson JSON Validation Failed",
				MessageBoxButton.YesNo, MessageBoxImage.Warning);

			if (rc != MessageBoxResult.Yes)
			{
				AddChatMessage("Lesson JSON was invalid and was not applied.", false);
				return;
			}

			// The editor uses ValidateLessonForEditor, which checks the text against the same
			// Lesson schema file the service loads.
			var editor = new JsonValidationEditorWindow(
				title: "Fix Lesson Json",
				initialJson: json,
				validator: ValidateLessonForEditor);

			editor.Owner = Window.GetWindow(this);

			bool? dialogResult = editor.ShowDialog();
			if (dialogResult == true)
			{
				string fixedJson = editor.EditedJson;
				// Corrected JSON is applied through the overload without an override, so the undo
				// command's old value is the lesson as it is now.
				UpdateLessonFromJson(fixedJson);
				AddChatMessage("Lesson updated from manually corrected JSON.", false);
			}
			else
			{
				AddChatMessage("Manual JSON correction was canceled. The lesson was not changed.", false);
			}
		}

		/// <summary>
		/// Never throws: a missing schema, bad JSON, a bad schema or any other exception all come
		/// back as an invalid result with text. The schema is read from disk on every call.
		/// </summary>
		private JsonValidationResult ValidateLessonForEditor(string json)
		{
			string schemaPath = System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "AI/Resources/Lesson.schema.json");

			try
			{
				if (!System.IO.File.Exists(schemaPath))
				{
					return new JsonValidationResult { IsValid = false, Errors = "Lesson JSON schema not found: " + schemaPath };
				}

				JToken root;
				try
				{
					root = JToken.Parse(json);
				}
				catch (JsonReaderException ex)
				{
					// Reader errors include their line and position so the editor can point to the
					// spot.
					return new JsonValidationResult
					{
						IsValid = false,
						Errors = string.Format("Invalid JSON: {0} (Line {1}, Position {2})", ex.Message, ex.LineNumber, ex.LinePosition)
					};
				}

				JSchema schema;
				try
				{
					string schemaJson = System.IO.File.ReadAllText(schemaPath);
					schema = JSchema.Parse(schemaJson);
				}
				catch (JSchemaException ex)
				{
					return new JsonValidationResult { IsValid = false, Errors = "Invalid schema JSON: " + ex.Message };
				}

				IList<Newtonsoft.Json.Schema.ValidationError> errors;
				bool valid = root.IsValid(schema, out errors);

				if (valid)
				{
					return new JsonValidationResult { IsValid = true, Errors = string.Empty };
				}

				return new JsonValidationResult { IsValid = false, Errors = FormatSchemaErrors(errors) };
			}
			catch (Exception ex)
			{
				return new JsonValidationResult { IsValid = false, Errors = ex.Message };
			}
		}

		/// <summary>
		/// Writes one line per error, nested errors included. Example: an error with an empty path
		/// and the message "Invalid type" becomes "$: Invalid type".
		/// </summary>
		private static string FormatSchemaErrors(IList<Newtonsoft.Json.Schema.ValidationError> errors)
		{
			if (errors == null || errors.Count == 0) return "Validation failed (no details).";

			var sb = new StringBuilder();
			foreach (var e in Flatten(errors))
			{
				var path = string.IsNullOrWhiteSpace(e.Path) ? "$" : e.Path;
				sb.Append(path).Append(": ").Append(e.Message);

				// The value is appended only when its text is not blank.
				if (!string.IsNullOrWhiteSpace(e.Value?.ToString()))
					sb.Append(" | Value: ").Append(e.Value);

				sb.AppendLine();
			}
			return sb.ToString().TrimEnd();
		}

		/// <summary>
		/// Depth-first pre-order: each error is yielded before its child errors, so a parent line
		/// always comes before the lines it contains.
		/// </summary>
		private static IEnumerable<Newtonsoft.Json.Schema.ValidationError> Flatten(IEnumerable<Newtonsoft.Json.Schema.ValidationError> errors)
		{
			foreach (var e in errors)
			{
				yield return e;
				if (e.ChildErrors != null && e.ChildErrors.Count > 0)
				{
					foreach (var child in Flatten(e.ChildErrors))
						yield return child;
				}
			}
		}

		/// <summary>
		/// Tries to obtain a <c>&lt;Layout&gt;</c> element from a <c>stringProp</c>.
		/// 
		/// Supported cases:
		/// 1) The stringProp contains child XML element(s) directly (e.g., &lt;Layout&gt;...&lt;/Layout&gt; as real elements).
		/// 2) The stringProp's Value contains an XML string (entity-decoded by the XML reader).
		/// 3) The Value is HTML-encoded XML (e.g., &amp;lt;Layout&amp;gt;...) and needs one extra decode before parsing.
		/// </summary>
		private static bool TryGetLayoutElement(XElement layoutStringProp, out XElement layoutEl)
		{
			// 1) If the stringProp already has a Layout child, prefer that.
			//    NOTE: We clone to avoid moving nodes out of the original document.
			var firstChild = layoutStringProp.Element("Layout");
			if (firstChild != null)
			{
				layoutEl = new XElement(firstChild); // clone
				return true;
			}

			// 2) Otherwise, read the Value; might be plain text XML or HTML-encoded XML.
			string raw = layoutStringProp.Value;

			// A blank value cannot hold a layout, so the method stops without trying to parse it.
			if (string.IsNullOrWhiteSpace(raw))
			{
				layoutEl = null;
				return false;
			}

			// Remove characters that are not valid in XML
			raw = StripInvalidXmlChars(raw);

			// First attempt: maybe it's already a clean XML string
			if (TryParseXElement(raw, out layoutEl))
				return true;

			// 3) If it failed, maybe it's HTML-encoded (double-encoded) XML. Decode once and try again.
			var decoded = System.Net.WebUtility.HtmlDecode(raw);

			if (TryParseXElement(decoded, out layoutEl))
				return true;

			return false;
		}

		/// <summary>
		/// Any parse exception becomes false with a null element; whitespace inside the layout is
		/// kept as it was.
		/// </summary>
		private static bool TryParseXElement(string s, out XElement el)
		{
			try
			{
				el = XElement.Parse(s, LoadOptions.PreserveWhitespace);
				return true;
			}
			catch
			{
				el = null;
				return false;
			}
		}

		/// <summary>
		/// Strips characters that are invalid in XML 1.0, including many control chars,
		/// keeping whitespace that XML allows. This helps when .Value contains stray characters.
		/// </summary>
		private static string StripInvalidXmlChars(string input)
		{
			var sb = new StringBuilder(input.Length);
			foreach (char c in input)
			{
				if (XmlConvert.IsXmlChar(c))
					sb.Append(c);
			}
			return sb.ToString();
		}

		/// <summary>
		/// Reparses the XML and writes it back with no indentation or added line breaks, keeping
		/// the XML declaration.
		/// </summary>
		private string FlattenXml(string xml)
		{
			var doc = new XmlDocument();
			doc.LoadXml(xml); // retains original nesting

			// No indentation ⇒ no inserted NewLines/Indentation; avoids Indent=true with None
			var settings = new XmlWriterSettings
			{
				Indent = false,
				NewLineHandling = NewLineHandling.None,
				OmitXmlDeclaration = false,
			};

			using (var sw = new StringWriter())
			using (var writer = XmlWriter.Create(sw, settings))
			{
				doc.Save(writer);
				return sw.ToString();
			}
		}

        /// <summary>
        /// Each message is a rounded Border around a two-column Grid: the icon sits in an
        /// auto-width column, and the text fills the rest and wraps.
        /// </summary>
        private void AddChatMessage(string message, bool isUserMessage)
		{
			// Use a Grid to position the icon on the left (absolutely aligned) and the text to the right (stretching as down as neccessary)
			var contentGrid = new Grid
			{
				HorizontalAlignment = HorizontalAlignment.Stretch
			};
			contentGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Auto });
			contentGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });

			var iconImage = new Image
			{
				Width = 16,
				Height = 16,
				Stretch = Stretch.Uniform,
				Margin = new Thickness(0, 1, 10, 0),
				VerticalAlignment = VerticalAlignment.Top,
				Source = new BitmapImage(new Uri(
					isUserMessage
						? "pack://application:,,,/ImpressionScribe;component/AI/OpenAI/Images/icon_user.png"
						: "pack://application:,,,/ImpressionScribe;component/AI/OpenAI/Images/icon_bot.png",
					UriKind.Absolute))
			};
			Grid.SetColumn(iconImage, 0);
			contentGrid.Children.Add(iconImage);

			// A read-only text box, not a TextBlock, so the text can be selected and copied
			var messageText = new TextBox
			{
				Text = message ?? string.Empty,
				TextWrapping = TextWrapping.Wrap,
				TextAlignment = TextAlignment.Left,
				AcceptsReturn = true,
				IsReadOnly = true,
				IsReadOnlyCaretVisible = false,
				BorderThickness = new Thickness(0),
				Background = Brushes.Transparent,
				Padding = new Thickness(0),
				HorizontalScrollBarVisibility = ScrollBarVisibility.Disabled,
				VerticalScrollBarVisibility = ScrollBarVisibility.Disabled
			};
			Grid.SetColumn(messageText, 1);
			contentGrid.Children.Add(messageText);

			var borderMessage = new Border
			{
				Child = contentGrid,
				Padding = new Thickness(10, 8, 10, 8),
				Margin = new Thickness(0, 3, 0, 3),
				CornerRadius = new CornerRadius(8),
				Background = isUserMessage ? UserBubbleBrush : Brushes.Transparent
			};

			ChatPanel.Children.Add(borderMessage);
            // Marks the chat as non-empty, which flips IsChatEmpty for bindings, and then scrolls
            // so the newest row is visible.
            HasConversation = true;
            ChatScrollViewer.ScrollToEnd();
		}

		/// <summary>
		/// Adds the row listing the sources generation used.
		/// </summary>
		private void AddSourcesRow(ReferenceUseReport report)
		{
			// A null report adds no row and leaves HasConversation unchanged.
			if (report == null) return;

			ChatPanel.Children.Add(ReferenceSourcesView.CreateChatRow(report));
			HasConversation = true;
			ChatScrollViewer.ScrollToEnd();
		}

        #region Chat UI

		public bool HasConversation
		{
			get => _hasConversation;
			// The setter is private; only adding rows or clearing the chat changes it, and
			// IsChatEmpty is raised with it.
			private set
			{
				if (_hasConversation == value) return;
				_hasConversation = value;
				OnPropertyChanged(nameof(HasConversation));
				OnPropertyChanged(nameof(IsChatEmpty));
			}
        }

        public bool IsChatEmpty => !_hasConversation;

        /// <summary>
        /// A static frozen brush is shared by every chat bubble in every instance; freezing makes
        /// it read-only, so one instance can be used from any thread.
        /// </summary>
        private static readonly Brush UserBubbleBrush = CreateFrozenBrush(234, 241, 243);

        private static Brush CreateFrozenBrush(byte r, byte g, byte b)
        {
            var brush = new SolidColorBrush(Color.FromRgb(r, g, b));
            brush.Freeze();
            return brush;
        }

        private void ClearChat() 
		{
			// Clearing the chat also clears the written-lesson marker, which turns off the
			// overwrite prompt for the next run.
			_lessonWrittenThisConversation = null;
			ChatPanel.Children.Clear();
            ChatScrollViewer.ScrollToTop();
			HasConversation = false;
        }

        #endregion      

		

		#region UI
		/// <summary>
		/// Tries title, then identifier, then lessonid, and returns the first one that is not
		/// blank, trimmed. Blank or unparsable JSON, or none of the three, gives "Not Set".
		/// </summary>
		private static string TryGetTitleFromLessonJson(string lessonJson)
		{
			if (string.IsNullOrWhiteSpace(lessonJson)) return "Not Set";
			try
			{
				var jo = Newtonsoft.Json.Linq.JObject.Parse(lessonJson);
				var title = (string)jo["title"];
				if (!string.IsNullOrWhiteSpace(title)) return title.Trim();

				var identifier = (string)jo["identifier"];
				if (!string.IsNullOrWhiteSpace(identifier)) return identifier.Trim();

				var lessonid = (string)jo["lessonid"];
				if (!string.IsNullOrWhiteSpace(lessonid)) return lessonid.Trim();

			   return "Not Set";
			}
			catch { return "Not Set"; }
        }
        #endregion
    }
}
