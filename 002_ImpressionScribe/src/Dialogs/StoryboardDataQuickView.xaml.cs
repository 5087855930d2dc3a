using System;
using System.IO;
using System.Xml;
using System.Text;
using System.Windows;
using System.Windows.Input;
using System.Windows.Controls;

using System.Xml.Linq;
using System.Xml.XPath;

using Impression.Editors.DataEditors;
using Impression.Persistence;

using ICSharpCode.AvalonEdit.Search;

namespace ImpressionScribe.Dialogs
{
    /// <summary>
    /// Interaction logic for StoyboardDataQuickView.xaml
    /// </summary>
    public partial class StoyboardDataQuickView : Window
    {
        #region Delegates

        /// <summary>
        /// Storyboard data has changed during edit in the quick view.
        /// </summary>
        public event DataChangedEventHandler? DataChanged;

        #endregion

        #region Variables

        /// <summary>
        /// SBID of the storyboard shown; when the selected storyboard's SBID differs from this, the
        /// stashed attributes and the revert snapshot are dropped so they cannot leak onto another
        /// storyboard.
        /// </summary>
        string _currentSBID = StateData.Storyboard?.SBID ?? string.Empty;

        /// <summary>
        /// Snapshot taken the first time a storyboard is shown and kept until the selection moves
        /// to another SBID, so Revert returns to the content as first opened rather than the last
        /// update.
        /// </summary>
        XDocument? _revertDocument;
        XDocument? _sbDocument;

        /// <summary>
        /// Identity attributes removed from the editor text and re-added on update, so edits in the
        /// viewer cannot change them. Each holds the value from the most recent load.
        /// </summary>
        XAttribute? _sbidAtt;
        XAttribute? _identifierAtt;
        XAttribute? _titleAtt;
        XAttribute? _typeAtt;
        XAttribute? _shortidAtt;
        XAttribute? _classificationAtt;
        XAttribute? _categoryAtt;

        #endregion

        #region Constructor

        /// <summary>
        /// Class initializer.
        /// </summary>
        public StoyboardDataQuickView()
        {
            InitializeComponent();

    		StoryboardDataViewer.TextArea.DefaultInputHandler.NestedInputHandlers.Add(new SearchInputHandler(StoryboardDataViewer.TextArea));

            // Display the details
            SetStoryboardData();

            // Listen for changes to the currently selected lesson data
            StateData.StoryboardChanged += OnStoryboardDataChanged;
        }

        #endregion

        #region Event Handlers

        /// <summary>
        /// Handle update to Storyboard data to refresh any displayed
        /// content to show new Storyboard details.
        /// </summary>
        private void OnStoryboardDataChanged(object? sender, EventArgs e)
        {
            // Without both a lesson and a storyboard there is nothing to show, so the window
            // closes instead of keeping stale XML.
            if (StateData.Lesson == null || StateData.Storyboard == null)
            {
                Close();

                return;
            }

            // Only a different SBID resets state; a change to the same storyboard keeps the revert
            // snapshot from when it was first shown.
            if (_currentSBID != StateData.Storyboard.SBID)
            {
                _currentSBID = StateData.Storyboard.SBID;

                _sbidAtt = null;
                _identifierAtt = null;
                _titleAtt = null;
                _typeAtt = null;
                _shortidAtt = null;
                _classificationAtt = null;
                _categoryAtt = null;

                // Clearing this makes the next SetStoryboardData take a fresh revert snapshot for
                // the newly selected storyboard.
                _revertDocument = null;
            }

            // Display the details
            SetStoryboardData();
        }

        /// <summary>
        /// Handle refresh button click.
        /// </summary>
        private void OnRefreshClicked(object? sender, EventArgs e)
        {
            // Update the details
            SetStoryboardData();
        }

        /// <summary>
        /// Handle revert button click.
        /// </summary>
        private void OnRevertClicked(object sender, RoutedEventArgs e)
        {
            if (StateData.Lesson == null) return;

            // Ensure a Storyboard is selected
            if (StateData.Storyboard == null) return;

            try
            {
                // Rebuilds the storyboard from the first snapshot. If no snapshot exists, the
                // null-forgiving dereference throws and the message box below reports it.
                StateData.Storyboard = Storyboard.FromXml(_revertDocument!.XPathSelectElement("/storyboard")!.ToString());
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, "Storyboard Revert Error", MessageBoxButton.OK, MessageBoxImage.Error);
            }

            // Update the displayed storyboard data
            SetStoryboardData();
        }

        /// <summary>
        /// Handle storyboard update button click.
        /// </summary>
        private void OnUpdateStoryboard(object? sender, RoutedEventArgs e)
        {
            if (StateData.Lesson == null) return;

            //Ensure a Storyboard is selected
            if (StateData.Storyboard == null) return;

            // Ensure we have content to process
            if (string.IsNullOrEmpty(StoryboardDataViewer.Text)) return;

            // _sbDocument is only set after a successful load, so this blocks updates when nothing
            // was ever displayed.
            if (_sbDocument == null) return;

            try
            {
                // The editor text has no identity attributes, so the hidden ones are added back
                // before it is parsed into a Storyboard.
                var sbDoc = XDocument.Parse(StoryboardDataViewer.Text);

                // Throws if the root element is not <storyboard>; the catch below reports it and
                // nothing is applied.
                var sbEl = sbDoc.Element("storyboard")!;
                // XElement.Add with an attribute of a name already present throws, so an identity
                // attribute typed back into the editor makes the update fail with an error.
                if (_sbidAtt != null) sbEl.Add(_sbidAtt);
                if (_identifierAtt != null) sbEl.Add(_identifierAtt);
                if (_titleAtt != null) sbEl.Add(_titleAtt);
                if (_typeAtt != null) sbEl.Add(_typeAtt);
                if (_shortidAtt != null) sbEl.Add(_shortidAtt);
                if (_classificationAtt != null) sbEl.Add(_classificationAtt);
                if (_categoryAtt != null) sbEl.Add(_categoryAtt);

                // Keep a copy of the current Storyboard for possible Undo quickview
                var oldStoryboard = (Storyboard)StateData.Storyboard.Clone();

                // Parse the xml into a new Storyboard object to ensure valid
                var newStoryboard = Storyboard.FromXml(sbDoc.ToString());

                // Only update a Storyboard that belongs to the active lesson
                if (StateData.Lesson.Storyboards.Contains(newStoryboard.SBID))
                {
                    // Runs only when the lesson already holds a storyboard with this SBID; an SBID
                    // not in the lesson is ignored without any message.
                    StateData.Lesson.Storyboards.Add(newStoryboard);

                    // Update the active Storyboard from the updated lesson Storyboard collection
                    StateData.Storyboard = newStoryboard;

                    // Refresh UI
                    DataChanged?.Invoke(this, new DataChangedEventArgs("Storyboard", (Storyboard)newStoryboard.Clone(), oldStoryboard, Impression.Components.DataChangeTypes.ModifyElement, null));
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, "Storyboard Update Error", MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }

        /// <summary>
        /// Handle preview key down events.
        /// </summary>
        private void OnWindowPreviewKeyDown(object? sender, KeyEventArgs e)
        {
            // Ctrl-S
            if (e.Key != Key.S)
                return;
            // Control must be held, but other modifiers may be held with it, so Ctrl+Shift+S also
            // triggers an update.
            if ((Keyboard.Modifiers & ModifierKeys.Control) != ModifierKeys.Control)
                return;

            // Fake a button click event
            OnUpdateStoryboard(sender, new RoutedEventArgs());

            // Marks the key handled so Ctrl+S is not also passed to the text editor.
            e.Handled = true;
        }

        #endregion

        #region Control Functions

        /// <summary>
        /// Populate controls with data from current
        /// active Storyboard - this does not trigger a
        /// UI/DataModle refresh.
        /// </summary>
        private void SetStoryboardData()
        {
            // Make sure manipulation of UI objects happens on UI thread
            this.Dispatcher.Invoke(() =>
            {
                // The text is left as is when no storyboard is selected.
                if (StateData.Storyboard != null)
                {
                    var xml = StateData.Storyboard.ToXmlString(false);

                    try
                    {
                        // Display the information
                        _sbDocument = XDocument.Parse(xml);

                        // Create a doc for reverts - one time only
                        if (_revertDocument == null)
                            _revertDocument = XDocument.Parse(xml);

                        // Attributes are removed from _sbDocument, not the revert snapshot, so the
                        // snapshot keeps the full identity for Revert.
                        var sbEl = _sbDocument.Element("storyboard")!;

                        // A stashed value is only replaced when the attribute is present. If a
                        // storyboard lacks it, the value from an earlier load of the same SBID
                        // stays and will be added on update.
                        var sbidAtt = sbEl.Attribute("sbid");
                        if (sbidAtt != null)
                        {
                            // The XAttribute copy constructor makes a detached copy, which stays
                            // valid after the original is removed.
                            _sbidAtt = new XAttribute(sbidAtt);
                            sbidAtt.Remove();
                        }

                        var identifierAtt = sbEl.Attribute("identifier");
                        if (identifierAtt != null)
                        {
                            _identifierAtt = new XAttribute(identifierAtt);
                            identifierAtt.Remove();
                        }

                        var titleAtt = sbEl.Attribute("title");
                        if (titleAtt != null)
                        {
                            _titleAtt = new XAttribute(titleAtt);
                            titleAtt.Remove();
                        }

                        var typeAtt = sbEl.Attribute("type");
                        if (typeAtt != null)
                        {
                            _typeAtt = new XAttribute(typeAtt);
                            typeAtt.Remove();
                        }

                        var shortidAtt = sbEl.Attribute("shortid");
                        if (shortidAtt != null)
                        {
                            _shortidAtt = new XAttribute(shortidAtt);
                            shortidAtt.Remove();
                        }

                        var classificationAtt = sbEl.Attribute("classification");
                        if (classificationAtt != null)
                        {
                            _classificationAtt = new XAttribute(classificationAtt);
                            classificationAtt.Remove();
                        }

                        var categoryAtt = sbEl.Attribute("category");
                        if (categoryAtt != null)
                        {
                            _categoryAtt = new XAttribute(categoryAtt);
                            categoryAtt.Remove();
                        }

                        // Only the storyboard element is shown, pretty-printed, with no XML
                        // declaration.
                        StoryboardDataViewer.Text = PrettyXml(sbEl.ToString());
                    }
                    catch (Exception ex)
                    {
                        MessageBox.Show(ex.Message, "Storyboard Load Error", MessageBoxButton.OK, MessageBoxImage.Error);
                    }
                }
            });
        }

        /// <summary>
        /// Beautify xml content for display.
        /// </summary>
        /// <param name="xml">String containing xml content.</param>
        /// <returns>Beautified xml string.</returns>
        private string PrettyXml(string xml)
        {
            // The input is parsed again so XmlWriter can re-indent it; elements stay on their own
            // lines and attributes on one line.
            StringBuilder sb = new StringBuilder();
            XElement root = XElement.Parse(xml);

            XmlWriterSettings settings = new XmlWriterSettings { OmitXmlDeclaration = true, Indent = true, NewLineOnAttributes = false };
            using (XmlWriter xmlWriter = XmlWriter.Create(sb, settings))
            {
                root.Save(xmlWriter);
            }

            return sb.ToString();
        }

        #endregion

        #region Overrides

        /// <summary>
        /// Window is closing - make sure we unhook our event handlers.
        /// </summary>
        private void OnWindowClosed(object sender, EventArgs e)
        {
            // StateData lives longer than this window, so the handler must be removed or a closed
            // window would keep receiving storyboard changes.
            StateData.StoryboardChanged -= OnStoryboardDataChanged;
        }

        #endregion
    }
}
