/*
 * Provides a WPF editor for layout XML: an AvalonEdit text area with schema-driven autocompletion,
 * a live preview, and a side panel that builds snippets of element markup. Each text edit restarts
 * a 300 ms timer. Its tick marks the editor changed and calls Redraw, which parses the text,
 * validates it against the XSD loaded by UpdateSchema and hands the root element to a
 * LayoutGenerator for the preview. Typed characters go through TextArea_TextEntered, which closes
 * tags and opens completion windows filled from XsdInformation and the schema's enumerations. In
 * the snippet panel, picking an element fills ElementMarkup from a template, and the option
 * checkboxes and the markup text are kept in step in both directions; saving checks sequencer
 * elementType values and raises EditorSaveRequest.
 */
using Impression.Editors.DataEditors;
using Impression.Persistence;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Threading;
using System.Xml;
using System.Xml.Linq;
using System.Xml.Schema;
using System.Xml.XPath;
using ICSharpCode.AvalonEdit.CodeCompletion;
using ICSharpCode.AvalonEdit.Editing;
using ICSharpCode.AvalonEdit.Search;
using XmlIntelliSense.App.XHelper;

namespace ImpressionScribe.UserControls
{
	public partial class LayoutEditor : UserControl, INotifyPropertyChanged
	{
		#region Constructors

		public LayoutEditor()
		{
			InitializeComponent();
			// Making the control its own DataContext lets the XAML bindings to the visibility,
			// validity and ElementList properties resolve against this instance.
			this.DataContext = this;
			Initialize();
		}

		/// <summary>
		/// The layout is loaded only after Initialize, because loading calls Redraw, which needs
		/// the LayoutGenerator and the compiled schema set that Initialize creates.
		/// </summary>
		public LayoutEditor(string layoutString)
		{
			InitializeComponent();
			this.DataContext = this;
			Initialize();

			LayoutString = layoutString;
		}

		/// <summary>
		/// Loads the schema before any text exists, so XsdInformation and _schemas are ready for
		/// autocompletion and validation; then creates the preview generator and sets up the redraw
		/// timer.
		/// </summary>
		private void Initialize()
		{
			// Nesting AvalonEdit's SearchInputHandler into the default input handler gives the
			// text area its search panel and search key bindings.
			this.LayoutTextEditor.TextArea.DefaultInputHandler.NestedInputHandlers.Add(new SearchInputHandler(this.LayoutTextEditor.TextArea));

			UpdateSchema();

			// The generator draws into LayoutPreview, and each SetLayout call in this class
			// replaces what it shows.
			_layoutGenerator = new LayoutGenerator(LayoutPreview);

			// Handlers for the layout editor text are attached only when a layout or template is
			// loaded; until then, typing neither redraws nor autocompletes.
			this.ElementMarkup.TextChanged += new EventHandler(OnMarkupChanged);

			// 1/3 second timer to delay redraws during typing
			_textChangeDelayTimer.Interval = TimeSpan.FromMilliseconds(300);
			_textChangeDelayTimer.Tick += OnTextChangeDelayTick;
		}

		#endregion Constructors

		#region Events

		/// <summary>
		/// Raised only by OnDocumentSave, carrying the current editor text wrapped in a
		/// LayoutContent.
		/// </summary>
		public event EditorSaveRequestEventHandler EditorSaveRequest;

		public event PropertyChangedEventHandler PropertyChanged;

		/// <summary>
		/// This is a public delegate field, not an event. It is invoked from the HasChanges setter
		/// whenever that property is set to true, and again directly from OnTextChangeDelayTick.
		/// </summary>
		public EventHandler EditorChanged;

		/// <summary>
		/// Each element kind has one bit; the bits are combined into _activeLayoutElements to
		/// choose which kinds ElementList offers. The highest flag, 1 &lt;&lt; 30, still fits in a
		/// positive int.
		/// </summary>
		[Flags]
		public enum LayoutElements
		{
			None = 0,
			Asset = 1 << 0,
			Audio = 1 << 1,
			AudioSequencer = 1 << 2,
			Checkbox = 1 << 3,
			Color = 1 << 4,
			ScriptField = 1 << 5,
			Graphic = 1 << 6,
			Group = 1 << 7,
			Instructions = 1 << 8,
			List = 1 << 9,
			MediaPackage = 1 << 10,
			Number = 1 << 11,
			Offset = 1 << 12,
			Position = 1 << 13,
			RadioGroup = 1 << 14,
			Rectangle = 1 << 15,
			Row = 1 << 16,
			SectionBreak = 1 << 17,
			SectionTitle = 1 << 18,
			Selector = 1 << 19,
			Sequencer = 1 << 20,
			Size = 1 << 21,
			Spacer = 1 << 22,
			StoryboardLocation = 1 << 23,
			StoryboardRange = 1 << 24,
			Textfield = 1 << 25,
			TimeSequencer = 1 << 26,
			Video = 1 << 27,
			VideoSequencer = 1 << 28,
			ChildElementPicker = 1 << 29,
            Font = 1 << 30,
        }

        /// <summary>
        /// Holds the display text for each flag. ElementList shows these strings and
        /// OnElementSelected switches on the same strings, so a renamed entry here needs the
        /// matching case there. None has no entry, which is how ElementList leaves it out.
        /// </summary>
        public Dictionary<LayoutElements, string> LayoutElementNames = new()
        {
            { LayoutElements.Asset, "Asset" },
            { LayoutElements.Audio, "Audio" },
            { LayoutElements.AudioSequencer, "Audio Sequencer" },
            { LayoutElements.Checkbox, "Checkbox" },
            { LayoutElements.Color, "Color" },
            { LayoutElements.Font, "Font" },
            { LayoutElements.Graphic, "Graphic" },
            { LayoutElements.Group, "Group" },
            { LayoutElements.Instructions, "Instructions" },
            { LayoutElements.List, "List" },
            { LayoutElements.MediaPackage, "Media Package" },
            { LayoutElements.Number, "Number" },
            { LayoutElements.Offset, "Offset" },
            { LayoutElements.Position, "Position" },
            { LayoutElements.RadioGroup, "RadioGroup" },
            { LayoutElements.Rectangle, "Rectangle" },
            { LayoutElements.Row, "Row" },
            { LayoutElements.ScriptField, "ScriptField" },
            { LayoutElements.SectionBreak, "Section Break" },
            { LayoutElements.SectionTitle, "Section Title" },
            { LayoutElements.Selector, "Selector" },
            { LayoutElements.Sequencer, "Sequencer" },
            { LayoutElements.Size, "Size" },
            { LayoutElements.Spacer, "Spacer" },
            { LayoutElements.StoryboardLocation, "Storyboard Location" },
            { LayoutElements.StoryboardRange, "Storyboard Range" },
            { LayoutElements.Textfield, "Textfield" },
            { LayoutElements.TimeSequencer, "Time Sequencer" },
            { LayoutElements.Video, "Video" },
            { LayoutElements.VideoSequencer, "Video Sequencer" },
            { LayoutElements.ChildElementPicker, "Child Element" },
        };

		#endregion Events

		#region Fields and Properties

		/// <summary>
		/// Element and attribute data that XsdParser.AnalyseSchema extracts from the compiled
		/// schema. It stays null if the schema file is never found; the autocomplete methods then
		/// throw, and TextArea_TextEntered catches and logs the exception.
		/// </summary>
		public List<XsdElementInformation> XsdInformation { get; set; }
		private LayoutGenerator _layoutGenerator;
		/// <summary>
		/// The file name is resolved against the current working directory in UpdateSchema, not
		/// against the application folder.
		/// </summary>
		private string _layoutSchema = "LayoutSchema.xsd";
		private bool _showSave = true;
		private bool _layoutIsValid = true;
		private string _validationErrorMessage = "";
		private bool _hasChanges;
		private bool _markupIsValid;
		/// <summary>
		/// Set through Format. When true, loaded layouts and templates are reformatted by PrettyXml
		/// before they reach the text area.
		/// </summary>
		private bool _prettyPrint;
		private bool _previewVisibility;
		private bool _previewWidthVisibility;
		private bool _previewHeightVisibility;
		private bool _dimensionsVisibility;
		private bool _widthVisibility;
		private bool _heightVisibility;
		private bool _maxHeightVisibility;
		private bool _descriptionVisibility;
		private bool _multipleLineVisibility;
		private bool _isCheckedVisibility;
		private bool _defaultVisibility;
		private bool _closedCaptionVisibility;
		private bool _multiselectVisibility;
		private bool _spellCheckVisibility;
		private bool _addChildElementVisibility;
		private bool _backgroundVisibility;
		private bool _previewBackgroundVisibility;
		private bool _patternVisibility;
		private bool _richTextVisibility;
		/// <summary>
		/// Defaults to every kind except Number and Font, so those two stay out of ElementList
		/// until ActiveLayoutElements is set with their bits.
		/// </summary>
		private int _activeLayoutElements = (int)(
			LayoutElements.Asset |
			LayoutElements.Audio |
			LayoutElements.AudioSequencer |
			LayoutElements.Checkbox |
			LayoutElements.Color |
			LayoutElements.ScriptField |
			LayoutElements.Graphic |
			LayoutElements.Group |
			LayoutElements.Instructions |
			LayoutElements.List |
			LayoutElements.MediaPackage |
			LayoutElements.Offset |
			LayoutElements.Position |
			LayoutElements.RadioGroup |
			LayoutElements.Rectangle |
			LayoutElements.Row |
			LayoutElements.SectionBreak |
			LayoutElements.SectionTitle |
			LayoutElements.Selector |
			LayoutElements.Sequencer |
			LayoutElements.Size |
			LayoutElements.Spacer |
			LayoutElements.StoryboardLocation |
			LayoutElements.StoryboardRange |
			LayoutElements.Textfield |
			LayoutElements.TimeSequencer |
			LayoutElements.Video |
			LayoutElements.VideoSequencer |
			LayoutElements.ChildElementPicker
			);

		/// <summary>
		/// Starts empty and is replaced by UpdateSchema. Redraw validates against it, and
		/// GetMetaNameValuesFromSchema reads its compiled global types.
		/// </summary>
		private XmlSchemaSet _schemas = new XmlSchemaSet();

		#region Markup To Add

		/// <summary>
		/// These templates are placed in ElementMarkup when an element is picked. Attribute values
		/// are left empty for the user to fill in, and container elements are written with separate
		/// start and end tags.
		/// </summary>
		private const string MARKUP_ASSET = "<Asset propertyName=\"\" caption=\"\" />";

		private const string MARKUP_AUDIO = "<Audio propertyName=\"\" caption=\"\" />";

		private const string MARKUP_AUDIO_SEQUENCER = "<AudioSequencer propertyName=\"\" caption=\"\"></AudioSequencer>";

		private const string MARKUP_CHECKBOX = "<Checkbox propertyName=\"\" caption=\"\" />";

		private const string MARKUP_CHILD_ELEMENT = "<ChildElement propertyName=\"\" caption=\"\" elementType=\"\" menuTitle=\"\" />";

		private const string MARKUP_COLOR = "<Color propertyName=\"\" caption=\"\" />";

		private const string MARKUP_FLASH = "<Flash propertyName=\"\" caption=\"\" />";

		private const string MARKUP_FONT = "<Font propertyName=\"\" caption=\"\" />";

		private const string MARKUP_GRAPHIC = "<Graphic propertyName=\"\" caption=\"\" />";

		private const string MARKUP_GROUP = "<Group caption=\"\" ></Group>";

		private const string MARKUP_INSTRUCTIONS = "<Instructions></Instructions>";

		private const string MARKUP_LIST = "<List propertyName=\"\" caption=\"\"></List>";

		private const string MARKUP_MEDIA_PACKAGE = "<MediaPackage propertyName=\"\" caption=\"\" />";

		private const string MARKUP_NUMBER = "<Number propertyName=\"\" caption=\"\" />";

		private const string MARKUP_OFFSET = "<Offset propertyName=\"\" caption=\"\" />";

		private const string MARKUP_POSITION = "<Position propertyName=\"\" caption=\"\" />";

		private const string MARKUP_RADIO_GROUP = "<RadioGroup propertyName=\"\" caption=\"\"></RadioGroup>";

		private const string MARKUP_RECTANGLE = "<Rectangle propertyName=\"\" caption=\"\" />";

		private const string MARKUP_ROW = "<Row caption=\"\" ></Row>";

		private const string MARKUP_SECTION_BREAK = "<SectionBreak/>";

		private const string MARKUP_SECTION_TITLE = "<SectionTitle caption=\"\" />";

		private const string MARKUP_SEQUENCER = "<Sequencer propertyName=\"\" caption=\"\"></Sequencer>";

		private const string MARKUP_SIZE = "<Size propertyName=\"\" caption=\"\" />";

		private const string MARKUP_SPACER = "<Spacer/>";

		private const string MARKUP_STORYBOARD_LOCATION = "<StoryboardLocation propertyName=\"\" caption=\"\" />";

		private const string MARKUP_STORYBOARD_RANGE = "<StoryboardRange propertyName=\"\" caption=\"\" />";

		private const string MARKUP_TEXTFIELD = "<TextField propertyName=\"\" caption=\"\" />";

		private const string MARKUP_TIME_SEQUENCER = "<TimeSequencer propertyName=\"\" caption=\"\"></TimeSequencer>";

		private const string MARKUP_VIDEO = "<Video propertyName=\"\" caption=\"\" />";

		private const string MARKUP_VIDEO_SEQUENCER = "<VideoSequencer propertyName=\"\" caption=\"\"></VideoSequencer>";

		private const string MARKUP_SELECTOR = "<Selector propertyName=\"\" caption=\"\"></Selector>";

		#endregion Markup To Add

		/// <summary>
		/// Rebuilt on every read. It walks every LayoutElements value, keeps those whose bits are
		/// set in _activeLayoutElements, maps them to display names and sorts the result.
		/// </summary>
		public List<string> ElementList
		{
			get
			{
				List<string> returnVal = new();

				// The stored int is cast back to the enum so HasFlag can test each value. None,
				// whose value is zero, passes HasFlag for any mask but is dropped when TryGetValue
				// finds no name for it.
				LayoutElements _layoutElement = (LayoutElements)_activeLayoutElements;

				foreach (Enum _state in Enum.GetValues(_layoutElement.GetType()))
				{
					try
					{
						if (_layoutElement.HasFlag(_state))
						{
							// Converts the value to a typed LayoutElements through its name so it
							// can be used for the dictionary lookup. Any exception in this block
							// is swallowed, and that value is simply left out.
							LayoutElements enumVal = (LayoutElements)Enum.Parse(typeof(LayoutElements), _state.ToString());
							string enumText = "";
							if (LayoutElementNames.TryGetValue(enumVal, out enumText))
							{
								returnVal.Add(enumText);
							}
						}
					}
					catch
					{ }
				}

				// Sorted by display text, not by bit order.
				returnVal.Sort();

				return returnVal;
			}
		}

		/// <summary>
		/// This property is write-only. Changing it affects later loads through LayoutString or
		/// LoadTemplateFromXML, not the text already shown.
		/// </summary>
		public bool Format
		{
			set
			{
				_prettyPrint = value;
			}
		}

		/// <summary>
		/// Controls the availability of the Save button
		/// </summary>
		public bool ShowSave
		{
			get { return _showSave; }
			set
			{
				_showSave = value;
				this.NotifyPropertyChanged("ShowSave");
			}
		}

		/// <summary>
		/// True if the editor has changes
		/// </summary>
		public bool HasChanges
		{
			get { return _hasChanges; }
			set
			{
				_hasChanges = value;

				// Only a true value raises EditorChanged; setting it to false, as after a save,
				// just notifies the bindings.
				if (value)
					this.EditorChanged?.Invoke(this, new EventArgs());

				this.NotifyPropertyChanged("HasChanges");
			}
		}

		/// <summary>
		/// Reading returns the live editor text. Writing replaces the whole document through
		/// LoadLayoutFromString, which clears the undo history and redraws without setting
		/// HasChanges.
		/// </summary>
		public string LayoutString
		{
			get
			{
				return this.LayoutTextEditor.Document.Text;
			}
			set
			{
				LoadLayoutFromString(value);
			}
		}

		/// <summary>
		/// XSD file used to validate the layout
		/// </summary>
		public new string Schema
		{
			private get { return _layoutSchema; }
			set
			{
				_layoutSchema = value;

				// The schema is reloaded at once. If the new file is missing, UpdateSchema returns
				// early and the previous schema set and XsdInformation stay in use.
				UpdateSchema();
			}
		}

		/// <summary>
		/// Tracks whether the snippet in ElementMarkup is well-formed, as set by OnMarkupChanged.
		/// It is separate from LayoutIsValid, which covers the main layout text.
		/// </summary>
		public bool MarkupIsValid
		{
			get { return _markupIsValid; }
			set
			{
				_markupIsValid = value;

				this.NotifyPropertyChanged("MarkupIsValid");
			}
		}

		/// <summary>
		/// Set to false if the Layout is invalid
		/// </summary>
		public bool LayoutIsValid
		{
			get { return _layoutIsValid; }
			set
			{
				_layoutIsValid = value;

				this.NotifyPropertyChanged("LayoutIsValid");
			}
		}

		/// <summary>
		/// Holds the last error message written by Redraw. Its setter raises no PropertyChanged, so
		/// bindings do not see changes made through it.
		/// </summary>
		public string ValidationErrorMessage
		{
			get { return _validationErrorMessage; }
			set { _validationErrorMessage = value; }
		}

		/// <summary>
		/// Takes a bit mask of LayoutElements values and raises PropertyChanged for ElementList so
		/// that bound pickers re-read the filtered names. For example, (int)(LayoutElements.Row |
		/// LayoutElements.Group) leaves only "Group" and "Row".
		/// </summary>
		public int ActiveLayoutElements
		{
			set
			{
				_activeLayoutElements = value;
				this.NotifyPropertyChanged("ElementList");
			}
		}

		/// <summary>
		/// Together these flags control which option checkboxes appear for the picked element.
		/// OnElementSelected clears them all and turns on the ones that apply, and each setter
		/// notifies under its own property name for the bindings.
		/// </summary>
		public bool PreviewVisibility
		{
			get { return _previewVisibility; }
			set { _previewVisibility = value; this.NotifyPropertyChanged("PreviewVisibility"); }
		}

		public bool PreviewWidthVisibility
		{
			get { return _previewWidthVisibility; }
			set { _previewWidthVisibility = value; this.NotifyPropertyChanged("PreviewWidthVisibility"); }
		}

		public bool PreviewHeightVisibility
		{
			get { return _previewHeightVisibility; }
			set { _previewHeightVisibility = value; this.NotifyPropertyChanged("PreviewHeightVisibility"); }
		}

		public bool DimensionsVisibility
		{
			get { return _dimensionsVisibility; }
			set { _dimensionsVisibility = value; this.NotifyPropertyChanged("DimensionsVisibility"); }
		}

		public bool WidthVisibility
		{
			get { return _widthVisibility; }
			set { _widthVisibility = value; this.NotifyPropertyChanged("WidthVisibility"); }
		}

		public bool HeightVisibility
		{
			get { return _heightVisibility; }
			set { _heightVisibility = value; this.NotifyPropertyChanged("HeightVisibility"); }
		}

		public bool MaxHeightVisibility
		{
			get { return _maxHeightVisibility; }
			set { _maxHeightVisibility = value; this.NotifyPropertyChanged("MaxHeightVisibility"); }
		}

		public bool DescriptionVisibility
		{
			get { return _descriptionVisibility; }
			set { _descriptionVisibility = value; this.NotifyPropertyChanged("DescriptionVisibility"); }
		}

		public bool MultipleLineVisibility
		{
			get { return _multipleLineVisibility; }
			set { _multipleLineVisibility = value; this.NotifyPropertyChanged("MultipleLineVisibility"); }
		}

		public bool IsCheckedVisibility
		{
			get { return _isCheckedVisibility; }
			set { _isCheckedVisibility = value; this.NotifyPropertyChanged("IsCheckedVisibility"); }
		}

		public bool DefaultVisibility
		{
			get { return _defaultVisibility; }
			set { _defaultVisibility = value; this.NotifyPropertyChanged("DefaultVisibility"); }
		}

		public bool ClosedCaptionVisibility
		{
			get { return _closedCaptionVisibility; }
			set { _closedCaptionVisibility = value; this.NotifyPropertyChanged("ClosedCaptionVisibility"); }
		}

		public bool MultiselectVisibility
		{
			get { return _multiselectVisibility; }
			set { _multiselectVisibility = value; this.NotifyPropertyChanged("MultiselectVisibility"); }
		}

		public bool SpellCheckVisibility
		{
			get { return _spellCheckVisibility; }
			set { _spellCheckVisibility = value; this.NotifyPropertyChanged("SpellCheckVisibility"); }
		}

		public bool AddChildElementVisibility
		{
			get { return _addChildElementVisibility; }
			set { _addChildElementVisibility = value; this.NotifyPropertyChanged("AddChildElementVisibility"); }
		}

		public bool BackgroundVisibility
		{
			get { return _backgroundVisibility; }
			set { _backgroundVisibility = value; this.NotifyPropertyChanged("BackgroundVisibility"); }
		}

		public bool PreviewBackgroundVisibility
		{
			get { return _previewBackgroundVisibility; }
			set { _previewBackgroundVisibility = value; this.NotifyPropertyChanged("PreviewBackgroundVisibility"); }
		}

		public bool PatternVisibility
		{
			get { return _patternVisibility; }
			set { _patternVisibility = value; this.NotifyPropertyChanged("PatternVisibility"); }
		}

		public bool RichTextVisibility
		{
			get { return _richTextVisibility; }
			set { _richTextVisibility = value; this.NotifyPropertyChanged("RichTextVisibility"); }
		}

		/// <summary>
		/// Each LayoutEditor instance has its own timer and adds its own Tick handler in
		/// Initialize, so one tick runs only the handler of that instance.
		/// </summary>
		DispatcherTimer _textChangeDelayTimer = new();
		#endregion Fields and Properties

		#region Methods

		/// <summary>
		/// Wraps the current text without any checking. Unlike OnDocumentSave, it runs no
		/// elementType check and leaves HasChanges as it is.
		/// </summary>
		public LayoutContent GetContent()
		{
			return new LayoutContent(this.LayoutTextEditor.Document.Text);
		}

		/// <summary>
		/// Clears the class
		/// </summary>
		public void Reset()
		{
			// Writes the field directly, so neither PropertyChanged nor EditorChanged is raised.
			// Only the preview is cleared; the editor text is left untouched.
			_hasChanges = false;
			_layoutGenerator.SetLayout(null, new Storyboard(), null, null);
		}

		/// <summary>
		/// Validation callback
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="args"></param>
		private void ValidationCallback(object sender, ValidationEventArgs args)
		{
		}

		#region Layout Generation

		/// <summary>
		/// Updates the entire preview
		/// </summary>
		public void Redraw()
		{
			// Has three outcomes. Blank text, or a parse or schema error, clears the preview and
			// marks the layout invalid; otherwise the parsed root is drawn. Only XmlException is
			// caught here, so any other exception reaches the caller.
			try
			{
				// Blank text clears the preview but leaves ErrorMessage and the preview border
				// unchanged.
				if (string.IsNullOrWhiteSpace(this.LayoutTextEditor.Text))
				{
					this.LayoutIsValid = false;

					this._layoutGenerator.SetLayout(null, new Storyboard(), null, null);

					return;
				}

				// Line info is kept so that schema errors can report where they occur. Malformed
				// text throws XmlException here, which the catch below handles.
				XDocument xDoc = XDocument.Parse(this.LayoutTextEditor.Text, LoadOptions.PreserveWhitespace | LoadOptions.SetBaseUri | LoadOptions.SetLineInfo);

				// define validation handler method as an inline System.Xml.Schema.ValidationEventHandler delegate
				bool hasValidationErrors = false;
				// The handler runs once for each problem found and overwrites the message each
				// time, so after two errors only the second one is shown. Its line and position
				// come from the line info kept by Parse.
				xDoc.Validate(this._schemas, new ValidationEventHandler(delegate (object o, ValidationEventArgs e)
				{
					this._validationErrorMessage = e.Message + " Line " + e.Exception.LineNumber + ", position " + e.Exception.LinePosition + ".";

					hasValidationErrors = true;
				}));

				if (hasValidationErrors)
				{
					this.LayoutIsValid = false;

					this._layoutGenerator.SetLayout(null, new Storyboard(), null, null);

					this.ErrorMessage.Text = "ERROR: " + _validationErrorMessage;
					this.PreviewBorder.BorderBrush = Brushes.Red;

					return;
				}
				else
				{
					// The validated root element, not the whole document, is handed to the
					// generator, together with a new Storyboard.
					this._layoutGenerator.SetLayout(xDoc.Root, new Storyboard(), null, null);

					this.LayoutIsValid = true;
					this.PreviewBorder.BorderBrush = Brushes.Transparent;
					this.ErrorMessage.Text = "";
				}
			}
			catch (XmlException ex)
			{
				this.LayoutIsValid = false;

				this._layoutGenerator.SetLayout(null, new Storyboard(), null, null);

				// Parse errors get no added line text here, because the XmlException message
				// already contains the line and position.
				this._validationErrorMessage = ex.Message;
				this.ErrorMessage.Text = "ERROR: " + ex.Message;
				this.PreviewBorder.BorderBrush = Brushes.Red;

				return;
			}
		}

		/// <summary>
		/// Called by every bindable property setter. The string must match the property name
		/// exactly, or bindings to that property will not refresh.
		/// </summary>
		protected void NotifyPropertyChanged(string info)
		{
			this.PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(info));
		}

		/// <summary>
		/// Runs when the picker selection changes. It hides every option and clears every checkbox,
		/// then loads the template for the chosen name and shows only the options that apply to it.
		/// Background is the one option shown for every element.
		/// </summary>
		private void OnElementSelected(object sender, SelectionChangedEventArgs e)
		{
			ComboBox cb = sender as ComboBox;

			this.PreviewVisibility = false;
			this.PreviewWidthVisibility = false;
			this.PreviewHeightVisibility = false;
			this.DimensionsVisibility = false;
			this.WidthVisibility = false;
			this.HeightVisibility = false;
			this.MaxHeightVisibility = false;
			this.DescriptionVisibility = false;
			this.MultipleLineVisibility = false;
			this.IsCheckedVisibility = false;
			this.DefaultVisibility = false;
			this.ClosedCaptionVisibility = false;
			this.MultiselectVisibility = false;
			this.SpellCheckVisibility = false;
			this.AddChildElementVisibility = false;
			this.PatternVisibility = false;
			this.PreviewBackgroundVisibility = false;
			this.RichTextVisibility = false;

			this.BackgroundVisibility = true;

			// Unchecking first keeps ticks from the previous element from carrying over.
			// SetCheckBoxState detaches the handlers, so this does not rewrite the snippet that is
			// about to be replaced.
			ResetMarkupOptions();

			// The cases match the display strings in LayoutElementNames. A name with no case
			// leaves ElementMarkup holding the previous snippet.
			switch (cb.SelectedItem.ToString())
			{
				case "Asset":
					this.ElementMarkup.Text = MARKUP_ASSET;
					break;
				case "Audio":
					this.ElementMarkup.Text = MARKUP_AUDIO;
					this.PreviewVisibility = true;
					break;
				case "Audio Sequencer":
					this.ElementMarkup.Text = MARKUP_AUDIO_SEQUENCER;
					this.AddChildElementVisibility = true;
					break;
				case "Checkbox":
					this.ElementMarkup.Text = MARKUP_CHECKBOX;
					this.IsCheckedVisibility = true;
					break;
				case "Child Element":
					this.ElementMarkup.Text = MARKUP_CHILD_ELEMENT;
					break;
				case "Color":
					this.ElementMarkup.Text = MARKUP_COLOR;
					this.DefaultVisibility = true;
					break;
				case "Font":
					this.ElementMarkup.Text = MARKUP_FONT;
					break;
				case "Graphic":
					this.ElementMarkup.Text = MARKUP_GRAPHIC;
					this.PreviewVisibility = true;
					this.PreviewWidthVisibility = true;
					this.PreviewHeightVisibility = true;
					this.DimensionsVisibility = true;
					this.PreviewBackgroundVisibility = true;
					this.DescriptionVisibility = true;
					break;
				case "Group":
					this.ElementMarkup.Text = MARKUP_GROUP;
					break;
				case "Instructions":
					this.ElementMarkup.Text = MARKUP_INSTRUCTIONS;
					break;
				case "List":
					this.ElementMarkup.Text = MARKUP_LIST;
					this.MultiselectVisibility = true;
					this.WidthVisibility = true;
					this.AddChildElementVisibility = true;
					break;
				case "Media Package":
					this.ElementMarkup.Text = MARKUP_MEDIA_PACKAGE;
					break;
				case "Number":
					this.ElementMarkup.Text = MARKUP_NUMBER;
					this.WidthVisibility = true;
					this.DefaultVisibility = true;
					break;
				case "Offset":
					this.ElementMarkup.Text = MARKUP_OFFSET;
					break;
				case "Position":
					this.ElementMarkup.Text = MARKUP_POSITION;
					break;
				case "RadioGroup":
					this.ElementMarkup.Text = MARKUP_RADIO_GROUP;
					this.AddChildElementVisibility = true;
					break;
				case "Rectangle":
					this.ElementMarkup.Text = MARKUP_RECTANGLE;
					break;
				case "Row":
					this.ElementMarkup.Text = MARKUP_ROW;
					this.PatternVisibility = true;
					break;
				case "ScriptField":
					this.ElementMarkup.Text = MARKUP_SELECTOR;
					this.HeightVisibility = true;
					this.MaxHeightVisibility = true;

					this.WidthVisibility = true;
					break;
				case "Selector":
					this.ElementMarkup.Text = MARKUP_SELECTOR;
					this.AddChildElementVisibility = true;
					break;
				case "Sequencer":
					this.ElementMarkup.Text = MARKUP_SEQUENCER;
					this.AddChildElementVisibility = true;
					break;
				case "Section Break":
					this.ElementMarkup.Text = MARKUP_SECTION_BREAK;
					break;
				case "Section Title":
					this.ElementMarkup.Text = MARKUP_SECTION_TITLE;
					break;
				case "Size":
					this.ElementMarkup.Text = MARKUP_SIZE;
					break;
				case "Spacer":
					this.ElementMarkup.Text = MARKUP_SPACER;
					this.HeightVisibility = true;
					break;
				case "Storyboard Location":
					this.ElementMarkup.Text = MARKUP_STORYBOARD_LOCATION;
					break;
				case "Storyboard Range":
					this.ElementMarkup.Text = MARKUP_STORYBOARD_RANGE;
					break;
				case "Textfield":
					this.ElementMarkup.Text = MARKUP_TEXTFIELD;
					this.MultipleLineVisibility = true;
					this.HeightVisibility = true;
					this.MaxHeightVisibility = true;

					this.WidthVisibility = true;
					this.SpellCheckVisibility = true;
					this.RichTextVisibility = true;
					break;
				case "Time Sequencer":
					this.ElementMarkup.Text = MARKUP_TIME_SEQUENCER;
					this.AddChildElementVisibility = true;
					break;
				case "Video":
					this.ElementMarkup.Text = MARKUP_VIDEO;
					this.PreviewVisibility = true;
					this.ClosedCaptionVisibility = true;
					break;
				case "Video Sequencer":
					this.ElementMarkup.Text = MARKUP_VIDEO_SEQUENCER;
					this.AddChildElementVisibility = true;
					break;
			}
		}

		private void OnCopyMarkup(object sender, RoutedEventArgs e)
		{
			// Copies the snippet exactly as it stands, whether or not it parses.
			Clipboard.SetText(this.ElementMarkup.Text);
		}

		/// <summary>
		/// Applies one checkbox to the snippet: it parses ElementMarkup, adds or removes the
		/// attribute tied to the checkbox caption, and writes the element back. Checking adds the
		/// attribute only if it is missing, so a value the user already typed is kept; unchecking
		/// removes the attribute along with its value.
		/// </summary>
		private void OnOptionChanged(object sender, RoutedEventArgs e)
		{
			CheckBox checkbox = sender as CheckBox;

			XElement markup;
			try
			{
				// If the markup is invalid, the snippet is left alone and the checkbox stays out
				// of step with it; the error goes only to the console.
				markup = XElement.Parse(ElementMarkup.Text);
			}
			catch (XmlException ex)
			{
				Console.WriteLine(ex.Message);

				return;
			}
			// Captions are compared in lower case, so "Preview Width" matches "preview width". A
			// caption with no case still rewrites the text through XElement.ToString, which can
			// reformat it.
			switch (checkbox.Content.ToString().ToLower())
			{
				case "width":
					if (checkbox.IsChecked.GetValueOrDefault())
					{
						if (markup.Attribute("width") == null)
							markup.Add(new XAttribute("width", ""));
					}
					else
					{
						if (markup.Attribute("width") != null)
							markup.Attribute("width").Remove();
					}
					break;
				case "max height":
					if (checkbox.IsChecked.GetValueOrDefault())
					{
						if (markup.Attribute("max-height") == null)
							markup.Add(new XAttribute("max-height", ""));
					}
					else
					{
						if (markup.Attribute("max-height") != null)
							markup.Attribute("max-height").Remove();
					}
					break;
				case "height":
					if (checkbox.IsChecked.GetValueOrDefault())
					{
						if (markup.Attribute("height") == null)
							markup.Add(new XAttribute("height", ""));
					}
					else
					{
						if (markup.Attribute("height") != null)
							markup.Attribute("height").Remove();
					}
					break;
				case "preview":
					if (checkbox.IsChecked.GetValueOrDefault())
					{
						if (markup.Attribute("showPreview") == null)
							markup.Add(new XAttribute("showPreview", "true"));
					}
					else
					{
						if (markup.Attribute("showPreview") != null)
							markup.Attribute("showPreview").Remove();
					}
					break;
				case "preview width":
					if (checkbox.IsChecked.GetValueOrDefault())
					{
						// The preview sizes start at 100. Free-form attributes such as width,
						// default or pattern start empty, and the on/off attributes start as
						// "true".
						if (markup.Attribute("previewWidth") == null)
							markup.Add(new XAttribute("previewWidth", "100"));
					}
					else
					{
						if (markup.Attribute("previewWidth") != null)
							markup.Attribute("previewWidth").Remove();
					}
					break;
				case "preview height":
					if (checkbox.IsChecked.GetValueOrDefault())
					{
						if (markup.Attribute("previewHeight") == null)
							markup.Add(new XAttribute("previewHeight", "100"));
					}
					else
					{
						if (markup.Attribute("previewHeight") != null)
							markup.Attribute("previewHeight").Remove();
					}
					break;
				case "dimensions":
					if (checkbox.IsChecked.GetValueOrDefault())
					{
						if (markup.Attribute("showDimensions") == null)
							markup.Add(new XAttribute("showDimensions", "true"));
					}
					else
					{
						if (markup.Attribute("showDimensions") != null)
							markup.Attribute("showDimensions").Remove();
					}
					break;
				case "description":
					if (checkbox.IsChecked.GetValueOrDefault())
					{
						if (markup.Attribute("showDescription") == null)
							markup.Add(new XAttribute("showDescription", "true"));
					}
					else
					{
						if (markup.Attribute("showDescription") != null)
							markup.Attribute("showDescription").Remove();
					}
					break;
				case "multiple line":
					if (checkbox.IsChecked.GetValueOrDefault())
					{
						if (markup.Attribute("multiline") == null)
							markup.Add(new XAttribute("multiline", "true"));
					}
					else
					{
						if (markup.Attribute("multiline") != null)
							markup.Attribute("multiline").Remove();
					}
					break;
				case "is checked":
					if (checkbox.IsChecked.GetValueOrDefault())
					{
						if (markup.Attribute("isChecked") == null)
							markup.Add(new XAttribute("isChecked", "true"));
					}
					else
					{
						if (markup.Attribute("isChecked") != null)
							markup.Attribute("isChecked").Remove();
					}
					break;
				case "spell check":
					if (checkbox.IsChecked.GetValueOrDefault())
					{
						if (markup.Attribute("spellcheck") == null)
							markup.Add(new XAttribute("spellcheck", "true"));
					}
					else
					{
						if (markup.Attribute("spellcheck") != null)
							markup.Attribute("spellcheck").Remove();
					}
					break;
				case "default":
					if (checkbox.IsChecked.GetValueOrDefault())
					{
						if (markup.Attribute("default") == null)
							markup.Add(new XAttribute("default", ""));
					}
					else
					{
						if (markup.Attribute("default") != null)
							markup.Attribute("default").Remove();
					}
					break;
				case "closed caption":
					if (checkbox.IsChecked.GetValueOrDefault())
					{
						if (markup.Attribute("showClosedCaption") == null)
							markup.Add(new XAttribute("showClosedCaption", "true"));
					}
					else
					{
						if (markup.Attribute("showClosedCaption") != null)
							markup.Attribute("showClosedCaption").Remove();
					}
					break;
				case "multiselect":
					if (checkbox.IsChecked.GetValueOrDefault())
					{
						if (markup.Attribute("multiselect") == null)
							markup.Add(new XAttribute("multiselect", "true"));
					}
					else
					{
						if (markup.Attribute("multiselect") != null)
							markup.Attribute("multiselect").Remove();
					}
					break;
				case "background":
					if (checkbox.IsChecked.GetValueOrDefault())
					{
						if (markup.Attribute("background") == null)
							markup.Add(new XAttribute("background", ""));
					}
					else
					{
						if (markup.Attribute("background") != null)
							markup.Attribute("background").Remove();
					}
					break;
				case "preview background":
					if (checkbox.IsChecked.GetValueOrDefault())
					{
						if (markup.Attribute("previewBackground") == null)
							markup.Add(new XAttribute("previewBackground", ""));
					}
					else
					{
						if (markup.Attribute("previewBackground") != null)
							markup.Attribute("previewBackground").Remove();
					}
					break;
				case "pattern":
					if (checkbox.IsChecked.GetValueOrDefault())
					{
						if (markup.Attribute("pattern") == null)
							markup.Add(new XAttribute("pattern", ""));
					}
					else
					{
						if (markup.Attribute("pattern") != null)
							markup.Attribute("pattern").Remove();
					}
					break;
				case "rich text":
					if (checkbox.IsChecked.GetValueOrDefault())
					{
						if (markup.Attribute("richText") == null)
						{
							markup.Add(new XAttribute("richText", ""));
						}
					}
					else
					{
						if (markup.Attribute("richText") != null)
							markup.Attribute("richText").Remove();
					}
					break;
			}

			// Setting the text raises TextChanged, so OnMarkupChanged parses it again and re-syncs
			// the visible checkboxes. For example, checking Preview width on <Graphic
			// propertyName="" caption="" /> yields the same element with previewWidth="100" added.
			ElementMarkup.Text = markup.ToString();
		}

		/// <summary>
		/// Checks the snippet on every edit. A parse failure turns the border red, shows the
		/// message and sets MarkupIsValid to false. A valid snippet restores the normal border and
		/// updates the checkboxes from its attributes.
		/// </summary>
		private void OnMarkupChanged(object sender, EventArgs e)
		{
			XElement markup;
			try
			{
				markup = XElement.Parse(ElementMarkup.Text);

				// BackgroundDark is looked up in the resources, and FindResource throws if no such
				// key can be reached.
				this.MarkupBorder.BorderBrush = this.FindResource("BackgroundDark") as SolidColorBrush;

				this.MarkupIsValid = true;
				this.txtMarkupError.Text = "";
			}
			catch (XmlException ex)
			{
				this.txtMarkupError.Text = "ERROR: " + ex.Message;
				this.MarkupIsValid = false;
				this.MarkupBorder.BorderBrush = Brushes.Firebrick;

				return;
			}

			CheckForAttributeChanges(markup);
		}

		/// <summary>
		/// Runs after each character typed in the layout text area and reacts to five triggers:
		/// '&gt;' closes the tag, '/' removes an auto-inserted closing tag, '&lt;' offers child
		/// elements, a quote offers attribute values, and a space offers attributes. Any exception
		/// is written to the console, so a parser error never interrupts typing.
		/// </summary>
		private void TextArea_TextEntered(object sender, TextCompositionEventArgs e)
		{
			var editor = this.LayoutTextEditor;

			try
			{
				switch (e.Text)
				{
					case ">":
						var caretOffset = editor.CaretOffset;
						// The caret is already past the typed '>', so caretOffset - 1 points at
						// that character.
						var elementAtCursor = XmlParser.GetElementAtCursor(editor.Text, caretOffset - 1);

						// No closing tag is added after a comment opener, after a closing tag, or
						// when no element name is found.
						if (!string.IsNullOrWhiteSpace(elementAtCursor) &&
							"!--" != elementAtCursor &&
							!XmlParser.IsClosingElement(editor.Text, caretOffset - 1, elementAtCursor))
						{
							var closingTag = "</" + elementAtCursor + ">";
							// The look-ahead window ends at most closingTag.Length + 50 characters
							// after the caret, so a matching closing tag already
							// present just after the caret is found and not inserted twice.
							// Math.Max keeps the length at zero or more near the end of the text.
							var isSlashAlreadyTyped = editor.Text.Substring(caretOffset, Math.Max(0, Math.Min(caretOffset + closingTag.Length + 50, editor.Text.Length) - caretOffset)).TrimStart().StartsWith(closingTag);
							if (!isSlashAlreadyTyped)
							{
								// Inserting at the caret moves the caret past the new text, so it
								// is set back to sit between the two tags. For example, typing '>'
								// after "<Row" gives "<Row>" then the caret then "</Row>".
								editor.TextArea.Document.Insert(caretOffset, closingTag);
								editor.CaretOffset = caretOffset;
							}
						}
						break;
					case "/":
						var _caretOffset = editor.CaretOffset;

						// Acts only when the character just after the caret is '>' and at least
						// three characters remain from the caret. This is the case in
						// "<Row/></Row>" when a slash has been typed just before the auto-closed
						// '>'.
						if (editor.Text.Length <= _caretOffset + 2 || editor.Text[_caretOffset] != '>')
							break;

						string elementAtCursorForClosing = XmlParser.GetElementAtCursor(editor.Text, _caretOffset - 1);
						// Without an element name there is no closing tag to look for.
						if (string.IsNullOrWhiteSpace(elementAtCursorForClosing))
							break;

						// remove remainder of autocompleted closing tag when the user types '/'
						var typedClosingTag = "</" + elementAtCursorForClosing + ">";
						// The scan starts past that '>' and skips whitespace. It removes the
						// closing tag only if the tag is the first non-blank text found, and the
						// loop bound keeps the Substring call inside the text.
						var typedClosingTagPos = _caretOffset + 1 /*for the currently typed '/' */;
						while (typedClosingTagPos < editor.Text.Length - typedClosingTag.Length + 1 /*the last / doesn't count */)
						{
							if (char.IsWhiteSpace(editor.Text[typedClosingTagPos]))
							{
								typedClosingTagPos++;
								continue;
							}

							if (editor.Text.Substring(typedClosingTagPos, typedClosingTag.Length) != typedClosingTag)
								break;

							editor.Document.Remove(typedClosingTagPos, typedClosingTag.Length);
							break;
						}
						break;
					case "<":
						// The parent path is computed only from the text before the caret, so
						// content after it does not change the suggestions.
						var parentElementPath = XmlParser.GetParentElementPath(editor.Text.Substring(0, editor.CaretOffset));
						var elementAutocomplete = ProvidePossibleElementsAutocomplete(parentElementPath);
						InvokeCompletionWindow(elementAutocomplete);
						break;

					case "\"":
					case "'":
						// Only a quote that XmlParser.IsAttributeValue places at an attribute
						// value goes on to value suggestions.
						if (!XmlParser.IsAttributeValue(editor.Text, editor.CaretOffset - 1))
							break;

						CheckForAttributeValue();
						break;
					case " ":
						// A space offers the attributes that the schema declares for the element
						// whose start tag surrounds the caret.
						var elementPathAtCursor = XmlParser.GetActiveElementStartPath(editor.Text, editor.CaretOffset);
						var autocomplete = ProvidePossibleAttributesAutocomplete(elementPathAtCursor);
						InvokeCompletionWindow(autocomplete);
						break;
				}
			}
			catch (Exception ex)
			{
				Console.WriteLine(ex.Message);
			}

			// Any typed text whose first character is not a letter, digit or punctuation, such as
			// a space or tab, is marked handled. '<' and '>' are Unicode math symbols rather than
			// punctuation, so they are marked handled as well.
			if (e.Text.Length > 0)
			{
				char lastChar = e.Text[0];
				if (!char.IsLetterOrDigit(lastChar) && !char.IsPunctuation(lastChar))
				{
					// Suppress characters like Space, Tab, Enter
					e.Handled = true;
				}
			}
		}

		/// <summary>
		/// Fills an AvalonEdit CompletionWindow with name and type pairs and shows it. With an
		/// empty list the window is built but never shown. The Closed handler only clears the local
		/// reference.
		/// </summary>
		private void InvokeCompletionWindow(List<Tuple<string, string>> elementAutocompleteList)
		{
			var completionWindow = new CompletionWindow(this.LayoutTextEditor.TextArea);
			var completionData = completionWindow.CompletionList.CompletionData;
			if (elementAutocompleteList.Any())
			{
				foreach (var option in elementAutocompleteList)
				{
					completionData.Add(new XmlCompletionData(option.Item1, option.Item2));
				}

				completionWindow.Show();

				completionWindow.Closed += delegate
				{
					completionWindow = null;
				};
			}
		}

		/// <summary>
		/// Works like the two-value overload, but each entry also carries the attribute's default.
		/// Finishing an insertion calls CheckForAttributeValue, so picking the category attribute
		/// can lead straight into a value list.
		/// </summary>
		private void InvokeCompletionWindow(List<Tuple<string, string, object>> elementAutocompleteList)
		{
			var completionWindow = new CompletionWindow(this.LayoutTextEditor.TextArea);
			var completionData = completionWindow.CompletionList.CompletionData;
			if (elementAutocompleteList.Any())
			{
				foreach (var option in elementAutocompleteList)
				{
					var data = new XmlCompletionData(option.Item1, option.Item2, option.Item3);
					data.CompletionFinished += delegate
					{
						CheckForAttributeValue();
					};
					completionData.Add(data);
				}

				completionWindow.Show();

				completionWindow.Closed += delegate
				{
					completionWindow = null;
				};
			}
		}

		/// <summary>
		/// Offers values for the attribute at the caret. For category it lists the
		/// StoryboardCategories names, and for name it lists the enumerations of the schema's
		/// metaType name attribute. Any other attribute gets no window.
		/// </summary>
		private void CheckForAttributeValue()
		{
			string elementAtCursor = XmlParser.GetAttributeAtCursor(LayoutTextEditor.Text, LayoutTextEditor.CaretOffset);
			IEnumerable<string> options = Enumerable.Empty<string>();

			if (elementAtCursor == "category")
			{
				options = Enum.GetNames(typeof(StoryboardCategories));
			}
			else if (elementAtCursor == "name")
			{
				// Pull from xsd schema
				options = GetMetaNameValuesFromSchema();
			}

			// Duplicates are dropped, for example when union member types in the schema share a
			// value. An empty result opens no window.
			var distinctOptions = options.Distinct().ToList();
			if (!distinctOptions.Any())
				return;

			var completionWindow = new CompletionWindow(this.LayoutTextEditor.TextArea);
			var completionData = completionWindow.CompletionList.CompletionData;
			foreach (var option in distinctOptions)
			{
				completionData.Add(new XmlCompletionData(option));
			}

			completionWindow.Show();

			completionWindow.Closed += delegate
			{
				completionWindow = null;
			};
		}

		/// <summary>
		/// Walks the compiled schema from the global complex type metaType to its name attribute
		/// use and then to that attribute's simple type. Any missing piece yields an empty list.
		/// GlobalTypes and AttributeUses are filled only after the set is compiled, which
		/// UpdateSchema does.
		/// </summary>
		private IEnumerable<string> GetMetaNameValuesFromSchema()
		{
			var metaType = _schemas.GlobalTypes[new XmlQualifiedName("metaType")] as XmlSchemaComplexType;
			if (metaType == null)
				return Enumerable.Empty<string>();

			var nameAttribute = metaType.AttributeUses[new XmlQualifiedName("name")] as XmlSchemaAttribute;
			if (nameAttribute == null || nameAttribute.AttributeSchemaType == null)
				return Enumerable.Empty<string>();

			var values = new List<string>();
			AddEnumerationValues(nameAttribute.AttributeSchemaType, values);
			return values;
		}

		/// <summary>
		/// Collects the enumeration facets of a restriction and recurses into the member types of a
		/// union. For example, a union of one type enumerating a and b and another enumerating b
		/// and c gives a, b, b, c, which CheckForAttributeValue reduces to a, b, c.
		/// </summary>
		private static void AddEnumerationValues(XmlSchemaSimpleType simpleType, IList<string> values)
		{
			var simpleTypeRestriction = simpleType.Content as XmlSchemaSimpleTypeRestriction;
			if (simpleTypeRestriction != null)
			{
				foreach (var item in simpleTypeRestriction.Facets.OfType<XmlSchemaEnumerationFacet>())
				{
					values.Add(item.Value);
				}
			}

			var simpleTypeUnion = simpleType.Content as XmlSchemaSimpleTypeUnion;
			if (simpleTypeUnion?.BaseMemberTypes != null)
			{
				foreach (var memberType in simpleTypeUnion.BaseMemberTypes)
				{
					AddEnumerationValues(memberType, values);
				}
			}
		}

		/// <summary>
		/// Returns the elements that may be added at the given path
		/// </summary>
		public List<Tuple<string, string>> ProvidePossibleElementsAutocomplete(XmlElementInformation path)
		{
			var toReturn = new List<Tuple<string, string>>();

			// An empty path means the caret is outside every element, so only the schema's root
			// element is offered.
			if (path.IsEmpty)
			{
				var element = this.XsdInformation.FirstOrDefault(x => x.IsRoot);
				if (element != null)
				{
					toReturn.Add(new Tuple<string, string>(element.Name, element.DataType));
				}
			}
			else
			{
				// Elements using xpath-like key
				// ReSharper disable once UseStringBuilderToAppend
				var xpath = new StringBuilder();
				// The key begins with a double slash: the path A then B becomes "//A/B". It is
				// compared with XPathLikeKey without regard to case.
				xpath.Append("/");

				foreach (XmlElementQualifiedName qualifiedName in path.Elements)
				{
					xpath.Append("/" + qualifiedName.Name);
				}

				var children = this.XsdInformation.FirstOrDefault(x => x.XPathLikeKey.ToLowerInvariant() == xpath.ToString().ToLowerInvariant());
				if (children != null)
				{
					foreach (var child in children.Elements)
					{
						toReturn.Add(new Tuple<string, string>(child.Name, child.DataType));
					}
				}
			}

			return toReturn;
		}

		/// <summary>
		/// Returns the name, type and default of each attribute declared for the element at the
		/// path. The root case and key matching follow the same rules as
		/// ProvidePossibleElementsAutocomplete.
		/// </summary>
		public List<Tuple<string, string, object>> ProvidePossibleAttributesAutocomplete(XmlElementInformation path)
		{
			var toReturn = new List<Tuple<string, string, object>>();

			if (path.IsEmpty)
			{
				var element = this.XsdInformation.FirstOrDefault(x => x.IsRoot);
				if (element != null)
				{
					foreach (var attribute in element.Attributes)
					{
						toReturn.Add(new Tuple<string, string, object>(attribute.Name, attribute.DataType, attribute.Default));
					}
				}
			}
			else
			{
				// Elements using xpath-like key
				// ReSharper disable once UseStringBuilderToAppend
				var xpath = new StringBuilder();
				xpath.Append("/");

				foreach (XmlElementQualifiedName qualifiedName in path.Elements)
				{
					xpath.Append("/" + qualifiedName.Name);
				}

				var children = this.XsdInformation.FirstOrDefault(x => x.XPathLikeKey.ToLowerInvariant() == xpath.ToString().ToLowerInvariant());
				if (children != null)
				{
					foreach (var attribute in children.Attributes)
					{
						toReturn.Add(new Tuple<string, string, object>(attribute.Name, attribute.DataType, attribute.Default));
					}
				}
			}

			return toReturn;
		}

		/// <summary>
		/// Produces the same name, type and default tuples as ProvidePossibleAttributesAutocomplete
		/// does for the same path.
		/// </summary>
		public List<Tuple<string, string, object>> ProvidePossibleAttributeValuesAutocomplete(XmlElementInformation path)
		{
			var toReturn = new List<Tuple<string, string, object>>();

			if (path.IsEmpty)
			{
				var element = this.XsdInformation.FirstOrDefault(x => x.IsRoot);
				if (element != null)
				{
					foreach (var attribute in element.Attributes)
					{
						toReturn.Add(new Tuple<string, string, object>(attribute.Name, attribute.DataType, attribute.Default));
					}
				}
			}
			else
			{
				// ReSharper disable once UseStringBuilderToAppend
				var xpath = new StringBuilder();
				xpath.Append("/");

				foreach (XmlElementQualifiedName qualifiedName in path.Elements)
				{
					xpath.Append("/" + qualifiedName.Name);
				}

				var children = this.XsdInformation.FirstOrDefault(x => x.XPathLikeKey.ToLowerInvariant() == xpath.ToString().ToLowerInvariant());
				if (children != null)
				{
					foreach (var attribute in children.Attributes)
					{
						toReturn.Add(new Tuple<string, string, object>(attribute.Name, attribute.DataType, attribute.Default));
					}
				}
			}

			return toReturn;
		}

		/// <summary>
		/// Restarts the delay on every text change, because turning the timer off and on begins a
		/// fresh 300 ms interval. For example, edits at 0, 100 and 200 ms give one tick near 500
		/// ms, not three.
		/// </summary>
		private void OnDocumentChanged(object sender, EventArgs e)
		{
			_textChangeDelayTimer.IsEnabled = false;
			_textChangeDelayTimer.IsEnabled = true;
		}

		private void OnTextChangeDelayTick(object source, EventArgs e)
		{
			// Stopping the timer first makes it fire once per burst of typing; as a
			// DispatcherTimer tick, the redraw runs on the UI thread.
			_textChangeDelayTimer.IsEnabled = false;

			this.HasChanges = true;

			this.EditorChanged?.Invoke(this, new EventArgs());

			this.Redraw();
		}
		#endregion Layout Generation

		#region Data File

		/// <summary>
		/// Runs the elementType check first. On a failure, a warning offers OK to save anyway or
		/// Cancel to stop, and Cancel leaves HasChanges set. The save request carries the text as
		/// it is, even when it failed the check.
		/// </summary>
		private void OnDocumentSave(object sender, RoutedEventArgs e)
		{
			try
			{
				CheckForErrors(this.LayoutTextEditor.Document.Text);
			}
			catch (Exception ex)
			{
				var result = MessageBox.Show(ex.Message, "Document Error", MessageBoxButton.OKCancel, MessageBoxImage.Warning);
				if (result == MessageBoxResult.Cancel)
					return;
			}

			LayoutContent contentToSave = new LayoutContent(this.LayoutTextEditor.Document.Text);

			this.EditorSaveRequest?.Invoke(this, new EditorSaveRequestEventArgs(contentToSave));

			this.HasChanges = false;
		}

		/// <summary>
		/// Throws when the text does not parse or when two top-level sequencer elements share an
		/// elementType value. Every error leaves as a plain Exception carrying the inner message,
		/// which OnDocumentSave shows.
		/// </summary>
		private void CheckForErrors(string docText)
		{
			try
			{
				var parsedDoc = XElement.Parse(docText);
				if (parsedDoc == null)
					throw new Exception("XML cannot be parsed.");

				// Make sure prompts sharing the same elementType don't exist
				var allSequencers = parsedDoc.Elements("TimeSequencer")
					.Concat(parsedDoc.Elements("AudioSequencer"))
					.Concat(parsedDoc.Elements("VideoSequencer"))
					.Concat(parsedDoc.Elements("Sequencer"));

				// Only direct children of the root are checked. Sequencers with no elementType
				// compare as null with each other, so two of them also count as sharing a value.
				foreach (var sequencer in allSequencers)
				{
					if (allSequencers.Where(el => el.Attribute("elementType")?.Value == sequencer.Attribute("elementType")?.Value)?.Count() > 1)
						throw new Exception("Multiple sequencers share the same elementType.  It is highly recommended that all sequencers have a unique elementType.  Select OK to proceed with the save (not recommended), or Cancel to continue editing.");
				}
			}
			catch (Exception ex)
			{
				throw new Exception(ex.Message);
			}
		}

		/// <summary>
		/// Appends one numbered child to a container snippet, numbered one more than the existing
		/// children of that kind. For example, a Sequencer with two SequencerItem children gets
		/// SequencerItem3 described as "Sequencer Item 3". List and RadioGroup children hold the
		/// text "Text n" instead of attributes; other elements are left unchanged.
		/// </summary>
		private void OnAddChildElement(object sender, RoutedEventArgs e)
		{
			var modifiedElement = ToXML(ElementMarkup.Text);
			if (modifiedElement != null)
			{
				int counter = 0;
				string name = modifiedElement.Name.ToString();
				switch (name.ToLower())
				{
					case "sequencer":
						counter = modifiedElement.Elements("SequencerItem").Count();
						modifiedElement.Add(new XElement("SequencerItem", new XAttribute("propertyName", "SequencerItem" + (counter + 1).ToString()), new XAttribute("description", "Sequencer Item " + (counter + 1).ToString())));
						// Elements().Last() is the item just added, because Add appends it at the
						// end.
						modifiedElement.Elements().Last().Add("Place items here");
						// Writing the text back raises OnMarkupChanged, which checks the snippet
						// again.
						this.ElementMarkup.Text = modifiedElement.ToString();
						break;
					case "selector":
						counter = modifiedElement.Elements("SelectorItem").Count();
						modifiedElement.Add(new XElement("SelectorItem", new XAttribute("propertyName", "SelectorItem" + (counter + 1).ToString()), new XAttribute("description", "Selector Item " + (counter + 1).ToString())));
						modifiedElement.Elements().Last().Add("Place items here");
						this.ElementMarkup.Text = modifiedElement.ToString();
						break;
					case "timesequencer":
						counter = modifiedElement.Elements("TimeSequencerItem").Count();
						modifiedElement.Add(new XElement("TimeSequencerItem", new XAttribute("propertyName", "TimeSequencerItem" + (counter + 1).ToString()), new XAttribute("description", "Time Sequencer Item " + (counter + 1).ToString())));
						modifiedElement.Elements().Last().Add("Place items here");
						this.ElementMarkup.Text = modifiedElement.ToString();
						break;
					case "audiosequencer":
						counter = modifiedElement.Elements("AudioSequencerItem").Count();
						modifiedElement.Add(new XElement("AudioSequencerItem", new XAttribute("propertyName", "AudioSequencerItem" + (counter + 1).ToString()), new XAttribute("description", "Audio Sequencer Item " + (counter + 1).ToString())));
						modifiedElement.Elements().Last().Add("Place items here");
						this.ElementMarkup.Text = modifiedElement.ToString();
						break;
					case "videosequencer":
						counter = modifiedElement.Elements("VideoSequencerItem").Count();
						modifiedElement.Add(new XElement("VideoSequencerItem", new XAttribute("propertyName", "Video Sequencer Item " + (counter + 1).ToString()), new XAttribute("description", "Video Sequencer Item " + (counter + 1).ToString())));
						modifiedElement.Elements().Last().Add("Place items here");
						this.ElementMarkup.Text = modifiedElement.ToString();
						break;
					case "list":
						// <ListItem>Text</ListItem>
						counter = modifiedElement.Elements("ListItem").Count();
						XElement listElem = new XElement("ListItem");
						listElem.Add("Text " + (counter + 1).ToString());

						modifiedElement.Add(listElem);
						this.ElementMarkup.Text = modifiedElement.ToString();
						break;
					case "radiogroup":
						// <RadioButton>Text</RadioButton>
						counter = modifiedElement.Elements("RadioButton").Count();
						XElement radioElem = new XElement("RadioButton");
						radioElem.Add("Text " + (counter + 1).ToString());

						modifiedElement.Add(radioElem);
						this.ElementMarkup.Text = modifiedElement.ToString();
						break;
				}
			}
		}
		#endregion Data folder

		#region Layout File

		private void OnPrettyPrintXmlClick(object sender, RoutedEventArgs e)
		{
			PrettyPrint();
		}

		/// <summary>
		/// Loads the layout schema
		/// </summary>
		private void UpdateSchema()
		{
			try
			{
				// A missing file returns quietly and keeps the current schema set and
				// XsdInformation.
				if (!File.Exists(Path.Combine(Directory.GetCurrentDirectory(), _layoutSchema)))
					return;

				this._schemas = new XmlSchemaSet();

				// Compile must run before GlobalTypes and AttributeUses can be read. If reading or
				// compiling throws, the message box below appears, _schemas may already hold the
				// new set and XsdInformation keeps its old value.
				this._schemas.Add("", XmlReader.Create(new StringReader(File.ReadAllText(Path.Combine(Directory.GetCurrentDirectory(), _layoutSchema)))));
				this._schemas.Compile();

				this.XsdInformation = XsdParser.AnalyseSchema(_schemas);
			}
			catch (Exception ex)
			{
				MessageBox.Show("Error parsing Layout.\n\nError: " + ex.Message, "Layout Schema Error", MessageBoxButton.OK, MessageBoxImage.Error);
			}
		}

		/// <summary>
		/// Completely pretty-prints the content of the editor
		/// </summary>
		private void PrettyPrint()
		{
			// Reformats the whole text, and PrettyXml returns it unchanged if it does not parse.
			// Once a layout is loaded, setting Text counts as an edit, so the timer starts and the
			// editor is marked changed when it fires.
			if (this.LayoutTextEditor.Text != null || this.LayoutTextEditor.Text != string.Empty)
				this.LayoutTextEditor.Text = PrettyXml(this.LayoutTextEditor.Text);
		}
		#endregion Layout File

		#region Markup Options

		/// <summary>
		/// Parses the snippet box text and returns null when it is not well-formed, which makes
		/// OnAddChildElement do nothing.
		/// </summary>
		private XElement ToXML(string elementText)
		{
			XElement markup;
			try
			{
				markup = XElement.Parse(ElementMarkup.Text);
			}
			catch (XmlException ex)
			{
				Console.WriteLine(ex.Message);

				return null;
			}

			return markup;
		}

		/// <summary>
		/// Indents the element tree and keeps each element's attributes on its own line. Omitting
		/// the declaration stops the writer from emitting one that names UTF-16, the encoding a
		/// StringBuilder target implies. Text that does not parse is returned unchanged.
		/// </summary>
		private string PrettyXml(string xml)
		{
			StringBuilder sb = new StringBuilder();

			XElement root;

			try
			{
				root = XElement.Parse(xml);
			}
			catch (Exception ex)
			{
				Console.WriteLine("Could not parse XML: " + ex.Message);
				return xml;
			}

			XmlWriterSettings settings = new XmlWriterSettings();
			settings.OmitXmlDeclaration = true;
			settings.Indent = true;
			settings.NewLineOnAttributes = false;

			using (XmlWriter writer = XmlWriter.Create(sb, settings))
			{
				root.Save(writer);
			}

			return sb.ToString();
		}

		/// <summary>
		/// Sets each visible option checkbox from the snippet's attributes without rewriting the
		/// markup. Most options are checked on presence alone, but Dimensions is checked only when
		/// showDimensions parses as true, so showDimensions="false" leaves it unchecked.
		/// </summary>
		private void CheckForAttributeChanges(XElement Markup)
		{
			foreach (UIElement element in this.ElementOptions.Children)
			{
				if (element is CheckBox && element.IsVisible)
				{
					CheckBox cb = element as CheckBox;

					switch (cb.Content.ToString().ToLower())
					{
						case "width":
							SetCheckBoxState(cb, Markup.Attribute("width") != null);
							break;
						case "max height":
							SetCheckBoxState(cb, Markup.Attribute("max-height") != null);
							break;
						case "height":
							SetCheckBoxState(cb, Markup.Attribute("height") != null);
							break;
						case "preview":
							SetCheckBoxState(cb, Markup.Attribute("showPreview") != null);
							break;
						case "preview width":
							SetCheckBoxState(cb, Markup.Attribute("previewWidth") != null);
							break;
						case "preview height":
							SetCheckBoxState(cb, Markup.Attribute("previewHeight") != null);
							break;
						case "dimensions":
							var val = false;
							SetCheckBoxState(cb, bool.TryParse(Markup.Attribute("showDimensions")?.Value, out val) && val);
							break;
						case "description":
							SetCheckBoxState(cb, Markup.Attribute("showDescription") != null);
							break;
						case "multiple line":
							SetCheckBoxState(cb, Markup.Attribute("multiline") != null);
							break;
						case "multiselect":
							SetCheckBoxState(cb, Markup.Attribute("multiselect") != null);
							break;
						case "is checked":
							SetCheckBoxState(cb, Markup.Attribute("isChecked") != null);
							break;
						case "spell check":
							SetCheckBoxState(cb, Markup.Attribute("spellcheck") != null);
							break;
						case "default":
							SetCheckBoxState(cb, Markup.Attribute("default") != null);
							break;
						case "closed caption":
							SetCheckBoxState(cb, Markup.Attribute("showClosedCaption") != null);
							break;
						case "background":
							SetCheckBoxState(cb, Markup.Attribute("background") != null);
							break;
						case "preview background":
							SetCheckBoxState(cb, Markup.Attribute("previewBackground") != null);
							break;
						case "pattern":
							SetCheckBoxState(cb, Markup.Attribute("pattern") != null);
							break;
						case "rich text":
							SetCheckBoxState(cb, Markup.Attribute("richText") != null);
							break;
					}
				}
			}
		}

		/// <summary>
		/// Unchecks every checkbox in the options panel, hidden ones included, without running
		/// OnOptionChanged.
		/// </summary>
		private void ResetMarkupOptions()
		{
			foreach (UIElement element in this.ElementOptions.Children)
			{
				if (element is CheckBox)
				{
					this.SetCheckBoxState(element as CheckBox, false);
				}
			}
		}

		/// <summary>
		/// Changes a checkbox without running OnOptionChanged. Only the handler for the event about
		/// to fire is detached and then reattached, so the markup is not rewritten in answer to a
		/// state set from the markup itself. A null box, as from a failed cast, is ignored.
		/// </summary>
		private void SetCheckBoxState(CheckBox cb, bool makeChecked)
		{
			if (cb == null)
				return;

			if (makeChecked)
			{
				cb.Checked -= this.OnOptionChanged;
				cb.IsChecked = true;
				cb.Checked += this.OnOptionChanged;
			}
			else
			{
				cb.Unchecked -= this.OnOptionChanged;
				cb.IsChecked = false;
				cb.Unchecked += this.OnOptionChanged;
			}
		}
		#endregion Markup Options

		#region Misc

		/// <summary>
		/// Loads a layout from a string
		/// </summary>
		/// <param name="strTemplate"></param>
		private void LoadLayoutFromString(string strTemplate)
		{
			if (_prettyPrint)
				strTemplate = PrettyXml(strTemplate);

			// The handlers are removed during the replace so that loading does not count as a user
			// edit and starts neither the redraw timer nor autocompletion; the explicit Redraw
			// below draws the new text instead.
			this.LayoutTextEditor.TextChanged -= this.OnDocumentChanged;
			this.LayoutTextEditor.TextArea.TextEntered -= this.TextArea_TextEntered;

			this.LayoutTextEditor.Document.Replace(0, this.LayoutTextEditor.Document.TextLength, strTemplate);

			// Clearing the undo stack stops Undo from bringing back the previous document.
			this.LayoutTextEditor.Document.UndoStack.ClearAll();

			this.LayoutTextEditor.TextChanged += this.OnDocumentChanged;
			this.LayoutTextEditor.TextArea.TextEntered += this.TextArea_TextEntered;

			Redraw();
		}

		private void LoadTemplateFromXML(XElement xmlTemplate)
		{
			// Unlike LoadLayoutFromString, this inserts the template at the start of the existing
			// text instead of replacing it, and keeps the undo history.
			string document = xmlTemplate.ToString();

			if (this._prettyPrint)
				document = this.PrettyXml(document);

			this.LayoutTextEditor.TextChanged -= this.OnDocumentChanged;
			this.LayoutTextEditor.TextArea.TextEntered -= this.TextArea_TextEntered;

			this.LayoutTextEditor.Document.Insert(0, document);

			this.LayoutTextEditor.TextChanged += this.OnDocumentChanged;
			this.LayoutTextEditor.TextArea.TextEntered += this.TextArea_TextEntered;

			Redraw();
		}
		#endregion Misc

		#endregion Methods
	}
}
