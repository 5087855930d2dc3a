/*
 * Backs a WPF editor for one paragraph element: a rich text box whose content is stored as an RTF
 * string on the element, plus a set of selectors that describe which data each placeholder token
 * in the paragraph draws from. The control is its own DataContext, so its properties read and
 * write the element and its PropertyQuery, and its setters raise PropertyChanged for the dependent
 * lists so that bound selectors query PropNames again. The tokens of the element's data items
 * appear as toggle buttons that behave as a single-choice group, and checking one makes its data
 * item current and re-notifies every selector. Some getters check the stored selection against the
 * current list and clear it when it no longer fits, so which notifications are raised decides
 * which stale values get dropped. Text moves from the model into the box on Loaded, and back to
 * the model on every edit or paste; pasted RTF is recoloured black first.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Text;
using System.Text.RegularExpressions;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Data;
using System.Windows.Documents;
using System.Windows.Input;
using System.Windows.Markup;
using System.Windows.Media;

namespace ReportGenerator.Editors
{
    /// <summary>
    /// Interaction logic for ParagraphEditor.xaml
    /// </summary>
    public partial class ParagraphEditor : UserControl, INotifyPropertyChanged, IDocumentElementEditor
    {
        /// <summary>
        /// Starts as a placeholder element with empty text so the field is never null; the
        /// constructor replaces it with the element being edited.
        /// </summary>
        private ParagraphElement _paragraphElement = new ParagraphElement("");

        public ParagraphEditor(ParagraphElement paragraphElement, string canvasColor = null)
        {
            // Must run before anything below, because the named parts (_rtb,
            // _richTextEditorToolbar, _dataItemsList) exist only after the XAML has been loaded.
            InitializeComponent();

            _paragraphElement = paragraphElement;

            // Assigns the element's own text back to it; the only effect is the AdditionalText
            // change notification.
            AdditionalText = _paragraphElement.Text;
            // Binds the XAML to this control's properties, so every public property below is a
            // binding source.
            this.DataContext = this;
            _richTextEditorToolbar.SetOptions(new RichTextBoxToolBar.RichTextOptions()
            {
                ShowFontSelector = true,
                ShowFontSizeSelector = true,
                ShowGridSelector = false,
                UsePoints = true
            });

            // A null or blank color leaves the box's background as the XAML sets it.
            ApplyEditorCanvasColor(canvasColor);

            // Builds the token buttons and checks the last one, which selects the current data
            // item through OnPropertyTokenButtonSelected.
            RefreshPropertyList();
        }

        /// <summary>
        /// Accepts a color string with or without a leading '#'; for example "FF336699" becomes
        /// "#FF336699" before WPF's ColorConverter parses it.
        /// </summary>
        private void ApplyEditorCanvasColor(string canvasColor)
        {
            if (_rtb == null || System.String.IsNullOrWhiteSpace(canvasColor))
            {
                return;
            }

            string normalized = canvasColor.Trim();
            if (!normalized.StartsWith("#"))
            {
                normalized = "#" + normalized;
            }

            try
            {
                // ConvertFromString throws on a string it cannot parse; the catch below swallows
                // that and leaves the background unchanged.
                object colorObj = ColorConverter.ConvertFromString(normalized);
                if (colorObj is Color)
                {
                    Color c = (Color)colorObj;
                    _rtb.Background = new SolidColorBrush(c);
                }
            }
            catch
            {
                // Ignore invalid canvas color values and keep the default editor color.
            }
        }

        /// <summary>
        /// The setter only swaps the reference and raises no notification, and the token buttons
        /// are not rebuilt.
        /// </summary>
        public ParagraphElement ParagraphElement
        {
            get => _paragraphElement;
            set => _paragraphElement = value;
        }

        /// <summary>
        /// Holds the paragraph's RTF markup, not plain text; it is written by UpdateTextProperty
        /// and read back into the box in RichTextBox_Loaded.
        /// </summary>
        public string AdditionalText
        {
            get => _paragraphElement.Text;
            set
            {
                _paragraphElement.Text = value;
                NotifyPropertyChanged("AdditionalText");
            }
        }

        /// <summary>
        /// Each of these list properties builds a new list from PropNames on every read; the bound
        /// controls pick up changes only when the matching name is passed to NotifyPropertyChanged.
        /// </summary>
        public List<string> StoryboardProperties => PropNames.GetStoryboardProperties(ParagraphElement, true);

        public List<string> CommonProperties => PropNames.GetCommonProperties(ParagraphElement, true);

        public List<string> CommonChildElementCollections => PropNames.GetCommonChildElementCollections(true);

        /// <summary>
        /// A null collection name in the query is passed on as an empty string, and the same
        /// applies to the child element name in the two lists below.
        /// </summary>
        public List<string> CommonChildElements => PropNames.GetChildElementNames(ParagraphElement, ParagraphElement.PropertyQuery.ChildElementCollectionName ?? string.Empty);

        public List<string> ChildElements => PropNames.GetChildren(ParagraphElement);

        public List<string> CanvasActions => PropNames.GetCanvasActions(ParagraphElement);

        public List<string> CommonChildElementProperties => PropNames.GetCommonChildElementPropertyNames(ParagraphElement, ParagraphElement.PropertyQuery.ChildElementCollectionName ?? string.Empty, ParagraphElement.PropertyQuery.ChildElementName ?? string.Empty);

        public List<string> CommonChildElementWhereProperties => PropNames.GetCommonChildElementWherePropertyNames(ParagraphElement, ParagraphElement.PropertyQuery.ChildElementCollectionName ?? string.Empty, ParagraphElement.PropertyQuery.ChildElementName ?? string.Empty);

        public List<string> ChildProperties => PropNames.GetChildPropertyNames(ParagraphElement);

        public List<string> ChildWhereProperties => PropNames.GetChildWherePropertyNames(ParagraphElement);

        public List<string> ActionProperties => PropNames.GetActionPropertyNames(ParagraphElement);

        public List<string> ActionWhereProperties => PropNames.GetActionWherePropertyNames(ParagraphElement);

        public List<string> ElementTypes => PropNames.GetElementTypes(ParagraphElement);

        /// <summary>
        /// Hides the property type choices for templates named "header" or "footer" in any letter
        /// case; a null template name makes both comparisons true, so the choices show.
        /// </summary>
        public bool ShowPropertyTypes
        {
            get
            {
                return ProjectVariables.CurrentTemplateName?.ToLower() != "header" && ProjectVariables.CurrentTemplateName?.ToLower() != "footer";
            }
        }

        public PropertyTypes PropertyType
        {
            // The getter both reads and, for header and footer templates, writes the model, so any
            // binding refresh can change the stored type to Lesson.
            get
            {
                if (ProjectVariables.CurrentTemplateName?.ToLower() == "header" || ProjectVariables.CurrentTemplateName?.ToLower() == "footer")
                {
                    // force lesson type in case user switches template from other to header or footer
                    ParagraphElement.PropertyType = PropertyTypes.Lesson;
                }
                // A CanvasText type is reported as None while the data type is not Text, and
                // CanvasGraphic as None while it is not Asset; the stored value stays as it is.
                // For example, stored CanvasGraphic with DataType Text reads as None.
                if (ParagraphElement.PropertyType == PropertyTypes.CanvasText)
                {
                    if (DataType != DataTypes.Text)
                    {
                        return PropertyTypes.None;
                    }
                }
                else if (ParagraphElement.PropertyType == PropertyTypes.CanvasGraphic)
                {
                    if (DataType != DataTypes.Asset)
                    {
                        return PropertyTypes.None;
                    }
                }

                return ParagraphElement.PropertyType;
            }
            set
            {
                // Notifies the lists that depend on the type, then UpdateLists clears or
                // re-validates the parts of the query that belong to other types.
                ParagraphElement.PropertyType = value;
                NotifyPropertyChanged("StoryboardProperties");
                NotifyPropertyChanged("CommonProperties");
                NotifyPropertyChanged("ChildProperties");
                UpdateLists(value);
            }
        }

        /// <summary>
        /// Reacts to a new property type: canvas text and graphic types drop the stored action
        /// type, the lesson, storyboard and common types reset the property name, and the child and
        /// action types re-raise the names whose getters check the stored values against the new
        /// lists.
        /// </summary>
        private void UpdateLists(PropertyTypes propertyType)
        {
            switch (propertyType)
            {
                case PropertyTypes.CanvasText:
                    {
                        // Runs even when no data item is current, unlike the reset in the lesson,
                        // storyboard and common branch below.
                        ParagraphElement.PropertyQuery.ActionType = null; // clear out old storage
                        break;
                    }

                case PropertyTypes.CanvasGraphic:
                    {
                        ParagraphElement.PropertyQuery.ActionType = null; // clear out old storage
                        break;
                    }

                case PropertyTypes.CanvasAction:
                    {
                        NotifyPropertyChanged("ChildElementProperty");
                        NotifyPropertyChanged("WhereProperty");
                        break;
                    }

                case PropertyTypes.Lesson:
                case PropertyTypes.Storyboard:
                case PropertyTypes.Common:
                    {
                        // Without a current data item the stored property name is left untouched.
                        if (ParagraphElement.CurrentParagraphData != null)
                        {
                            ParagraphElement.PropertyQuery.PropertyName = string.Empty;
                        }

                        break;
                    }

                case PropertyTypes.CommonChildren:
                    {
                        // Raising these names makes the bound getters run; ChildElementName and
                        // WhereProperty then clear stored values that are not in the new type's
                        // lists.
                        NotifyPropertyChanged("ChildElementName");           // clear out the childElementName for child association
                        NotifyPropertyChanged("ChildElementProperty");
                        NotifyPropertyChanged("WhereProperty");
                        break;
                    }

                case PropertyTypes.Specific:
                    {
                        NotifyPropertyChanged("ChildElementName");          // clear out the childElementName for child association
                        NotifyPropertyChanged("ChildElementProperty");
                        NotifyPropertyChanged("WhereProperty");
                        break;
                    }

                // Types with no entry above, such as None, change nothing.
                default:
                    return;
            }
        }

        /// <summary>
        /// The setter clears a property type that does not fit the new data type, then notifies
        /// every dependent list and PropertyType so that the PropertyType getter's coercion runs
        /// again.
        /// </summary>
        public DataTypes DataType
        {
            get => ParagraphElement.DataType;
            set
            {
                ParagraphElement.DataType = value;
                // Enum names are compared in lower case, so DataTypes.Text matches "text"; a Text
                // data type drops CanvasGraphic, Asset drops CanvasText, and Location drops
                // Lesson.
                if (value.ToString().ToLower() == "text")
                {
                    if (ParagraphElement.PropertyType.ToString().ToLower() == "canvasgraphic")
                    {
                        ParagraphElement.PropertyType = PropertyTypes.None;
                    }
                }
                else if (value.ToString().ToLower() == "asset")
                {
                    if (ParagraphElement.PropertyType.ToString().ToLower() == "canvastext")
                    {
                        ParagraphElement.PropertyType = PropertyTypes.None;
                    }
                }
                else if (value.ToString().ToLower() == "location")
                {
                    if (ParagraphElement.PropertyType.ToString().ToLower() == "lesson")
                    {
                        ParagraphElement.PropertyType = PropertyTypes.None;
                    }
                }

                NotifyPropertyChanged("StoryboardProperties");
                NotifyPropertyChanged("CommonProperties");
                NotifyPropertyChanged("CommonChildElementProperties");
                NotifyPropertyChanged("CommonChildElementWhereProperties");
                NotifyPropertyChanged("ChildProperties");
                NotifyPropertyChanged("ChildWhereProperties");
                NotifyPropertyChanged("ActionProperties");
                NotifyPropertyChanged("ActionWhereProperties");
                NotifyPropertyChanged("PropertyType");
            }
        }

        /// <summary>
        /// Reads return an empty string when there is no query or no name; writes are dropped while
        /// no data item is current.
        /// </summary>
        public string ChildElementCollectionName
        {
            get => ParagraphElement.PropertyQuery?.ChildElementCollectionName ?? "";
            set
            {
                if (ParagraphElement.CurrentParagraphData == null)
                {
                    return;
                }

                ParagraphElement.PropertyQuery.ChildElementCollectionName = value;

                // The child element names depend on the collection name, so that list is queried
                // again.
                NotifyPropertyChanged("CommonChildElements");
            }
        }

        public string ChildElementName
        {
            get
            {
                // The stored name is returned only if it appears in the list for the current type:
                // CommonChildElements for CommonChildren and ChildElements for Specific. Any other
                // type, or a name not in the list, gives an empty string.
                string value = ParagraphElement.PropertyQuery?.ChildElementName ?? string.Empty;

                if (string.IsNullOrEmpty(value))
                {
                    return string.Empty;
                }

                if (PropertyType == PropertyTypes.CommonChildren)
                {
                    List<string> childElementNames = CommonChildElements;
                    foreach (var item in childElementNames)
                    {
                        if (item == value)
                        {
                            return value;
                        }
                    }
                }
                else if (PropertyType == PropertyTypes.Specific)
                {
                    List<string> childElementNames = ChildElements;
                    foreach (var item in childElementNames)
                    {
                        if (item == value)
                        {
                            return value;
                        }
                    }
                }

                // Reading the property clears a stale name from the model, so a later save does
                // not keep a name the lists no longer offer.
                if (ParagraphElement.CurrentParagraphData != null)
                {
                    ParagraphElement.PropertyQuery.ChildElementName = string.Empty;
                }

                return string.Empty;
            }
            set
            {
                if (ParagraphElement.CurrentParagraphData == null)
                {
                    return;
                }

                // Changing the child element changes which properties and where-properties exist,
                // so the four dependent lists are refreshed.
                ParagraphElement.PropertyQuery.ChildElementName = value;

                NotifyPropertyChanged("CommonChildElementProperties");
                NotifyPropertyChanged("CommonChildElementWhereProperties");
                NotifyPropertyChanged("ChildProperties");
                NotifyPropertyChanged("ChildWhereProperties");
            }
        }

        public string ChildElementProperty
        {
            get
            {
                // Checks the stored property name against ActionProperties,
                // CommonChildElementProperties or ChildProperties, depending on the type; a name
                // that is not found reads as empty, but unlike ChildElementName the stored value
                // is left as it is.
                string value = ParagraphElement.PropertyQuery?.PropertyName ?? string.Empty;

                if (string.IsNullOrEmpty(value))
                {
                    return string.Empty;
                }

                if (PropertyType == PropertyTypes.CanvasAction)
                {
                    List<string> actionPropertyNames = ActionProperties;
                    foreach (var item in actionPropertyNames)
                    {
                        if (item == value)
                        {
                            return value;
                        }
                    }
                }
                else if (PropertyType == PropertyTypes.CommonChildren)
                {
                    List<string> childElementProperties = CommonChildElementProperties;
                    foreach (string item in childElementProperties)
                    {
                        if (item == value)
                        {
                            return value;
                        }
                    }
                }
                else if (PropertyType == PropertyTypes.Specific)
                {
                    List<string> childPropertyNames = ChildProperties;
                    foreach (string item in childPropertyNames)
                    {
                        if (item == value)
                        {
                            return value;
                        }
                    }
                }
                
                return string.Empty;
            }
            set
            {
                // Like the other guarded setters, the write is ignored until a data item is
                // current.
                if (ParagraphElement.CurrentParagraphData == null)
                {
                    return;
                }

                ParagraphElement.PropertyQuery.PropertyName = value;
                NotifyPropertyChanged("CommonChildElements");
            }
        }

        /// <summary>
        /// These three properties go straight to PropertyQuery without a null check and without the
        /// current data guard used by the setters above.
        /// </summary>
        public string CanvasElementName
        {
            get => ParagraphElement.PropertyQuery.CanvasElementName ?? string.Empty;
            set => ParagraphElement.PropertyQuery.CanvasElementName = value;
        }

        public bool StartsWith
        {
            get => ParagraphElement.PropertyQuery.StartsWith;
            set => ParagraphElement.PropertyQuery.StartsWith = value;
        }

        /// <summary>
        /// ChildElements depends on the element type, so it is refreshed after each change.
        /// </summary>
        public string ElementType
        {
            get => ParagraphElement.PropertyQuery.ElementType ?? string.Empty;
            set
            {
                ParagraphElement.PropertyQuery.ElementType = value;
                NotifyPropertyChanged("ChildElements");
            }
        }

        public string ActionType
        {
            get
            {
                // Returns an empty string when there is no query, so a bound selector shows no
                // choice instead of failing.
                return ParagraphElement.PropertyQuery?.ActionType ?? "";
            }
            set
            {
                if (ParagraphElement.CurrentParagraphData == null)
                {
                    return;
                }

                ParagraphElement.PropertyQuery.ActionType = value;

                // The action properties and action where-properties depend on the action type, so
                // both are queried again.
                NotifyPropertyChanged("ActionProperties");
                NotifyPropertyChanged("ActionWhereProperties");
            }
        }

        public string WhereProperty
        {
            get
            {
                // Uses the same check as ChildElementName: the stored where-property must appear
                // in the list for the current type (action, common child or specific), otherwise
                // it is cleared in the model when a data item is current, and the getter reads as
                // empty.
                string value = ParagraphElement.PropertyQuery?.WhereProperty ?? string.Empty;

                if (string.IsNullOrEmpty(value))
                {
                    return string.Empty;
                }

                if (PropertyType == PropertyTypes.CanvasAction)
                {
                    List<string> actionWherePropertyNames = ActionWhereProperties;
                    foreach (var item in actionWherePropertyNames)
                    {
                        if (item == value)
                        {
                            return value;
                        }
                    }
                }
                else if (PropertyType == PropertyTypes.CommonChildren)
                {
                    List<string> childElementWherePropertyNames = CommonChildElementWhereProperties;
                    foreach (string item in childElementWherePropertyNames)
                    {
                        if (item == value)
                        {
                            return value;
                        }
                    }
                }
                else if (PropertyType == PropertyTypes.Specific)
                {
                    List<string> childWherePropertyNames = ChildWhereProperties;
                    foreach (string item in childWherePropertyNames)
                    {
                        if (item == value)
                        {
                            return value;
                        }
                    }
                }

                if (ParagraphElement.CurrentParagraphData != null)
                {
                    ParagraphElement.PropertyQuery.WhereProperty = string.Empty;
                }
                
                return string.Empty;
            }
            set
            {
                if (ParagraphElement.CurrentParagraphData == null)
                {
                    return;
                }

                // The write goes to the current data item's query; only CommonChildElements is
                // re-announced.
                ParagraphElement.PropertyQuery.WhereProperty = value;
                NotifyPropertyChanged("CommonChildElements");
            }
        }

        #region INotifyPropertyChanged Members

        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Does nothing when no binding or other listener has subscribed.
        /// </summary>
        protected void NotifyPropertyChanged(string info)
        {
            if (PropertyChanged != null)
            {
                PropertyChanged(this, new PropertyChangedEventArgs(info));
            }
        }

        #endregion

        private void OnAddNewProperty(object sender, RoutedEventArgs e)
        {
            // The new item becomes a new token button when the list is rebuilt, and the last
            // button is checked, so the new item becomes current.
            _paragraphElement.AddProperty();
            RefreshPropertyList();
        }

        private void OnRemoveProperty(object sender, RoutedEventArgs e)
        {
            // After removal the rebuild checks the last remaining button, or leaves the panel
            // empty if no items are left.
            _paragraphElement.RemoveProperty(_paragraphElement.CurrentParagraphData);
            RefreshPropertyList();
        }

        /// <summary>
        /// Gives the token buttons single-choice behaviour: unchecking the others raises Unchecked
        /// rather than Checked, so this handler does not run again for them.
        /// </summary>
        private void OnPropertyTokenButtonSelected(object sender, RoutedEventArgs e)
        {
            foreach (var item in _dataItemsList.Children)
            {
                if (item != sender)
                {
                    (item as ToggleButton).IsChecked = false;
                }
            }

            // The button's content is bound to the data item's Token, so the lookup uses the token
            // text as it is now.
            string token = (sender as ToggleButton).Content.ToString();
            ParagraphData data = _paragraphElement.GetDataFromToken(token);
            if (data == null)
            {
                MessageBox.Show($"Cannot find information for {(sender as ToggleButton).Content.ToString()}", "Not Found", MessageBoxButton.OK, MessageBoxImage.Warning);
                return;
            }

            // Makes the chosen item current, then re-announces every selector so each getter reads
            // the new item's query and drops values that do not fit.
            _paragraphElement.CurrentParagraphData = data;
            NotifyPropertyChanged("ParagraphElement");
            UpdateRoutedProperties();
        }

        private void OnTokenKeyUp(object sender, System.Windows.Input.KeyEventArgs e)
        {
            // Re-announces the element after a token edit so bindings that go through
            // ParagraphElement read the changed token.
            NotifyPropertyChanged("ParagraphElement");
        }

        /// <summary>
        /// These key-up handlers copy the text box text straight into the query on every key
        /// release, without the current data guard or the list notifications of the matching
        /// properties.
        /// </summary>
        private void OnCollectionNameTextBoxPreviewKeyUp(object sender, KeyEventArgs e)
        {
            TextBox tb = sender as TextBox;
            if (_paragraphElement.PropertyQuery == null)
            {
                return;
            }
            else
            {
                _paragraphElement.PropertyQuery.ChildElementCollectionName = tb.Text;
            }
        }

        private void OnChildElementNameTextBoxPreviewKeyUp(object sender, KeyEventArgs e)
        {
            TextBox tb = sender as TextBox;
            if (_paragraphElement.PropertyQuery == null)
            {
                return;
            }
            else
            {
                _paragraphElement.PropertyQuery.ChildElementName = tb.Text;
            }
        }

        private void OnPropertyNameTextBoxPreviewKeyUp(object sender, KeyEventArgs e)
        {
            TextBox tb = sender as TextBox;
            if (_paragraphElement.PropertyQuery == null)
            {
                return;
            }
            else
            {
                _paragraphElement.PropertyQuery.PropertyName = tb.Text;
            }
        }

        private void OnWherePropertyPreviewKeyUp(object sender, KeyEventArgs e)
        {
            TextBox tb = sender as TextBox;
            if (_paragraphElement.PropertyQuery == null)
            {
                return;
            }
            else
            {
                _paragraphElement.PropertyQuery.WhereProperty = tb.Text;
            }
        }

        private void OnWhereValuePreviewKeyUp(object sender, KeyEventArgs e)
        {
            TextBox tb = sender as TextBox;
            if (_paragraphElement.PropertyQuery == null)
            {
                return;
            }
            else
            {
                _paragraphElement.PropertyQuery.WhereValue = tb.Text;
            }
        }

        /// <summary>
        /// Applies the project's default font and paragraph and list styles, then loads the stored
        /// RTF into the whole document.
        /// </summary>
        private void RichTextBox_Loaded(object sender, RoutedEventArgs e)
        {
            RichTextBox richTextBox = sender as RichTextBox;
            if (richTextBox == null)
            {
                return;
            }

            richTextBox.FontFamily = ProjectVariables.ProjectData.ReportSettings.DefaultFont.Family;
            richTextBox.FontSize = ProjectVariables.ProjectData.ReportSettings.DefaultFont.PixelSize;

            // Both styles are set through the indexer, which replaces an existing entry, so
            // Loaded can run more than once for the same editor instance.
            var style = new Style(typeof(Paragraph));
            style.Setters.Add(new Setter(Paragraph.MarginProperty, new Thickness(0, 5, 0, 5)));
            richTextBox.Resources[typeof(Paragraph)] = style;

            var listStyle = new Style(typeof(List));
            listStyle.Setters.Add(new Setter(TextElement.FontFamilyProperty, ProjectVariables.ProjectData.ReportSettings.DefaultFont.Family));
            richTextBox.Resources[typeof(List)] = listStyle;

            // With no stored text the box keeps its empty document.
            if (string.IsNullOrWhiteSpace(AdditionalText))
            {
                return;
            }

            try
            {
                // Detaching the handler first keeps the load from firing TextChanged and writing a
                // re-serialized copy back to AdditionalText; the finally block re-attaches it even
                // when loading fails.
                _rtb.TextChanged -= RichTextBox_TextChanged;
                using (MemoryStream ms = new MemoryStream(Encoding.UTF8.GetBytes(AdditionalText)))
                {
                    // Loading over the whole document replaces what the box holds, so a second
                    // Loaded does not add a second copy.
                    new TextRange(richTextBox.Document.ContentStart, richTextBox.Document.ContentEnd).Load(ms, DataFormats.Rtf);
                }
            }
            catch (Exception ex)
            {
                // A string that is not valid RTF ends up here; the user is warned and the box
                // keeps whatever it held.
                MessageBox.Show($"Error loading Text.\n\n{ex.Message}", "Text Loading Error", MessageBoxButton.OK, MessageBoxImage.Warning);
            }
            finally
            {
                _rtb.TextChanged += RichTextBox_TextChanged;
            }
        }

        /// <summary>
        /// Every edit serializes the whole document back to the model, so AdditionalText always
        /// holds the current content.
        /// </summary>
        private void RichTextBox_TextChanged(object sender, TextChangedEventArgs e)
        {
            RichTextBox rtb = sender as RichTextBox;
            if (rtb == null)
            {
                return;
            }

            UpdateTextProperty(rtb);

        }

        private void RichTextBox_Pasting(object sender, DataObjectPastingEventArgs e)
        {
            RichTextBox rtb = sender as RichTextBox;
            // Pastes without RTF data, such as plain text, take the normal paste path and are not
            // recoloured.
            if (rtb == null || !e.DataObject.GetDataPresent(DataFormats.Rtf))
            {
                return;
            }

            string rtf = e.DataObject.GetData(DataFormats.Rtf) as string;
            if (string.IsNullOrWhiteSpace(rtf))
            {
                return;
            }

            try
            {
                // Round-trips the RTF through a hidden editor that paints all text black, so
                // colors from the clipboard do not reach the paragraph.
                string sanitizedRtf = RemoveForegroundFormattingFromRtf(rtf);

                // Cancels the built-in paste only after the cleanup has succeeded; if the cleanup
                // throws, the default paste still runs with the original formatting.
                e.CancelCommand();

                using (MemoryStream ms = new MemoryStream(Encoding.UTF8.GetBytes(sanitizedRtf)))
                {
                    // Loading into the selection replaces the selected text, or inserts at the
                    // caret when nothing is selected.
                    rtb.Selection.Load(ms, DataFormats.Rtf);
                }

                // Called directly so the model holds the pasted content even without relying on
                // TextChanged.
                UpdateTextProperty(rtb);
            }
            catch
            {
                // Fall back to default paste behavior if RTF cleanup fails.
            }
        }

        /// <summary>
        /// Text replacements belong to the current data item; with none selected the click does
        /// nothing.
        /// </summary>
        private void OnAddTextReplacement(object sender, RoutedEventArgs e)
        {
            ParagraphData data = _paragraphElement?.CurrentParagraphData;
            if (data == null)
            {
                return;
            }

            data.TextReplacements.Add(new TextReplacement());
        }

        private void OnRemoveTextReplacement(object sender, RoutedEventArgs e)
        {
            ParagraphData data = _paragraphElement?.CurrentParagraphData;
            if (data == null)
            {
                return;
            }

            // Removes only the row selected in the grid; with no selection nothing changes.
            TextReplacement selectedItem = _replacementsGrid.SelectedItem as TextReplacement;
            if (selectedItem != null)
            {
                data.TextReplacements.Remove(selectedItem);
            }
        }

        /// <summary>
        /// Builds the text as it would be after the typed input replaces the selection, and blocks
        /// the input unless the result is "*" or a positive integer without a leading zero. For
        /// example, typing "0" into an empty box gives "0" and is blocked, while typing "0" after
        /// "1" gives "10" and is accepted.
        /// </summary>
        private void IndexValidationTextBox(object sender, TextCompositionEventArgs e)
        {
            TextBox tb = sender as TextBox;
            if (tb == null)
            {
                return;
            }

            string newText = tb.Text.Remove(tb.SelectionStart, tb.SelectionLength).Insert(tb.SelectionStart, e.Text);
            e.Handled = !System.Text.RegularExpressions.Regex.IsMatch(newText, @"^(\*|[1-9][0-9]*)$");
        }

        /// <summary>
        /// Names every selector so the view re-reads all of them after the current data item
        /// changes; the validating getters may clear stale values in the model while doing so.
        /// </summary>
        private void UpdateRoutedProperties()
        {
            NotifyPropertyChanged("ParagraphElement");
            NotifyPropertyChanged("PropertyType");
            NotifyPropertyChanged("DataType");
            NotifyPropertyChanged("ChildElementCollectionName");
            NotifyPropertyChanged("ChildElementName");
            NotifyPropertyChanged("ChildElementProperty");
            NotifyPropertyChanged("CanvasElementName");
            NotifyPropertyChanged("StartsWith");
            NotifyPropertyChanged("ElementType");
            NotifyPropertyChanged("ActionType");
            NotifyPropertyChanged("WhereProperty");
        }

        /// <summary>
        /// Rebuilds one toggle button per data item and returns early when there are none, which
        /// keeps the last-item index below from reaching -1.
        /// </summary>
        private void RefreshPropertyList()
        {
            _dataItemsList.Children.Clear();
            if (_paragraphElement.ParagraphDataCollection.Count == 0)
            {
                return;
            }

            foreach (var property in _paragraphElement.ParagraphDataCollection)
            {
                ToggleButton toggleButton = new ToggleButton();
                toggleButton.Content = property.Token; // the token represents the pattern placeholder
                toggleButton.Margin = new Thickness(0, 0, 10, 10);
                toggleButton.Height = 50;
                toggleButton.Checked += new RoutedEventHandler(OnPropertyTokenButtonSelected);

                // The Path set below replaces the "Content" path given here, so the button shows
                // the item's Token and follows later token changes one way.
                Binding binding = new Binding("Content");
                binding.Source = property;
                binding.Path = new PropertyPath("Token");
                binding.Mode = BindingMode.OneWay;
                toggleButton.SetBinding(ContentProperty, binding);

                _dataItemsList.Children.Add(toggleButton);
            }

            (_dataItemsList.Children[_dataItemsList.Children.Count - 1] as ToggleButton).IsChecked = true; // select last item as current
            return;
        }

        /// <summary>
        /// Counts offset symbols backwards from the end of the document; when the offset runs past
        /// the start, GetPositionAtOffset returns null and the end pointer is returned. An offset
        /// of 0 returns the end itself.
        /// </summary>
        public TextPointer GetTextPointerAtOffset(RichTextBox richTextBox, int offset)
        {
            // Get the end of the document
            TextPointer end = richTextBox.Document.ContentEnd;

            // Move backwards from the end to the desired offset
            return end.GetPositionAtOffset(-offset, LogicalDirection.Backward) ?? end;
        }

        private void UpdateTextProperty(RichTextBox rtb)
        {
            if (rtb == null)
            {
                 return;
            }

            // An empty box is stored as an empty string rather than as the RTF of an empty
            // paragraph.
            if (IsRichTextBoxEmpty(rtb))
            {
                AdditionalText = string.Empty;
                return;
            }

            try
            {
                using (MemoryStream ms = new MemoryStream())
                {
                    TextRange range = new TextRange(rtb.Document.ContentStart, rtb.Document.ContentEnd);
                    // Saves the whole document as RTF and decodes the bytes as UTF-8 into the
                    // string that RichTextBox_Loaded later loads with the same encoding.
                    range.Save(ms, DataFormats.Rtf);

                    string rtfString = Encoding.UTF8.GetString(ms.ToArray());
                    AdditionalText = rtfString;
                }
            }
            catch (Exception ex)
            {
                // A failed save clears the stored text rather than keeping the previous content.
                Console.WriteLine(ex.Message);
                AdditionalText = string.Empty;
            }
        }

        /// <summary>
        /// Treats the box as empty when it has no blocks, or when the first insertion position
        /// after the start and the last one before the end are the same position. A single empty
        /// paragraph has only one caret position, so both pointers meet there.
        /// </summary>
        private bool IsRichTextBoxEmpty(RichTextBox rtb)
        {
            // Check if the visible text is empty
            if (rtb.Document.Blocks.Count == 0)
                return true;

            TextPointer start = rtb.Document.ContentStart.GetNextInsertionPosition(LogicalDirection.Forward);
            TextPointer end = rtb.Document.ContentEnd.GetNextInsertionPosition(LogicalDirection.Backward);

            return start.CompareTo(end) == 0;
        }

        /// <summary>
        /// Uses a new RichTextBox that is never shown as a scratch document: it loads the RTF,
        /// recolours it, and saves it again as RTF.
        /// </summary>
        private static string RemoveForegroundFormattingFromRtf(string rtfText)
        {
            RichTextBox hiddenEditor = new RichTextBox();

            using (MemoryStream inStream = new MemoryStream(Encoding.UTF8.GetBytes(rtfText)))
            {
                TextRange range = new TextRange(hiddenEditor.Document.ContentStart, hiddenEditor.Document.ContentEnd);
                range.Load(inStream, DataFormats.Rtf);
            }

            RemoveForegroundFormatting(hiddenEditor.Document);

            using (MemoryStream outStream = new MemoryStream())
            {
                TextRange range = new TextRange(hiddenEditor.Document.ContentStart, hiddenEditor.Document.ContentEnd);
                range.Save(outStream, DataFormats.Rtf);
                return Encoding.UTF8.GetString(outStream.ToArray());
            }
        }

        /// <summary>
        /// Applies a black foreground to the whole range, which overrides any text colour carried
        /// in from the source.
        /// </summary>
        private static void RemoveForegroundFormatting(FlowDocument document)
        {
            if (document == null)
            {
                return;
            }

            TextRange range = new TextRange(document.ContentStart, document.ContentEnd);
            range.ApplyPropertyValue(TextElement.ForegroundProperty, Brushes.Black);
        }

    }
}
