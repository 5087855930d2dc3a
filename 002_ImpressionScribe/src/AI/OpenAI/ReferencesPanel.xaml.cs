using Impression.References.Pipe;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Diagnostics;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using System.Windows.Threading;
using Microsoft.Win32;

namespace ImpressionScribe.AI.OpenAI
{
	/// <summary>
	/// The References tab of the OpenAI view: the project's reference library, shared by everyone
	/// working on the project, and which of its documents this lesson uses.
	/// </summary>
	public partial class ReferencesPanel : UserControl
	{
		/// <summary>One document's row in the document list, and the state of its tick box.</summary>
		public sealed class Row : INotifyPropertyChanged
		{
			bool _selected;

			/// <summary>Set by the panel when the row is bound; used to save the choice as it is made.</summary>
			internal ReferencesPanel Panel;

			public LibraryDocumentStatus Document { get; set; }
			public string Id => Document.Id;
			public string Title => Document.Title;
			public bool IsExcerpt => Document.ParentId != null;
			public string FileName => Document.FileName;
			public string Status { get; set; }
			public string Detail { get; set; }
			public Brush ChipBackground { get; set; }
			public Brush ChipForeground { get; set; }
			public bool CanSelect { get; set; }
			public bool CanReview { get; set; }
			public bool CanRead { get; set; }    // a file its reading wrote down beside it
			public bool CanRemove { get; set; }

			public bool IsSelected
			{
				get => _selected;
				set
				{
					if (_selected == value) return;
					_selected = value;
					this.PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(IsSelected)));
					this.Panel?.OnTicked();
				}
			}
			public event PropertyChangedEventHandler PropertyChanged;
		}

		/// <summary>One extract part of a proposed excerpt, as it is shown and as it is ticked.</summary>
		public sealed class PartRow : INotifyPropertyChanged
		{
			bool _keep;
			internal ReferencesPanel Panel;
			public ExcerptPart Part { get; set; }
			public string Heading { get; set; }    // the part's own section, without the document it was found in
			public string Pages { get; set; }
			public string Note { get; set; }       // why it was judged, or the words it matched
			public string Tip { get; set; }        // the passage itself
			public string Status { get; set; }
			public Brush ChipBackground { get; set; }
			public Brush ChipForeground { get; set; }

			public bool Keep
			{
				get => _keep;
				set
				{
					if (_keep == value) return;
					_keep = value;
					this.PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(Keep)));
					this.Panel?.UpdateExcerptSummary();
				}
			}
			public event PropertyChangedEventHandler PropertyChanged;
		}

		/// <summary>One figure, table or symbol in the review list.</summary>
		public sealed class FigureRow
		{
			public FigureInfo Figure { get; set; }
			public string Label { get; set; }
			public string Sub { get; set; }
			public string Status { get; set; }
			public Brush ChipBackground { get; set; }
			public Brush ChipForeground { get; set; }
		}

		static Brush[] Chip(string background, string foreground)
		{
			var brushes = new Brush[] { new SolidColorBrush((Color)ColorConverter.ConvertFromString(background)),
			                            new SolidColorBrush((Color)ColorConverter.ConvertFromString(foreground)) };
			foreach (var brush in brushes) brush.Freeze();
			return brushes;
		}

		static readonly Brush[] Good = Chip("#E3F2E7", "#1E6B3A");
		static readonly Brush[] Working = Chip("#E3EEF8", "#1F5A8C");
		static readonly Brush[] Waiting = Chip("#FFF4E0", "#8A5A00");
		static readonly Brush[] Problem = Chip("#FBE4E4", "#A12A2A");
		static readonly Brush[] Quiet = Chip("#ECEFF1", "#5E6F7A");

		/// <summary>One sentence of the reading's progress: "Describing figures 3-8 of 12…" (with the document first when several are being worked on).</summary>
		static readonly Regex DescribingStep = new Regex(@"^(?:(?<title>.*): )?Describing figures (?<from>\d+)-(?<to>\d+) of (?<of>\d+)", RegexOptions.CultureInvariant);
		static readonly Regex DescribedAll = new Regex(@"(?:^|: )Described \d+ figures?\b", RegexOptions.CultureInvariant);

		/// <summary>The marker the reading writes down where each page begins ([Page 12 (page 13 of the file)]).</summary>
		static readonly Regex PageMarker = new Regex(@"^\[Page (\d+)(?: \(page (\d+) of the file\))?\][ \t]*\r?$", RegexOptions.Multiline);

		/// <summary>
		/// Raised when this lesson's choice of documents has been read or saved.
		/// </summary>
		public static event EventHandler LessonReferencesChanged;

		ReferenceLibraryConnection _connection;
		List<Row> _rows = new List<Row>();
		string _lessonId;
		bool _loading;                 // the ticks are being drawn from the engine's answer, not the author
		string _message;
		Row _reviewing;                // the document whose figures are being reviewed, null while none is
		List<FigureRow> _figures = new List<FigureRow>();
		Row _excerptOf;                // the document an excerpt is being taken from, null while none is
		string _suggestedTitle;        // the words the title box holds when the author has not written their own
		List<PartRow> _parts = new List<PartRow>();
		CancellationTokenSource _finding;

		public ReferencesPanel()
		{
			InitializeComponent();
			UpdateButtons();
		}

		/// <summary>
		/// The documents this lesson has chosen to search, in the order they appear in the list.
		/// </summary>
		public IReadOnlyList<string> SelectedDocumentIds
			=> _rows.Where(r => r.IsSelected).Select(r => r.Id).ToList();

		void OnLoaded(object sender, RoutedEventArgs e)
		{
			_connection = ReferenceLibraryConnection.Current;
			if (_connection != null) { _connection.StateChanged += OnConnectionChanged; _connection.LibraryChanged += OnLibraryChanged; }
			StateData.LessonChanged += OnLessonChanged;
			StateData.LessonReplaced += OnLessonChanged;
			if (_describing) _describeClock?.Start();
			Refresh();
		}

		void OnUnloaded(object sender, RoutedEventArgs e)
		{
			if (_connection != null) { _connection.StateChanged -= OnConnectionChanged; _connection.LibraryChanged -= OnLibraryChanged; }
			StateData.LessonChanged -= OnLessonChanged;
			StateData.LessonReplaced -= OnLessonChanged;
			_describeClock?.Stop();
		}

		void OnConnectionChanged(object sender, EventArgs e) => this.Dispatcher.BeginInvoke((Action)Refresh);

		void OnLessonChanged(object sender, EventArgs e) => this.Dispatcher.BeginInvoke((Action)Refresh);

		/// <summary>
		/// A message the GUI did not ask for. The engine sends these while connecting and while an
		/// import's figures are being described, so this window moves on its own: which documents are
		/// ready, and the figures counting up as they are described.
		/// </summary>
		void OnLibraryChanged(object _, LibraryChangedNotice notice)
		{
			this.Dispatcher.BeginInvoke((Action)(() =>
			{
				if (notice.Error != null) _message = notice.Error;
				else if (notice.Message != null) _message = notice.Message;
				if (notice.Status != null) Show(notice.Status, true);
				TrackDescribing(notice);
				// While describing, the progress line speaks for the engine, so the status line is
				// left empty.
				StatusLine.Text = _describing ? string.Empty : _message ?? string.Empty;
				// A figure being described, saved, ignored or restored means this document's review list
				// has changed; it is asked for again only when it is the one on screen.
				if (_reviewing != null && notice.Message != null && FigureChange(notice.Message)) LoadFigures((FigureList.SelectedItem as FigureRow)?.Figure.Id);
			}));
		}

		static bool FigureChange(string message)
			=> DescribedAll.IsMatch(message) || message == "Description saved." || message == "Figure ignored." || message == "Figure restored.";

		// Describing a document is one request that can last minutes; the notices it sends say which
		// document the figures belong to and how far it has got, and the window shows both.

		/// <summary>
		/// The panel's own record of a describing that is running: whether one is, whether it is being
		/// cancelled, and when each began.
		/// </summary>
		bool _describing;
		bool _cancelling;
		DateTime _cancelStarted;
		DateTime _describeStarted;
		DispatcherTimer _describeClock;

		void TrackDescribing(LibraryChangedNotice notice)
		{
			if (notice.Error != null)
			{
				// An error ends whatever is being shown.
				if (_describing) EndDescribing(notice.Error);
				return;
			}
			if (notice.Message == null) return;

			var step = DescribingStep.Match(notice.Message);
			if (step.Success)
			{
				// "from" names the first figure of the current request, so one less is the count
				// already finished: "Describing figures 3-8 of 12" means 2 done, 8 reached, 12 in
				// all.
				ShowDescribing(
					step.Groups["title"].Success ? step.Groups["title"].Value : null,
					int.Parse(step.Groups["from"].Value, CultureInfo.InvariantCulture) - 1,
					int.Parse(step.Groups["to"].Value, CultureInfo.InvariantCulture),
					int.Parse(step.Groups["of"].Value, CultureInfo.InvariantCulture));
			}
			else if (_describing && DescribedAll.IsMatch(notice.Message))
			{
				EndDescribing(notice.Message);
			}
		}

		/// <param name="title">The document being described, or null to leave it as it is.</param>
		/// <param name="done">Figures finished.</param>
		/// <param name="working">The highest figure number included in the request being worked on now.</param>
		/// <param name="of">All the figures being described; 0 when the length is not known (the one-figure case).</param>
		void ShowDescribing(string title, int done, int working, int of)
		{
			// Only the first step of a describing starts the clock; later steps keep the original
			// start so the elapsed time runs across the whole describing.
			if (!_describing)
			{
				_describing = true;
				_cancelling = false;
				// Called as each describing begins, so a cancellation asked for earlier does not
				// stop this one.
				_connection?.ResumeDescribing();
				CancelDescribeButton.IsEnabled = true;
				_describeStarted = DateTime.Now;
				if (_describeClock == null)
				{
					_describeClock = new DispatcherTimer { Interval = TimeSpan.FromSeconds(1) };
					_describeClock.Tick += (s, e) => UpdateDescribeTime();
				}
				_describeClock.Start();
			}
			DescribeProgress.Visibility = Visibility.Visible;
			if (title != null) DescribeDocument.Text = title;
			// The Tag holds {done, of} for the time estimate; it is null while the total is
			// unknown, so no estimate is shown.
			DescribeProgress.Tag = of > 0 ? new[] { done, of } : null;
			// The bar stays indeterminate until one figure is finished, since before that there is
			// no pace to show.
			DescribeBar.IsIndeterminate = of <= 0 || done == 0;
			if (of > 0) DescribeBar.Value = (double)done / of;
			DescribeText.Text = _cancelling ? "Cancelling…"
			                  : of <= 0 ? "Starting to describe…"
			                  : of == 1 ? "Describing the figure…"
			                  : working <= done + 1 ? "Describing figure " + working + " of " + of + "…"
			                  : "Describing figures " + (done + 1) + "–" + working + " of " + of + "…";
			UpdateDescribeTime();
			UpdateDescribeAll();
		}

		/// <summary>The words the line shows: how long it has run, and how long is left at the pace so far.</summary>
		void UpdateDescribeTime()
		{
			// A cancellation that has not been confirmed after a while is taken as done, so the line
			// does not hang there forever.
			if (_cancelling && DateTime.Now - _cancelStarted > TimeSpan.FromSeconds(20)) { EndDescribing("Describing cancelled"); return; }
			var ran = DateTime.Now - _describeStarted;
			var line = Clock(ran);
			if (DescribeProgress.Tag is int[] progress && progress[0] > 0 && progress[0] < progress[1])
			{
				// Remaining time is the average time per finished figure times the figures left: 4
				// done in 120 seconds with 12 in all gives 30 × 8 = 240 seconds, "about 4 min
				// left".
				var left = TimeSpan.FromSeconds(ran.TotalSeconds / progress[0] * (progress[1] - progress[0]));
				line += left.TotalMinutes >= 1 ? " · about " + Math.Ceiling(left.TotalMinutes) + " min left" : " · under a minute left";
			}
			DescribeTime.Text = line;
		}

		/// <summary>
		/// Asks the engine to stop. The notice that says the reading was cancelled is what stops the
		/// panel; the line says it is cancelling until then.
		/// </summary>
		void OnCancelDescribe(object sender, RoutedEventArgs e)
		{
			if (!_describing) return;
			_cancelling = true;
			_cancelStarted = DateTime.Now;
			_connection?.CancelDescribing();
			CancelDescribeButton.IsEnabled = false;
			DescribeText.Text = "Cancelling…";
		}

		static string Clock(TimeSpan time) => time.TotalHours >= 1 ? time.ToString(@"h\:mm\:ss") : time.ToString(@"m\:ss");

		void EndDescribing(string message = null)
		{
			_describing = false;
			_cancelling = false;
			_describeClock?.Stop();
			this.DescribeProgress.Visibility = Visibility.Collapsed;
			DescribeBar.IsIndeterminate = false;
			DescribeProgress.Tag = null;
			// The elapsed time is appended to the final message, e.g. "Described 12 figures
			// (3:05)".
			if (message != null) _message = message + " (" + Clock(DateTime.Now - _describeStarted) + ")";
			StatusLine.Text = _message ?? string.Empty;
			UpdateDescribeAll();
		}

		/// <summary>Read the library's standing and show it, together with the lesson's own choice of documents.</summary>
		public async void Refresh()
		{
			var client = _connection?.Client;
			if (client == null)
			{
				_rows = new List<Row>();
				DocumentList.ItemsSource  = _rows;
				StatusLine.Text = _connection?.Problem ?? "Starting the Reference Library…";
				ShowDocuments();
				UpdateButtons();
				return;
			}

			_lessonId = StateData.Lesson?.LessonID;
			ImportStatusResponse status;
			try { status = await client.GetImportStatusAsync(CancellationToken.None); }
			catch (Exception ex)
			{
				StatusLine.Text = "The Reference Library is not answering: " + ex.Message;
				UpdateButtons();
				return;
			}

			LessonReferences choice = null;
			string problem = null;
			if (_lessonId != null)
			{
				try { choice = await client.GetLessonReferencesAsync(_lessonId, CancellationToken.None); }
				catch (Exception ex)
				{
					// An answer starting "Not supported" is taken as an engine too old for the
					// request and gets the fixed explanation.
					problem = ex.Message.StartsWith("Not supported", StringComparison.Ordinal)
					        ? OlderEngine : "The lesson's references could not be read: " + ex.Message;
				}
			}

			// The ticks come from the lesson's saved choice; with no lesson or a failed read,
			// nothing is ticked.
			Show(status, false, choice?.DocumentIds);
			LessonReferencesChanged?.Invoke(this, EventArgs.Empty);
			StatusLine.Text = problem ?? _message ?? (status.Documents.Count == 0
				? "No documents yet. Add the manuals and publications this project uses." : string.Empty);
		}

		void Show(ImportStatusResponse status, bool keepTicks, IEnumerable<string> ticked = null)
		{
			// With keepTicks the ticks on screen survive a pushed status; otherwise the lesson's
			// saved choice is used. Ids compare ignoring case.
			var tickedIds = new HashSet<string>(keepTicks ? _rows.Where(r => r.IsSelected).Select(r => r.Id) : ticked ?? Enumerable.Empty<string>(), StringComparer.OrdinalIgnoreCase);
			var selected  = (DocumentList.SelectedItem as Row)?.Id;

			// Setting IsSelected while building rows calls OnTicked; this flag stops those calls
			// from saving the choice back to the engine.
			_loading = true;
			try
			{
				_rows = (status?.Documents ?? new List<LibraryDocumentStatus>()).Select(d =>
				{
					var chip = ChipOf(d);
					return new Row
					{
						Document = d, Status = StatusOf(d), Detail = d.Error ?? DetailOf(d),
						CanSelect = _lessonId != null && Searchable(d),
						ChipBackground = chip[0], ChipForeground = chip[1],
						IsSelected = tickedIds.Contains(d.Id), Panel = this
					};
				}).ToList();
			}
			finally { _loading = false; }

			var connected = _connection?.Client != null;
			foreach (var row in _rows)
			{
				row.CanReview = connected && !row.IsExcerpt && Searchable(row.Document);
				var companion = CompanionOf(row);
				row.CanRead = companion != null && File.Exists(companion);
				row.CanRemove = connected;
			}

			DocumentList.ItemsSource   = _rows;
			// The selection is restored by id, since the rows are new objects after each refresh.
			DocumentList.SelectedItem  = _rows.FirstOrDefault(r => r.Id == selected);
			HintText.Text = _lessonId == null
				? "The project's library. Open a lesson to choose its references."
				: "The project's library. Tick the documents this lesson uses; every assistant searches them, figures and tables included.";

			if (_reviewing != null)
			{
				// The review keeps pointing at the fresh row for the same document, so its figure
				// counts stay current; a removed document ends the review.
				var still = _rows.FirstOrDefault(r => r.Id == _reviewing.Id);
				if (still == null) ShowDocuments(); else _reviewing = still;
			}
			// An excerpt view of a document that is no longer in the library is closed.
			if (_excerptOf != null && _rows.All(r => r.Id != _excerptOf.Id)) ShowDocuments();
			UpdateButtons();
		}

		static bool Searchable(LibraryDocumentStatus d) => d.Stage == "indexed" || d.Stage == "described";

		static string StatusOf(LibraryDocumentStatus d)
		{
			switch (d.Stage)
			{
				case "registered": return "Waiting";
				case "read":
				case "figuresFound": return "Reading…";
				case "indexed":
					// Clamped at zero so a count that runs ahead of the found figures cannot show
					// a negative number.
					var left = Math.Max(0, d.FiguresFound - d.FiguresDescribed);
					return left > 0 ? left + " to describe" : "Ready";
				case "described": return "Ready";
				case "failed": return "Can't read";
				default: return d.Stage;
			}
		}

		static Brush[] ChipOf(LibraryDocumentStatus d)
		{
			switch (d.Stage)
			{
				// An indexed document shows green only once every found figure is described.
				case "indexed": return d.FiguresFound <= d.FiguresDescribed ? Good : Waiting;
				case "described": return Good;
				case "failed": return Problem;
				default: return Working;
			}
		}

		/// <summary>What costs time about a document: how much of it can be searched, and what is left to describe.</summary>
		static string DetailOf(LibraryDocumentStatus d)
		{
			if (d.ParentId != null) return "Pages " + d.PagesText + (string.IsNullOrEmpty(d.Topic) ? string.Empty : " · " + d.Topic);
			if (!Searchable(d) || d.FiguresFound == 0) return d.FileName;
			return d.FileName + " · " + d.FiguresDescribed + " of " + d.FiguresFound + " figures described";
		}

		/// <summary>
		/// The ticks are saved as they are made. An error is shown where the list is (an engine that
		/// cannot save the choice must be visible), and every open assistant is told, so that none of
		/// them keeps offering a document this lesson no longer uses.
		/// </summary>
		internal async void OnTicked()
		{
			// Nothing is saved while rows are being built from the engine's answer, or when no
			// lesson is open.
			if (_loading || _lessonId == null) return;
			var client = _connection?.Client;
			if (client == null) return;
			var choice = new LessonReferences { LessonId = _lessonId };
			choice.DocumentIds.AddRange(SelectedDocumentIds);
			try
			{
				await client.SetLessonReferencesAsync(choice, CancellationToken.None);
				LessonReferencesChanged?.Invoke(this, EventArgs.Empty);
			}
			catch (Exception ex) { StatusLine.Text = "The lesson's references could not be saved: " + ex.Message; }
		}

		// ----- the document list's buttons -----

		Row Selected => DocumentList.SelectedItem as Row;

		/// <summary>The document whose menu button was pressed: buttons do not select the row they are on.</summary>
		Row RowOf(object sender)
		{
			// A button in a row carries the row as its DataContext; only without one does the
			// list's selection decide.
			var row = (sender as FrameworkElement)?.DataContext as Row ?? Selected;
			// The row whose button or menu was used is selected, so the list shows which document is
			// being worked on.
			if (row != null && DocumentList.SelectedItem != row) DocumentList.SelectedItem = row;
			return row;
		}

		void OnSelectionChanged(object sender, SelectionChangedEventArgs e) => UpdateButtons();

		void UpdateButtons()
		{
			var connected = _connection?.Client != null;
			AddButton.IsEnabled = connected;
			UpdateDescribeAll();
			UpdateFigureButtons();
		}

		/// <summary>The words file a document's reading wrote down beside it, if it wrote one.</summary>
		string CompanionOf(Row row)
		{
			if (row == null) return null;
			if (!row.IsExcerpt) return row.Document.CompanionFile;
			var parent = _rows.FirstOrDefault(r => r.Id == row.Document.ParentId);
			return parent?.Document.CompanionFile;
		}

		void UpdateDescribeAll()
		{
			if (DescribeButton == null) return;
			var document = _reviewing?.Document;
			// Clamped at zero, so more described figures than found cannot enable the button or
			// show a negative count.
			var remaining = document == null ? 0 : Math.Max(0, document.FiguresFound - document.FiguresDescribed);
			DescribeButton.IsEnabled = _connection?.Client != null
			                        && document != null
			                        && document.Stage == "indexed"
			                        && remaining > 0
			                        && !_describing;
			DescribeButton.Content = _describing ? "Describing…" : remaining > 0 ? "Describe all (" + remaining + ")" : "Describe all";
			if (_reviewing != null) UpdateFigureButtons();
			FiguresCount.Text = document == null || document.FiguresFound == 0 ? string.Empty
			                  : document.FiguresDescribed + " of " + document.FiguresFound + " described";
		}

		// ----- adding documents -----

		async void OnAdd(object sender, RoutedEventArgs e)
		{
			var dialog = new OpenFileDialog
			{
				Title = "Add documents to the project's reference library",
				Multiselect = true,
				Filter = "Documents and pictures|*.pdf;*.docx;*.txt;*.md;*.markdown;*.png;*.jpg;*.jpeg;*.gif;*.bmp;*.webp"
				       + "|All files (*.*)|*.*"
			};
			if (dialog.ShowDialog(Window.GetWindow(this)) != true) return;
			await Run(client => client.AddDocumentsAsync(dialog.FileNames, CancellationToken.None));
		}

		async void OnDescribe(object sender, RoutedEventArgs e)
		{
			var row = _reviewing;
			if (row == null) return;
			var remaining = row.Document.FiguresFound - row.Document.FiguresDescribed;
			if (AiMessageBox.Show(this, "Describe the " + remaining + " figures, tables and symbols of \"" + row.Title + "\" with the AI provider's vision model?\n\n"
			        + "Each one is a request to the provider, so this has a cost. It is done once for the whole project.\n\n"
			        + "Tip: ignore the ones that carry nothing (signatures, logos) first; ignored figures are never described.",
			        "Describe all", MessageBoxButton.OKCancel, MessageBoxImage.Question) != MessageBoxResult.OK) return;
			// The progress line is shown before the request is sent, because the engine's notices
			// may arrive before the request returns.
			ShowDescribing(row.Title, 0, 0, 0);
			// The reading ends when the engine's own notices say how it went; an answer that says it
			// did not start ends it here.
			if (!await Run(client => client.DescribeDocumentAsync(row.Id, null, CancellationToken.None))) EndDescribing();
		}

		// ----- review a document's every figure in context --------------------------------------------

		void OnReview(object sender, RoutedEventArgs e)
		{
			var row = RowOf(sender);
			if (row == null || _connection?.Client == null) return;
			_reviewing                = row;
			FiguresTitle.Text         = row.Title;
			FiguresTitle.ToolTip      = row.Title;
			DocumentsView.Visibility  = Visibility.Collapsed;
			FiguresView.Visibility    = Visibility.Visible;
			FigureList.ItemsSource    = null;
			UpdateDescribeAll();
			LoadFigures(null);
		}

		void OnFullText(object sender, RoutedEventArgs e)
		{
			var row = RowOf(sender);
			var file = CompanionOf(row);
			if (file == null || !File.Exists(file)) return;
			// A whole document opens its companion file in the shell's default program; only
			// excerpts are cut down and shown here.
			if (!row.IsExcerpt) { Process.Start(new ProcessStartInfo(file) { UseShellExecute = true }); return; }

			// An excerpt is not a whole file: the companion is the document's own notes, cut down here
			// to the pages this excerpt was made of, with the descriptions among them exactly as the
			// person writing about the topic sees them.
			string text;
			try { text = ExcerptText(File.ReadAllText(file), row.Document.Pages); }
			catch (Exception ex) { StatusLine.Text = "The excerpt's text could not be read: " + ex.Message; return; }
			var parent = _rows.FirstOrDefault(r => r.Id == row.Document.ParentId);
			ReferenceSourcesView.ShowText(row.Title, "Pages " + row.Document.PagesText + " of " + (parent?.Title ?? "its document") + ": the text the assistants search for this excerpt, with figure descriptions in place.",
				text, "Save the excerpt's text", SafeFileName(row.Title) + ".txt", Window.GetWindow(this));
		}

		/// <summary>
		/// The part of a document's notes (its own text with its figure descriptions, one [Page n]
		/// page per section) that belongs to an excerpt.
		/// </summary>
		internal static string ExcerptText(string fullText, IEnumerable<int> pages)
		{
			var keep = new HashSet<int>(pages ?? Enumerable.Empty<int>());
			var marks = PageMarker.Matches(fullText);
			var sb = new StringBuilder();
			int previous = -1;
			for (int i = 0; i < marks.Count; i++)
			{
				// The file's own page number, when the marker gives one, is preferred to the
				// printed one, since the excerpt's page numbers are matched against it. For "[Page
				// 12 (page 13 of the file)]" the page is 13.
				var page = int.Parse(marks[i].Groups[2].Success ? marks[i].Groups[2].Value : marks[i].Groups[1].Value, CultureInfo.InvariantCulture);
				if (!keep.Contains(page)) continue;
				// A page's text runs from its marker to the next marker, or to the end of the text
				// for the last one.
				var end = i + 1 < marks.Count ? marks[i + 1].Index : fullText.Length;
				// A gap marker is written only between two kept pages that are not consecutive,
				// e.g. pages 4, 5, 9 give one marker before 9.
				if (previous >= 0 && page != previous + 1) sb.AppendLine().AppendLine("[… pages left out …]").AppendLine();
				sb.Append(fullText, marks[i].Index, end - marks[i].Index);
				previous = page;
			}
			// With no kept page found the result is a sentence, never empty text.
			return sb.Length == 0 ? "None of this excerpt's pages were found in its document's full text." : sb.ToString().TrimEnd() + Environment.NewLine;
		}

		static string SafeFileName(string name)
		{
			foreach (var c in Path.GetInvalidFileNameChars()) name = name.Replace(c, '-');
			return name;
		}

		async void OnRemove(object sender, RoutedEventArgs e)
		{
			var row = RowOf(sender);
			if (row == null) return;
			var excerpts = _rows.Count(r => r.Document.ParentId == row.Id);
			var message = row.IsExcerpt
				? "Remove the excerpt \"" + row.Title + "\"? It leaves every lesson's references, for everyone working on this project. Its document stays in the library."
				: "Remove \"" + row.Title + "\" from the project's library? Its text and figure descriptions are removed for everyone working on this project, and it leaves every lesson's references."
				  + (excerpts > 0 ? "\n\nIts " + (excerpts == 1 ? "excerpt is" : excerpts + " excerpts are") + " removed with it." : string.Empty)
				  + "\n\nThe original file is not touched.";
			if (AiMessageBox.Show(this, message, row.IsExcerpt ? "Remove excerpt" : "Remove document",
				MessageBoxButton.OKCancel, MessageBoxImage.Exclamation) != MessageBoxResult.OK) return;
			await Run(client => client.RemoveDocumentAsync(row.Id, CancellationToken.None));
		}

		/// <summary>Run one request to the engine and reflect the outcome in the status line.</summary>
		async Task<bool> Run(Func<ReferencePipeClient, Task<WorkResponse>> work)
		{
			var client = _connection?.Client;
			if (client == null) return false;
			try
			{
				var response = await work(client);
				if (!response.Accepted) { _message = response.Message ?? "The Reference Library did not accept the request."; StatusLine.Text = _message; }
				return response.Accepted;
			}
			catch (Exception ex)
			{
				_message = ex.Message.StartsWith("Not supported", StringComparison.Ordinal) ? OlderEngine : ex.Message;
				StatusLine.Text = _message;
				return false;
			}
		}

		const string OlderEngine = "The Reference Library engine running for this project is older than this Scribe and cannot do this. "
			+ "Close Scribe and open it again; if this message comes back, the engine needs rebuilding.";

		void ShowDocuments()
		{
			_reviewing               = null;
			_excerptOf               = null;
			_finding?.Cancel();
			FiguresView.Visibility   = Visibility.Collapsed;
			ExcerptView.Visibility   = Visibility.Collapsed;
			DocumentsView.Visibility = Visibility.Visible;
			Picture.Source           = null;
		}

		void OnBackToDocuments(object sender, RoutedEventArgs e) => ShowDocuments();

		async void LoadFigures(string select = null)
		{
			var document = _reviewing;
			var client = _connection?.Client;
			if (document == null || client == null) return;
			try
			{
				var response = await client.GetFiguresAsync(document.Id, CancellationToken.None);
				// The author may have left or opened another document while this loaded; the
				// answer is dropped then.
				if (_reviewing?.Id != document.Id) return;
				_figures = response.Figures.Select(f =>
				{
					var chip = FigureChip(f.Status);
					return new FigureRow
					{
						Figure = f,
						Label = f.Kind == "symbol"
							? "Symbol " + f.Id.Substring(1) + (f.Description != null ? ": " + f.Description : string.Empty)
							: f.Caption ?? KindName(f.Kind) + " on page " + PageText(f),
						Sub = KindName(f.Kind) + " · page " + PageText(f),
						Status = FigureStatusText(f.Status), ChipBackground = chip[0], ChipForeground = chip[1]
					};
				}).ToList();
				ApplyFilter(select);
				if (_figures.Count == 0) StatusLine.Text = "This document has no figures, tables or symbols.";
			}
			catch (Exception ex) { StatusLine.Text = ex.Message; }
		}

		void OnFilterChanged(object sender, SelectionChangedEventArgs e)
		{
			if (FigureList != null) ApplyFilter((FigureList.SelectedItem as FigureRow)?.Figure.Id);
		}

		/// <summary>Shows the figures the filter lets through, selecting the given one when it is among them, else the first.</summary>
		void ApplyFilter(string select)
		{
			IEnumerable<FigureRow> visible = _figures;
			switch (FigureFilter.SelectedIndex)
			{
				// "To describe" includes unreadable figures as well as pending ones, since neither
				// has a description yet.
				case 1: visible = visible.Where(r => r.Figure.Status == "pending" || r.Figure.Status == "unreadable"); break;
				case 2: visible = visible.Where(r => r.Figure.Description != null); break;
				case 3: visible = visible.Where(r => r.Figure.Status == "ignored"); break;
			}
			var rows = visible.ToList();
			FigureList.ItemsSource   = rows;
			// The requested figure is reselected when the filter still shows it; otherwise the
			// first visible one, and with none, the detail pane is cleared.
			FigureList.SelectedItem  = rows.FirstOrDefault(r => r.Figure.Id == select) ?? rows.FirstOrDefault();
			if (FigureList.SelectedItem != null) FigureList.ScrollIntoView(FigureList.SelectedItem);
			else ShowFigure(null);
		}

		static string PageText(FigureInfo f) => string.IsNullOrEmpty(f.PageLabel) ? f.Page.ToString(CultureInfo.InvariantCulture) : f.PageLabel;

		static string KindName(string kind)
		{
			switch (kind)
			{
				case "table":  return "Table";
				case "symbol": return "Symbol";
				case "page":   return "Page";
				default:       return "Figure";
			}
		}

		static string FigureStatusText(string status)
		{
			switch (status)
			{
				case "pending":    return "To describe";
				case "described":  return "Described";
				case "edited":     return "Corrected";
				case "reviewed":   return "Reviewed";
				case "ignored":    return "Ignored";
				case "unreadable": return "Can't read";
				default:           return status;
			}
		}

		static Brush[] FigureChip(string status)
		{
			switch (status)
			{
				case "pending":    return Waiting;
				case "ignored":    return Quiet;
				case "unreadable": return Problem;
				default:           return Good;
			}
		}

		FigureInfo SelectedFigure => (FigureList.SelectedItem as FigureRow)?.Figure;

		void OnFigureSelected(object sender, SelectionChangedEventArgs e) => ShowFigure(SelectedFigure);

		async void ShowFigure(FigureInfo figure)
		{
			Picture.Source = null;
			UpdateFigureButtons();
			if (figure == null) { FigureHeading.Text = FigureSource.Text = Description.Text = string.Empty; return; }
			FigureHeading.Text = (figure.Caption ?? KindName(figure.Kind)) + "  (page " + PageText(figure) + ")";
			if (figure.Status == "ignored") FigureSource.Text = "Ignored: not described, not counted, not in the full text or the search. Restore it to use it again.";
			else if (figure.Description == null) FigureSource.Text = figure.Status == "unreadable" ? "This picture's format cannot be read by the vision model." : "Not described yet.";
			else FigureSource.Text = "Written by " + figure.DescribedBy + (DateTime.TryParse(figure.DescribedUtc, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind, out var when) ? " on " + when.ToLocalTime().ToString("d") : string.Empty)
			                       + (figure.Status == "edited" ? "; corrected by an author" : string.Empty) + ".";
			Description.Text = figure.Description ?? string.Empty;

			var document = _reviewing;
			var client = _connection?.Client;
			if (document == null || client == null) return;
			try
			{
				var bytes = await client.GetFigureImageAsync(document.Id, figure.Id, CancellationToken.None);
				// The image is dropped when the author has moved to another figure while it
				// loaded, so a slow answer cannot show the wrong picture.
				if (SelectedFigure?.Id != figure.Id || bytes == null) return;
				var image = new BitmapImage();
				image.BeginInit();
				// OnLoad reads the whole stream during EndInit, which lets the image be frozen and
				// the stream go out of use.
				image.CacheOption = BitmapCacheOption.OnLoad;
				image.StreamSource = new MemoryStream(bytes);
				image.EndInit();
				image.Freeze();
				Picture.Source = image;
			}
			catch (Exception ex) { StatusLine.Text = ex.Message; }
		}

		void UpdateFigureButtons()
		{
			if (SaveFigureButton == null) return;
			var figure = SelectedFigure;
			var connected = _connection?.Client != null;
			var ignored = figure?.Status == "ignored";
			SaveFigureButton.IsEnabled     = connected && figure != null && !ignored;
			DescribeFigureButton.IsEnabled = connected && figure != null && !ignored && figure.Status != "unreadable" && !_describing;
			DescribeFigureButton.Content   = figure?.Description != null ? "Describe again" : "Describe";
			IgnoreFigureButton.IsEnabled   = connected && figure != null;
			IgnoreFigureButton.Content     = ignored ? "Restore" : "Ignore";
			Description.IsReadOnly         = ignored;
		}

		async void OnSaveFigure(object sender, RoutedEventArgs e)
		{
			var figure = SelectedFigure;
			var document = _reviewing;
			if (figure == null || document == null) return;
			// The description is compared trimmed, so changes only in surrounding whitespace are
			// not sent.
			if (string.Equals(Description.Text.Trim(), (figure.Description ?? string.Empty).Trim(), StringComparison.Ordinal))
			{ StatusLine.Text = "No changes to save."; return; }
			await Run(client => client.SaveDescriptionAsync(document.Id, figure.Id, Description.Text, CancellationToken.None));
		}

		async void OnDescribeFigure(object sender, RoutedEventArgs e)
		{
			var figure = SelectedFigure;
			var document = _reviewing;
			var client = _connection?.Client;
			if (figure == null || document == null || client == null) return;
			try
			{
				// Describing again starts from an empty description, or the engine would find nothing
				// left to describe.
				if (figure.Status != "pending" && figure.Status != "unreadable")
				{
					var reset = await client.SaveDescriptionAsync(document.Id, figure.Id, string.Empty, CancellationToken.None);
					// If the reset is refused, describing is not started, so the progress line
					// never shows for a request that was not sent.
					if (!reset.Accepted) { StatusLine.Text = reset.Message; return; }
				}
				ShowDescribing(document.Title, 0, 0, 0);
				var response = await client.DescribeDocumentAsync(document.Id, new[] { figure.Id }, CancellationToken.None);
				if (!response.Accepted) EndDescribing(response.Message);
			}
			catch (Exception ex)
			{
				if (_describing) { EndDescribing(ex.Message); return; }
				StatusLine.Text = ex.Message;
			}
		}

		async void OnIgnoreFigure(object sender, RoutedEventArgs e)
		{
			var figure = SelectedFigure;
			var document = _reviewing;
			if (figure == null || document == null) return;
			var ignore = figure.Status != "ignored";
			if (ignore && figure.Status == "edited" && AiMessageBox.Show(this,
				    "This figure's description was corrected by an author. Ignoring it discards that description.",
				    "Ignore figure", MessageBoxButton.OKCancel, MessageBoxImage.Exclamation) != MessageBoxResult.OK) return;
			// The list is the filtered one, so "next" is the next visible figure, not the next in
			// the document.
			var list = FigureList.ItemsSource as List<FigureRow>;
			var index = FigureList.SelectedIndex;
			// The next row is read before the request, because reloading replaces the list; after
			// ignoring the last row, the same figure stays selected instead.
			var next = list != null && index + 1 < list.Count ? list[index + 1].Figure.Id : figure.Id;
			await Run(client => client.SetFigureIgnoredAsync(document.Id, figure.Id, ignore, CancellationToken.None));
			LoadFigures(ignore ? next : figure.Id);
		}

		// ----- excerpts -------------------------------------------------------------------------------

		void OnNewExcerpt(object sender, RoutedEventArgs e)
		{
			var row = RowOf(sender);
			if (row == null || row.IsExcerpt || _connection?.Client == null) return;
			_excerptOf                = row;
			ExcerptOfTitle.Text       = "New excerpt of " + row.Title;
			ExcerptOfTitle.ToolTip    = row.Title;
			DocumentsView.Visibility  = Visibility.Collapsed;
			ExcerptView.Visibility    = Visibility.Visible;
			// The boxes are cleared every time: a previous excerpt's topic and parts must not be
			// taken for this one just because the author went back and started again.
			TopicBox.Text             = string.Empty;
			ExcerptTitleBox.Text      = string.Empty;
			_suggestedTitle           = null;
			PartList.ItemsSource      = _parts = new List<PartRow>();
			UpdateExcerptSummary();
			StatusLine.Text           = string.Empty;
			TopicBox.Focus();
		}

		void OnTopicKeyDown(object sender, KeyEventArgs e)
		{
			if (e.Key != Key.Return) return;
			e.Handled = true;
			OnFindParts(sender, e);
		}

		/// <summary>
		/// Searches the document for the topic and shows the parts that matched, each with its section
		/// and pages. When an AI model is connected it judges every part and the ticks follow its
		/// verdicts; otherwise the closest matches are ticked. A search that finds nothing says so.
		/// </summary>
		async void OnFindParts(object sender, RoutedEventArgs e)
		{
			var document = _excerptOf;
			var client = _connection?.Client;
			var topic = TopicBox.Text.Trim();
			if (document == null || client == null) return;
			if (topic.Length == 0) { StatusLine.Text = "Describe the topic first."; return; }

			_finding?.Cancel();
			// The source is kept in a field so that a later Find or ShowDocuments can cancel this
			// run; the finally below compares against it to know whether this run still owns the
			// button.
			var cancel = _finding = new CancellationTokenSource();
			FindPartsButton.IsEnabled = false;
			// The old parts are cleared before searching so the summary and Save button cannot act
			// on a previous topic's pages while this one is running.
			PartList.ItemsSource = _parts = new List<PartRow>();
			UpdateExcerptSummary();
			try
			{
				StatusLine.Text = "Searching \"" + document.Title + "\"…";
				var proposal = await client.ProposeExcerptAsync(document.Id, topic, cancel.Token);
				// A newer Find cancels this token; its result is dropped so the list only ever
				// shows the latest search.
				if (cancel.IsCancellationRequested) return;
				if (proposal.Parts.Count == 0)
				{
					StatusLine.Text = proposal.Warnings.FirstOrDefault() ?? "Nothing in the document matched. Try other words.";
					return;
				}

				// Without a model to judge, or when judging fails, the ticks stay where search put them.
				Dictionary<int, ExcerptJudge.Judgement> judged = null;
				string note = null;
				var judge = _connection?.Judge;
				if (judge == null) note = "No AI model is connected to judge the parts; the closest matches are ticked. Check them before saving.";
				else
				{
					StatusLine.Text = "The AI model is reading the " + proposal.Parts.Count + " parts found…";
					try { judged = await judge.JudgeAsync(topic, document.Title, proposal.Parts, cancel.Token); if (judged.Count < proposal.Parts.Count) note = (proposal.Parts.Count - judged.Count) + " parts were not judged; they are ticked if they matched closely."; }
					// Another Find in the meantime, or leaving this view, ends this one; nothing now
					// owns the busy state or the parts this one would go on to fill in.
					catch (OperationCanceledException) { return; }
					catch (Exception ex) { note = "The AI model could not judge the parts (" + ex.Message + "); the closest matches are ticked. Check them before saving."; }
				}
				// Checked again after judging: the await may have finished after another Find or
				// after leaving the view, and this run must then not overwrite the new list.
				if (cancel.IsCancellationRequested) return;

				var rows = new List<PartRow>();
				for (int i = 0; i < proposal.Parts.Count; i++)
				{
					var p = proposal.Parts[i];
					ExcerptJudge.Judgement judgement = null;
					// The judgements are keyed by the part's position in proposal.Parts, so this
					// index must be taken before the rows are reordered below.
					judged?.TryGetValue(i, out judgement);
					// A verdict, when there is one, decides both the chip and the tick; only parts
					// with no judgement fall back to search's own Suggested flag.
					var chip = judgement?.Verdict == "about" ? Good : judgement?.Verdict == "partly" ? Waiting : judgement?.Verdict == "not" ? Quiet : p.Suggested ? Working : Quiet;
					var status = judgement?.Verdict == "about" ? "About it" : judgement?.Verdict == "partly" ? "Touches on it" : judgement?.Verdict == "not" ? "Not about it" : p.Suggested ? "Close match" : "Match";
					rows.Add(new PartRow { Part = p, Panel = this, Heading = Heading(p.SectionPath), Pages = "Pages " + p.PagesText + " · " + p.Matches + (p.Matches == 1 ? " passage" : " passages"),
					                       Note = string.IsNullOrEmpty(judgement?.Reason) ? p.Snippet : judgement.Reason, Tip = p.Text ?? p.Snippet,
					                       Status = status, ChipBackground = chip[0], ChipForeground = chip[1],
					                       Keep = judgement != null ? judgement.Verdict == "about" : p.Suggested });
				}
				// About it and close matches first, then touching on it, then the rest, each group in the
				// order search ranked them in.
				int Weight(PartRow r) => r.Status == "About it" ? 0 : r.Status == "Touches on it" ? 1 : r.Status == "Close match" ? 0 : 2;
				// Sorting by weight alone would lose search's ranking within a group; pairing each
				// row with its index first keeps that order as the tie-breaker. A close match
				// weighs the same as "About it", so unjudged close matches sit with the parts the
				// model accepted.
				_parts = rows.Select((r, i) => (r, i)).OrderBy(x => Weight(x.r)).ThenBy(x => x.i).Select(x => x.r).ToList();
				PartList.ItemsSource = _parts;
				// Offer a title for what is being read; the author's own words always win.
				if (string.IsNullOrWhiteSpace(ExcerptTitleBox.Text) || ExcerptTitleBox.Text == _suggestedTitle)
				{
					_suggestedTitle = document.Title + ": " + topic;
					ExcerptTitleBox.Text = _suggestedTitle;
				}
				UpdateExcerptSummary();
				StatusLine.Text = note ?? proposal.Warnings.FirstOrDefault() ?? string.Empty;
			}
			catch (OperationCanceledException) { }
			catch (Exception ex)
			{
				StatusLine.Text = ex.Message.StartsWith("Not supported", StringComparison.Ordinal) ? OlderEngine : ex.Message;
			}
			finally { if (_finding == cancel) FindPartsButton.IsEnabled = true; }
		}

		static string Heading(string sectionPath)
		{
			if (string.IsNullOrWhiteSpace(sectionPath)) return "Text outside any section";
			// A section path such as "Chapter 3 > Wiring > Connectors" is shown as "Wiring ›
			// Connectors".
			var parts = sectionPath.Split(new[] { " > " }, StringSplitOptions.RemoveEmptyEntries);
			// Only the last two sections are shown.
			return string.Join(" › ", parts.Skip(Math.Max(0, parts.Length - 2)));
		}

		/// <summary>The pages (1-based, in their own order) of every part that is still being kept.</summary>
		List<int> KeptPages()
			=> _parts.Where(r => r.Keep).SelectMany(r => Enumerable.Range(r.Part.PageStart, Math.Max(1, r.Part.PageEnd - r.Part.PageStart + 1))).Distinct().OrderBy(p => p).ToList();

		internal void UpdateExcerptSummary()
		{
			// Keep setters and TextChanged can run during InitializeComponent, before the named
			// elements are assigned.
			if (ExcerptSummary == null) return;   // the parts arrive before the page has
			var pages = KeptPages();
			var kept = _parts.Count(r => r.Keep);
			ExcerptSummary.Text = _parts.Count == 0 ? string.Empty : kept + " of " + _parts.Count + " parts kept, " + pages.Count + (pages.Count == 1 ? " page" : " pages") + " of the document.";
			SaveExcerptButton.IsEnabled = _connection?.Client != null && pages.Count > 0 && !string.IsNullOrWhiteSpace(ExcerptTitleBox.Text);
		}

		void OnExcerptTitleChanged(object sender, TextChangedEventArgs e) => UpdateExcerptSummary();

		async void OnSaveExcerpt(object sender, RoutedEventArgs e)
		{
			var document = _excerptOf;
			var client = _connection?.Client;
			var pages = KeptPages();
			var title = ExcerptTitleBox.Text.Trim();
			if (document == null || client == null || pages.Count == 0 || title.Length == 0) return;
			SaveExcerptButton.IsEnabled = false;
			try
			{
				var request = new CreateExcerptRequest { DocumentId = document.Id, Title = title, Topic = TopicBox.Text.Trim() };
				request.Pages.AddRange(pages);
				var response = await client.CreateExcerptAsync(request, CancellationToken.None);
				if (!response.Accepted) { StatusLine.Text = response.Message ?? "The Reference Library did not save the excerpt."; return; }
				ShowDocuments();
				_message = "Excerpt saved. Tick it to use it for this lesson.";
				Refresh();
			}
			catch (Exception ex) { StatusLine.Text = ex.Message.StartsWith("Not supported", StringComparison.Ordinal) ? OlderEngine : ex.Message; }
			finally { UpdateExcerptSummary(); }
		}
	}
}
