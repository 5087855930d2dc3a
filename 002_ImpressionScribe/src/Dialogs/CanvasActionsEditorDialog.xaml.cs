using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Data;
using System.Windows.Media;
using Impression.Persistence;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Xml.Linq;


namespace ImpressionScribe.Dialogs
{
    /// <summary>
    /// Interaction logic for CanvasActionsEditorDialog.xaml
    /// </summary>
    public partial class CanvasActionsEditorDialog : Window, INotifyPropertyChanged
    {
        /// <summary>
        /// A whole lotta private data.
        /// </summary>
        #region private data

        private bool _hasChanges = false; // Indicates that changes have been made to the Configuration.
        private bool _hasSessionChanges = false; // Indicates if changes have been made for the current instance of this dialog.

        // An array containing all our Actions.
        private ObservableCollection<Action> _actions = new ObservableCollection<Action>();

        // Persistence Properties
        private PersistedPropertiesCollection _projectProps = new PersistedPropertiesCollection("properties");
        private PersistedPropertiesCollection _canvasProps = new PersistedPropertiesCollection("canvas");
        
        // Private data storage to manipulate it before the user saves it.
        private CanvasElementTypes _selectedCanvasElementTypes =
            CanvasElementTypes.Rectangle |
            CanvasElementTypes.Ellipse |
            CanvasElementTypes.Text;

        #endregion

        /// <summary>
        /// The constructor.
        /// </summary>
        #region constructor

        public CanvasActionsEditorDialog()
        {
            InitializeComponent();
            DataContext = this;
            WindowStartupLocation = WindowStartupLocation.CenterOwner;
            Owner = Application.Current.MainWindow;
            
            // Subscribe to the CanvasEditor event
            CanvasLayoutEditor.EditorChanged += OnCanvasEditorChanged;
            CanvasLayoutEditor.Redraw();
            
            // Clone the project properties from the studentblock
            _projectProps = ProjectProperties.GetCollection().Clone() as PersistedPropertiesCollection; 

            // Pick out the "CANVAS" PPC and clone it
            _canvasProps = _projectProps.GetPPC("canvas");

            // Set the default active layout elements
            int cet = 1271385083;

            CanvasLayoutEditor.ActiveLayoutElements = cet;

            // If "CANVAS" doesn't exit, create it.
            // FYI: "CANVAS" wouldn't exist if it was a new study or a really old one in dev.
            if (_canvasProps == null)
            {
                // The ProjectProperties don't include "CANVAS"
                _projectProps.SetPPC("canvas", new PersistedPropertiesCollection("canvas"), EncodingTypes.Raw);
                _canvasProps = _projectProps.GetPPC("canvas", new PersistedPropertiesCollection("canvas"));
            }
            else // "CANVAS" does exit, do this instead.
            {
                PopulateActionsList();
            }            
        }

        #endregion

        /// <summary>
        /// Properties for UI elements
        /// </summary>
        #region properties

        // Canvas Properties Tab
        
        // Background Properties
        

        public Color BackgroundColor
        {
            get
            {
                // Alpha is dropped on read and forced to 255 on write, so the background is always
                // stored opaque even though the default is transparent.
                System.Drawing.Color drawingColor = _canvasProps.GetColor("CanvasBackgroundColor", new ColorData(System.Drawing.Color.Transparent)).Color;
                return System.Windows.Media.Color.FromRgb(drawingColor.R, drawingColor.G, drawingColor.B);
            }
            set
            {
                // Writes the colour with full alpha whatever alpha the picker supplied, matching
                // the RGB-only getter.
                System.Drawing.Color drawingColor = System.Drawing.Color.FromArgb(255, value.R, value.G, value.B); // We're in RGB only
                SetProperty("CanvasBackgroundColor", drawingColor);
            }
        }        

        public bool BackgroundGraphicAutoFill
        {
            get
            {
                return _canvasProps.GetBoolean("BackgroundGraphicAutoFill", true);
            }
            set
            {
                // Only one of these can be true, so when this is set, we need to clear the other
                if (value == false)
                {
                    _canvasProps.Remove("BackgroundGraphicUniform");
                    NotifyPropertyChanged("BackgroundGraphicUniform");
                }
                SetProperty("BackgroundGraphicAutoFill", value);
            }
        }

        public bool BackgroundGraphicUniform
        {
            get
            {
                // Defaults to true when the key is absent, which is the state produced when
                // AutoFill is cleared.
                return _canvasProps.GetBoolean("BackgroundGraphicUniform", true);
            }
            set
            {
                SetProperty("BackgroundGraphicUniform", value);
                NotifyPropertyChanged("BackgroundGraphicUniform");
            }
        }
        
        // Canvas Dimension Properties

        public int CanvasWidth
        {
            get
            {
                return _canvasProps.GetInt("CanvasWidth", ImpressionCanvas.CanvasDefaults.BackgroundWidth);
            }
            set
            {
                SetProperty("CanvasWidth", value);
            }
        }

        public int CanvasHeight
        {
            get
            {
                return _canvasProps.GetInt("CanvasHeight", ImpressionCanvas.CanvasDefaults.BackgroundHeight);
            }
            set
            {
                SetProperty("CanvasHeight", value);
            }
        }

        // Shape Properties
        public Color ShapeStrokeColor
        {
            get
            {
                System.Drawing.Color drawingColor = _canvasProps.GetColor("ShapeStrokeColor", new ColorData(ImpressionCanvas.CanvasDefaults.ShapeStrokeColor)).Color;
                return System.Windows.Media.Color.FromArgb(drawingColor.A, drawingColor.R, drawingColor.G, drawingColor.B);
            }
            set
            {
                System.Drawing.Color drawingColor = System.Drawing.Color.FromArgb(value.A, value.R, value.G, value.B);
                SetProperty("ShapeStrokeColor", drawingColor);
            }
        }

        public int ShapeStrokeWidth
        {
            get
            {
                return _canvasProps.GetInt("ShapeStrokeWidth", ImpressionCanvas.CanvasDefaults.ShapeStroke);
            }
            set
            {
                SetProperty("ShapeStrokeWidth", value);
            }
        }

        public Color ShapeFillColor
        {
            get
            {
                System.Drawing.Color drawingColor = _canvasProps.GetColor("ShapeFillColor", new ColorData(ImpressionCanvas.CanvasDefaults.ShapeFillColor)).Color;
                return System.Windows.Media.Color.FromArgb(drawingColor.A, drawingColor.R, drawingColor.G, drawingColor.B);
            }
            set
            {
                System.Drawing.Color drawingColor = System.Drawing.Color.FromArgb(value.A, value.R, value.G, value.B);
                SetProperty("ShapeFillColor", drawingColor);
            }
        }

        // Line Properties
        public Color LineColor
        {
            get
            {
                System.Drawing.Color drawingColor = _canvasProps.GetColor("LineColor", new ColorData(ImpressionCanvas.CanvasDefaults.LineColor)).Color;
                return System.Windows.Media.Color.FromArgb(drawingColor.A, drawingColor.R, drawingColor.G, drawingColor.B);
            }
            set
            {
                System.Drawing.Color drawingColor = System.Drawing.Color.FromArgb(value.A, value.R, value.G, value.B);
                SetProperty("LineColor", drawingColor);
            }
        }
        
        // Action properties

        public Color SelectedActionColor
        {
            get
            {
                if (SelectedAction == null)
                {
                    return System.Windows.Media.Color.FromArgb(ImpressionCanvas.CanvasDefaults.ActiveColor.A, ImpressionCanvas.CanvasDefaults.ActiveColor.R, ImpressionCanvas.CanvasDefaults.ActiveColor.G, ImpressionCanvas.CanvasDefaults.ActiveColor.B);
                }

                // Each action's settings live under "Actions" then the action's name; the fallback
                // collections are used only for reading and are not stored.
                System.Drawing.Color drawingColor = _canvasProps.GetPPC("Actions", new PersistedPropertiesCollection("Actions")).GetPPC(SelectedAction.Name, new PersistedPropertiesCollection("properties")).GetColor("ActionStrokeColor", new ColorData(ImpressionCanvas.CanvasDefaults.ActiveColor)).Color;
                return Color.FromArgb(drawingColor.A, drawingColor.R, drawingColor.G, drawingColor.B);
            }
            set
            {
                if (SelectedAction == null)
                    return;

                // The fallback collection passed here is not attached to "Actions", so when the
                // action's entry is missing the colour is written to a detached collection and
                // lost.
                PersistedPropertiesCollection selectedPPC = _canvasProps.GetPPC("Actions", new PersistedPropertiesCollection("Actions")).GetPPC(SelectedAction.Name, new PersistedPropertiesCollection("properties"));
                System.Drawing.Color drawingColor = System.Drawing.Color.FromArgb(value.A, value.R, value.G, value.B);

                selectedPPC.SetColor("ActionStrokeColor", new ColorData(drawingColor), EncodingTypes.Raw);
                HasChanges = true;
                NotifyPropertyChanged("SelectedActionColor");
            }
        }

        public bool ShowGraphicDescription
        {
            get
            {
                return _canvasProps.GetBoolean("ShowGraphicDescription", false);
            }
            set
            {
                SetProperty("ShowGraphicDescription", value);
            }
        }

        public bool ShowGraphicNotes
        {
            get
            {
                return _canvasProps.GetBoolean("ShowGraphicNotes", false);
            }
            set
            {
                SetProperty("ShowGraphicNotes", value);
            }
        }

        public int LineWidth
        {
            get
            {
                return _canvasProps.GetInt("LineWidth", ImpressionCanvas.CanvasDefaults.LineStroke);
            }
            set
            {
                SetProperty("LineWidth", value);
            }
        }

        public FontData Font
        {
            get
            {
                return _canvasProps.GetFont("DefaultFont", ImpressionCanvas.CanvasDefaults.FontStyle);
            }
            set
            {
                SetProperty("DefaultFont", value);
            }
        }

        public CanvasElementTypes SelectedCanvasElementTypes
        {
            get
            {
                return _selectedCanvasElementTypes;
            }
            set
            {
                _selectedCanvasElementTypes = value;
                // Writes the flags into the selected action's settings as well as the field, and
                // marks the dialog changed.
                UpdateSelectedCanvasElementTypes();
                
                // Notify user of the changes
                NotifyPropertyChanged("SelectedCanvasElementTypes");
            }
        }

        // Local Data
        public PersistedPropertiesCollection CanvasProperties
        {
            get
            {
                return _canvasProps;
            }
            set
            {
                _canvasProps = value;
            }
        }

        public bool HasChanges
        {
            get
            {
                return _hasChanges;
            }
            set
            {
                _hasChanges = value;
                // Any set, including a reset to false after saving, marks the session as changed
                // so closing offers the export prompt.
                _hasSessionChanges = true;
                NotifyPropertyChanged("HasChanges");
            }
        }
        public ObservableCollection<Action> Actions 
        {
            get
            {
                return _actions;
            }
            set
            {
                _actions = value;
                NotifyPropertyChanged("Actions");
            }
        }
        
        // Currently selected Actions
        public Action SelectedAction
        {
            get
            {
                // Reads the combo box directly, so it is null whenever nothing is selected,
                // including right after a delete.
                return cbActionsList.SelectedItem as Action;
            }
        }

        #endregion

        /// <summary>
        /// Any local events.
        /// </summary>
        #region events

        // Notification of changed properties (from INotifyChange)
        public event PropertyChangedEventHandler PropertyChanged;
        protected void NotifyPropertyChanged(String info)
        {
            if (PropertyChanged != null)
                PropertyChanged(this, new PropertyChangedEventArgs(info));
        }

        #endregion

        /// <summary>
        /// Handle UI Events
        /// </summary>
        #region UI event handling

        // Handles the selection of an Action from the cbActionsList
        private void OnActionSelected(object sender, SelectionChangedEventArgs e)
        {
            // Did the user not save their data on the current action?
            if ((e.RemovedItems.Count > 0) && (CanvasLayoutEditor.HasChanges) &&
                (MessageBox.Show("There are unsaved changes for the current Action. If you choose to continue, your changes will be lost.\n\nWould you like to proceed without saving?", "Unsaved Actions", MessageBoxButton.YesNo, MessageBoxImage.Exclamation) == MessageBoxResult.No))
            {
                // Re-select the most recent element
                cbActionsList.SelectionChanged -= OnActionSelected;
                // The handler is detached while the previous item is restored so that restoring it
                // does not run this handler again and repeat the prompt.
                cbActionsList.SelectedItem = e.RemovedItems[0];
                cbActionsList.SelectionChanged += OnActionSelected;

                // Exit out of the method
                return;
            }
            
            // Populate the Action editor with the selection
            ComboBox cb = sender as ComboBox;
            Action a = cb.SelectedItem as Action;

            // If an Action doesn't exist, i.e. the new item button was pressed, then exit.
            if (a == null)
            {
                // Forces an empty selection when the selected item is not an Action.
                cb.SelectedIndex = -1;
                return;
            }

            PersistedPropertiesCollection ppc = _canvasProps.GetPPC("Actions", new PersistedPropertiesCollection("Actions")).GetPPC(a.Name, new PersistedPropertiesCollection("properties"));

            // Update the Layout Area.
            NotifyPropertyChanged("SelectedActionColor");

            // Update the Element Selection
            _selectedCanvasElementTypes = (CanvasElementTypes)ppc.GetInt("CanvasElements", 0);        
            NotifyPropertyChanged("SelectedCanvasElementTypes");

            // Get the layout for this item
            CanvasLayoutEditor.Reset();
            // The layout is read from "layout", the key saving and the report generator use.
            CanvasLayoutEditor.LayoutString = ppc.GetString("layout", "<Action></Action>");
        }

        // If the canvas has changed, ensure that HasChanges is set to true so
        // that we can save.
        private void OnCanvasEditorChanged(Object sender, EventArgs e)
        {
            HasChanges = true;
        }

        // Create the new Layout Element
        private void OnAddActionClick(object sender, RoutedEventArgs e)
        {
            try
            {
                // Prompt the user as to what the name of the action should be.
                SingleFieldDialog dialog = new SingleFieldDialog("New Action", "Enter the name of the new Action.", "", this);
                dialog.ShowDialog();

                // Did the user click OK, i.e. Create?
                if (dialog.DialogResult != null && dialog.DialogResult.Value)
                {
                    string actionName = dialog.Entry;
                    Action action = new Action(actionName);

                    // Check that the user did not use any special characters
                    if (!actionName.All(c=>(Char.IsLetterOrDigit(c)) || c.Equals(' ') || c.Equals('-') || c.Equals('_')))
                    {
                        MessageBox.Show("Special characters are not allowed.", "Action Create Error", MessageBoxButton.OK, MessageBoxImage.Stop);
                        // Recursion re-prompts; each rejected name adds one nested call until the
                        // user cancels or enters a valid name.
                        OnAddActionClick(sender, e); // Re-open the dialog
                        return;
                    }

                    // Ensure this isn't a duplicate name
                    if (Actions.Any(p => p.Name == actionName))
                    {
                        MessageBox.Show("This Action already exists.", "Action Create Error", MessageBoxButton.OK, MessageBoxImage.Stop);
                        OnAddActionClick(sender, e); // Re-open the dialog
                        return;
                    }

                    // Add the Action to the editor's list and to the persisted properties
                    Actions.Add(action);

                    // Store the action in the collection
                    PersistedPropertiesCollection actions = _canvasProps.GetPPC("Actions");

                    // "Actions" is created on first use and then read back, so the new action is
                    // added to the collection held by the canvas settings.
                    if (actions == null)
                    {
                        _canvasProps.SetPPC("Actions", new PersistedPropertiesCollection("Actions"), EncodingTypes.Raw);
                        actions = _canvasProps.GetPPC("Actions", new PersistedPropertiesCollection("Actions"));
                    }        

                    var ppc = new PersistedPropertiesCollection(actionName);

                    // Set a default layout value
                    ppc.SetString("Layout", "<Action></Action>", EncodingTypes.Raw);

                    // Add it to the existing Actions
                    actions.SetPPC(actionName, ppc, EncodingTypes.Raw);

                    // Set the new Action as the currently selected one
                    cbActionsList.SelectedItem = action;
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show("Error adding action.\n\n" + ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Stop);
            }
        }

        // Delete the currently selected Action from the ComboBox
        private void OnDeleteActionClick(object sender, RoutedEventArgs e)
        {
            if (SelectedAction == null) return;
            
            if (MessageBox.Show(string.Format("Are you sure want to delete Action: {0}", SelectedAction.Name), "Delete Action", MessageBoxButton.OKCancel, MessageBoxImage.Question) ==
                MessageBoxResult.OK)
            {
                try
                {
                    // Remove this Action from the Project Properties
                    PersistedPropertiesCollection actions = _canvasProps.GetPPC("Actions", new PersistedPropertiesCollection("Actions"));
                    // Removed from the stored settings before the list, because SelectedAction is
                    // read from the combo box and becomes null once the item leaves the list.
                    actions.Remove(SelectedAction.Name);

                    // Remove this Action from the list
                    Actions.Remove(SelectedAction);                    

                    // Clear the current editor
                    cbActionsList.Text = "Select an Action";
                    CanvasLayoutEditor.LayoutString = "";
                    
                    HasChanges = true;
                }
                catch (Exception ex)
                {
                    MessageBox.Show("Error deleting action.\n\n" + ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Stop);
                }
            }
        }

        // Handles the Save button
        private void OnSaveSettings(object sender, RoutedEventArgs e)
        {
            SaveCanvasSettings();
        }

        private void SaveCommand_Executed(object sender, ExecutedRoutedEventArgs e)
        {
            SaveCanvasSettings();
            e.Handled = true;
        }

        private void SaveCommand_CanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            e.CanExecute = true;
            e.Handled = true;
        }

        private void OnWindowClosing(object sender, CancelEventArgs e)
        {
            if (_hasSessionChanges &&
                MessageBox.Show("Would you like to export the configuration file?\n\nSee \"Interface Configuration\" in help for more information", "Update Configuration", MessageBoxButton.YesNo, MessageBoxImage.Asterisk) == MessageBoxResult.Yes)
            {
                // HasChanges means changes not yet saved; _hasSessionChanges means any change
                // while this dialog was open.
                if (HasChanges) // The user has indicated they want to export, but they have unsaved changes in this window.
                {
                    MessageBoxResult mr = MessageBox.Show("You may have unsaved changes.  Would you like to save now?", "Save Request", MessageBoxButton.YesNoCancel, MessageBoxImage.Exclamation);
                    
                    // User has indicated they want to cancel this operation
                    if (mr == MessageBoxResult.Cancel)
                    {
                        e.Cancel = true;
                        return;
                    }

                    // If the user has indicated they want to save, then save.
                    if (mr == MessageBoxResult.Yes)
                    {
                        // Runs before the export, so these changes are part of the exported file.
                        SaveCanvasSettings();                       
                    }

                    // If user has data, export it to XML in our new format
                    try
                    {
                        // The export runs after the save chosen above, so it uses the settings
                        // including this save.
                        HelperFunctions.ExportConfigurationFile();
                        MessageBox.Show("Configuration Export successful.", "", MessageBoxButton.OK, MessageBoxImage.Asterisk);
                    }
                    catch (ArgumentException excep)
                    {
                        MessageBox.Show(excep.Message, "Export Failed", MessageBoxButton.OK, MessageBoxImage.Stop);
                    }
                }
                else  // The user has NOT got data to save, only export it.
                {
                    // If user has data, export it to XML in our new format
                    try
                    {
                        HelperFunctions.ExportConfigurationFile();
                        MessageBox.Show("Configuration Export successful.\n\nPreview may need to be refreshed to see changes.", "", MessageBoxButton.OK, MessageBoxImage.Asterisk);
                    }
                    catch (ArgumentException excep)
                    {
                        MessageBox.Show(excep.Message, "Export Failed", MessageBoxButton.OK, MessageBoxImage.Stop);
                    }
                }
            }
        }

        #endregion

        /// <summary>
        /// These are more secondary functions.
        /// </summary>
        #region functions

        // Sets our PersistedPropertiesCollection to value passed in.
        protected void SetProperty(string propertyName, object value)
        {
            // Dispatches on the runtime type to the matching typed setter; an unknown type shows a
            // message, but both change flags are still set.
            if (value is String)
            {
                _canvasProps.SetString(propertyName, value as String, EncodingTypes.Raw);
            }
            else if (value is Boolean)
            {
                _canvasProps.SetBoolean(propertyName, (Boolean)value, EncodingTypes.Raw);
            }
            else if (value is int)
            {
                _canvasProps.SetInt(propertyName, Convert.ToInt32(value), EncodingTypes.Raw);
            }
            else if (value is AssetImportRights)
            {
                _canvasProps.SetString(propertyName, value.ToString(), EncodingTypes.Raw);
            }
            else if (value is System.Drawing.Color)
            {
                _canvasProps.SetColor(propertyName, new ColorData((System.Drawing.Color)value), EncodingTypes.Raw);
            }
            else if (value is ChildElementCollection)
            {
                _canvasProps.SetCEC(propertyName, value as ChildElementCollection, EncodingTypes.Raw);
            }
            else if (value is FontData)
            {
                _canvasProps.SetFont(propertyName, value as FontData, EncodingTypes.Raw);
            }
            else
            {
                MessageBox.Show("Data type unrecognized.");
            }

            HasChanges = true;
            // Marks the layout editor changed too, so changing the selection afterwards brings up
            // the unsaved-changes prompt.
            CanvasLayoutEditor.HasChanges = true;
        }
        
        // Update the Actions list
        private void PopulateActionsList()
        {
            PersistedPropertiesCollection actionsPPC = _canvasProps.GetPPC("Actions", new PersistedPropertiesCollection("Actions"));

            foreach (string s in actionsPPC.PropertyNames)
            {
                Actions.Add(new Action(s));
            }
        }

        // Save settings
        private void SaveCanvasSettings()
        {
            if (StateData.Database == null)
            {
                MessageBox.Show("No database exists", "Save Error", MessageBoxButton.OK, MessageBoxImage.Stop);
                return;
            }

            try
            {
                // It's possible the user hit SAVE when nothing was loaded, in which case, we don't want to
                // mess up those settings.
                if ((SelectedAction != null) && (!string.IsNullOrWhiteSpace(CanvasLayoutEditor.LayoutString)))
                {
                    // Only save if everything checks out in validation first
                    if (CanvasLayoutEditor.LayoutIsValid)
                    {
                        // Remove any tabs, newlines, or other formatting
                        string plainLayout = RemoveFormatting(CanvasLayoutEditor.LayoutString);

                        // Save the Layout for our Action selection that is currently loaded
                        var actions = _canvasProps.GetPPC("Actions", new PersistedPropertiesCollection("Actions"));
                        var ppc = actions.GetPPC(SelectedAction.Name, new PersistedPropertiesCollection("properties"));
                        ppc.SetString("layout", plainLayout, EncodingTypes.Raw);

                        actions.SetPPC(SelectedAction.Name, ppc, EncodingTypes.Raw);

                        // There are no pending changes now.
                        CanvasLayoutEditor.HasChanges = false;
                    }
                    else
                    {
                        MessageBox.Show(string.Format("The current layout has validation errors.  Layout will not be saved.\n\nError: {0}", CanvasLayoutEditor.ValidationErrorMessage), "Validation Error", MessageBoxButton.OK, MessageBoxImage.Exclamation);
                    }
                }

                // Save the data to the database
                StateData.Database.Course.SaveProjectProperties(_projectProps);
                
                // Save the local clone of the ProjectProperties to the statedata
                // This is needed in cases where the user switches tabs
                StateData.ProjectProps = _projectProps;

                ProjectProperties.Update();

                HasChanges = false;
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message);
            }
        }

        // Removes the tabs, newlines, and other formatting from the passed in text
        private string RemoveFormatting(string layout)
        {
            // Remove any tabs, newline or return characters
            string localLayout = Regex.Replace(layout, @"\t|\n|\r", "");

            // Convert it back to an element and remove it's whitespace
            try
            {
                localLayout = XElement.Parse(localLayout).ToString(System.Xml.Linq.SaveOptions.DisableFormatting);
            }
            catch (Exception ex)
            {
                Console.WriteLine("Could not parse XML element.  Data will be saved with some formatting.\n\nError: " + ex.Message);
                // On a parse failure the original text is returned, including the tabs and line
                // breaks stripped above.
                return layout;
            }

            return localLayout;
        }
        
        // Updates the approved CanvasElements.
        private void UpdateSelectedCanvasElementTypes()
        {
            if (SelectedAction == null)
                return;

            PersistedPropertiesCollection actions = _canvasProps.GetPPC("Actions", new PersistedPropertiesCollection("Actions"));
            // No fallback collection here, so the flags are not stored when the action has no
            // entry, but HasChanges is still set.
            PersistedPropertiesCollection ppc = actions.GetPPC(SelectedAction.Name);

            if (ppc != null)
            {
                ppc.SetInt("CanvasElements", (int)_selectedCanvasElementTypes, EncodingTypes.Raw);
            }

            HasChanges = true;
        }

        #endregion

        // This class holds all the relevant information about the
        // various actions we'll give access to users.
        public class Action
        {
            private string _name = string.Empty;

            public Action(string name)
            {
                _name = name;
            }

            public string Name
            {
                get
                {
                    return _name;
                }
                set
                {
                    _name = value;
                }
            }
        }
    }

    /// <summary>
    /// Class used to convert CanvasElementTypes for radio
    /// buttons to bind to.
    /// </summary>
    public class CanvasElementTypesValueConverter : IValueConverter
    {
        private CanvasElementTypes target;

        public CanvasElementTypesValueConverter()
        {
        }

        #region IValueConverter Members

        public object Convert(object value, Type targetType, object parameter,
                              System.Globalization.CultureInfo culture)
        {
            // The parameter is the single flag for one radio button; the result is true when the
            // bound value contains that flag.
            CanvasElementTypes param = (CanvasElementTypes)parameter;
            // The last value is cached so ConvertBack can toggle one flag in it; one converter
            // instance shared by several bindings shares this cache.
            target = (CanvasElementTypes)value;

            return ((param & target) != 0);
        }

        public object ConvertBack(object value, Type targetType, object parameter,
                                  System.Globalization.CultureInfo culture)
        {
            // XOR flips the parameter's flag, e.g. Rectangle|Text with parameter Text gives
            // Rectangle.
            target = target ^ (CanvasElementTypes)parameter;
            return target;
        }

        #endregion
    }

}
