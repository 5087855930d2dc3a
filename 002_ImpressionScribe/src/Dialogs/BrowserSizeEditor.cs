/*
 * Lets the user list, add, edit and delete named preview sizes (name, width, height, ID) and
 * stores them as XML in the application settings. The constructor parses the saved XML into a
 * properties collection and turns its BrowserSizes child collection into BrowserSize objects in an
 * observable list that the window binds to. Selecting an item copies its values into the string
 * edit fields. Saving checks those fields, then either appends a new entry or replaces the
 * selected one, and writes the whole list back to settings. CurrentBrowserSize decides between
 * create and edit mode, and its setter raises notifications for the title, hint and button text
 * derived from it.
 */
namespace ImpressionScribe.Dialogs
{
    using System;
    using System.Collections.ObjectModel;
    using System.ComponentModel;
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Input;
    using System.Windows.Media;
    using Impression.Persistence;
    using ImpressionScribe.Properties;
    using static ImpressionScribe.UserControls.LivePreviewViewer;

    /// <summary>
    /// Interaction logic for BrowserSizeEditor.xaml
    /// </summary>
    public partial class BrowserSizeEditor : Window, INotifyPropertyChanged
    {
        #region Fields

        /// <summary>
        /// Starts empty so that when no settings are saved, UpdateProperties still has a collection
        /// to write into; it is replaced by the parsed XML when settings exist.
        /// </summary>
        private PersistedPropertiesCollection _browserSettings = new PersistedPropertiesCollection("properties");
        private ObservableCollection<BrowserSize> _browserSizes = new ObservableCollection<BrowserSize>();
        /// <summary>
        /// Null means create mode; non-null means saving replaces this entry in the list.
        /// </summary>
        private BrowserSize _currentBrowserSize;
        /// <summary>
        /// The edit fields hold raw text exactly as typed; parsing and range checks happen only in
        /// OnSaveBrowserSize.
        /// </summary>
        private string _editName = string.Empty;
        private string _editWidth = string.Empty;
        private string _editHeight = string.Empty;

        #endregion

        #region So, it begins...

        public BrowserSizeEditor()
        {
            this.InitializeComponent();
            // The window is its own binding source, so XAML bindings resolve against the
            // properties below.
            this.DataContext = this;

            string browserSettings = Settings.Default.BrowserSettings;
            // If the setting is empty or whitespace, the list stays empty and the default
            // collection is kept.
            if (!string.IsNullOrWhiteSpace(browserSettings))
            {
                this._browserSettings = PersistedPropertiesCollection.FromXml(browserSettings);
                this.TranslateBrowserSizes();
            }
        }

        #endregion

        #region Properties

        public BrowserSize CurrentBrowserSize
        {
            get
            {
                return this._currentBrowserSize;
            }

            // Besides its own notification, this raises notifications for HasSelection,
            // EditorTitle, EditorHint and SaveButtonText, because those are computed from this
            // value and cannot raise their own.
            set
            {
                this._currentBrowserSize = value;
                this.NotifyPropertyChanged("CurrentBrowserSize");
                this.NotifyPropertyChanged("HasSelection");
                this.NotifyPropertyChanged("EditorTitle");
                this.NotifyPropertyChanged("EditorHint");
                this.NotifyPropertyChanged("SaveButtonText");
            }
        }

        public ObservableCollection<BrowserSize> BrowserSizes
        {
            get
            {
                return this._browserSizes;
            }

            set
            {
                this._browserSizes = value;
                this.NotifyPropertyChanged("BrowserSizes");
            }
        }

        public string EditName
        {
            get
            {
                return this._editName;
            }

            set
            {
                this._editName = value;
                this.NotifyPropertyChanged("EditName");
            }
        }

        public string EditWidth
        {
            get
            {
                return this._editWidth;
            }

            set
            {
                this._editWidth = value;
                this.NotifyPropertyChanged("EditWidth");
            }
        }

        public string EditHeight
        {
            get
            {
                return this._editHeight;
            }

            set
            {
                this._editHeight = value;
                this.NotifyPropertyChanged("EditHeight");
            }
        }

        public bool HasSelection => this.CurrentBrowserSize != null;

        public string EditorTitle => this.HasSelection ? "Edit Selected Preset" : "Create Preset";

        public string EditorHint => this.HasSelection
            ? "Change the values, then save when you are ready."
            : "Enter a name and pixel dimensions for a new preview size.";

        public string SaveButtonText => this.HasSelection ? "Save Changes" : "Add Preset";

        #endregion

        #region Methods

        /// <summary>
        /// From the properties.xml, parse the browser settings and populate them
        /// into the browser size collection.
        /// </summary>
        private void TranslateBrowserSizes()
        {
            // The empty fallback collection means a missing BrowserSizes entry yields no items.
            // Missing fields default to an empty name, 0 width and height, and a freshly generated
            // ID.
            foreach (var child in this._browserSettings.GetCEC("BrowserSizes", new ChildElementCollection("children")))
            {
                this.BrowserSizes.Add(new BrowserSize(
                    child.GetString("Name", ""),
                    child.GetInt("Width", 0),
                    child.GetInt("Height", 0),
                    child.GetString("ID", Guid.NewGuid().ToString())));
            }
        }

        private void UpdateProperties()
        {
            // A fresh collection is built from the current list every time, so deletions and edits
            // reach the settings by replacing the stored collection as a whole.
            ChildElementCollection browserSizeCharcterSetCEC = new ChildElementCollection("Browser Sizes");
            foreach (var browserSize in this._browserSizes)
            {
                // Null entries in the list are skipped and never written.
                if (browserSize != null)
                {
                    var browserSizeCEC = new ChildElement("browserSize", "");
                    browserSizeCEC.SetString("Name", browserSize.Name);
                    browserSizeCEC.SetInt("Width", browserSize.Width);
                    browserSizeCEC.SetInt("Height", browserSize.Height);
                    // Presets created in this session carry a null ID, so the stored copy gets a
                    // GUID generated here.
                    browserSizeCEC.SetString("ID", browserSize.ID ?? Guid.NewGuid().ToString());

                    browserSizeCharcterSetCEC.Add(browserSizeCEC);
                }
            }

            // Save ChildElement collection (CEC)
            this._browserSettings.SetCEC("BrowserSizes", browserSizeCharcterSetCEC);
            // The whole properties collection is written back as one string and saved at once, so
            // every add, edit and delete persists without a separate save step.
            Settings.Default.BrowserSettings = this._browserSettings.ToXmlString(true);
            Settings.Default.Save();
        }
        #endregion

        #region INotifyPropertyChanged implementation

        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
		/// Notify if a property changes.
		/// </summary>
		protected void NotifyPropertyChanged(String info)
        {
            // The null-conditional call means raising a notification with no subscribers does
            // nothing.
            this.PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(info));
        }

        #endregion

        #region Event handlers

        /// <summary>
        /// Checks run in order (name, width, height), and the first failure shows its message and
        /// returns with nothing changed. For example, name "Phone", width "0" and height "abc" stop
        /// at "Width must be greater than 0".
        /// </summary>
        private void OnSaveBrowserSize(object sender, RoutedEventArgs e)
        {
            string name = string.Empty;
            int width = 0;
            int height = 0;            

            if (string.IsNullOrWhiteSpace(this.EditName))
            {
                this.txtErrorMessage.Text = "Name is invalid.";
                return;
            }
            else
            {
                name = this.EditName.Trim();
            }

            // TryParse rejects empty text, decimals such as "1.5" and values beyond int range, and
            // these all report "Width is invalid."
            if (int.TryParse(this.EditWidth, out int parsedWidth))
            {
                if (parsedWidth < 1)
                {
                    this.txtErrorMessage.Text = "Width must be greater than 0";
                    return;
                }
                else
                {
                    width = parsedWidth;
                }
            }
            else
            {
                this.txtErrorMessage.Text = "Width is invalid.";
                return;
            }

            if (int.TryParse(this.EditHeight, out int parsedHeight))
            {
                if (parsedHeight < 1)
                {
                    this.txtErrorMessage.Text = "Height must be greater than 0";
                    return;
                }
                else
                {
                    height = parsedHeight;
                }
            }
            else
            {
                this.txtErrorMessage.Text = "Height is invalid.";
                return;
            }

            if (this.CurrentBrowserSize == null)
            {
                // The null ID is filled with a GUID when UpdateProperties writes the entry.
                var newBrowserSize = new BrowserSize(name, width, height, null);
                this.BrowserSizes.Add(newBrowserSize);
                // Setting SelectedItem fires OnBrowserSizeListSelectionChanged, which reloads the
                // edit fields from the new item, so the name shows trimmed.
                this.lbBrowserSizeList.SelectedItem = newBrowserSize;
                this.CurrentBrowserSize = newBrowserSize;
            }
            else
            {
                // An edit swaps in a new instance that keeps the old ID instead of changing the
                // existing object. If the selected item is no longer in the list (index -1), the
                // list is left alone, but the settings are still rewritten below.
                int index = this.BrowserSizes.IndexOf(this.CurrentBrowserSize);
                var editedBrowserSize = new BrowserSize(name, width, height, this.CurrentBrowserSize.ID);
                if (index >= 0)
                {
                    this.BrowserSizes[index] = editedBrowserSize;
                    this.lbBrowserSizeList.SelectedItem = editedBrowserSize;
                    this.CurrentBrowserSize = editedBrowserSize;
                }
            }

            // Settings are saved after either branch; the error text is cleared only on this
            // successful path.
            this.UpdateProperties();
            this.txtErrorMessage.Text = "";
        }

        private void OnDeleteSelectedBrowserSize(object sender, RoutedEventArgs e)
        {
            if (MessageBox.Show("Are you sure you want to remove this item?", "Remove Browser Size", MessageBoxButton.OKCancel, MessageBoxImage.Exclamation) == MessageBoxResult.Cancel)
            {
                return;
            }

            // The item to remove is taken from the clicked button's DataContext, not from the list
            // selection.
            var browserSize = (Button)sender;
            this.BrowserSizes.Remove((BrowserSize)browserSize.DataContext);
            this.UpdateProperties();
            // After a delete, the editor goes back to create mode with empty fields.
            this.Clear();
        }

        private void OnBrowserSizeListSelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // Clearing the selection, as Clear does, adds no items; returning here leaves the
            // fields as Clear set them.
            if (e.AddedItems.Count < 1)
            {
                return;
            }

            this.LoadBrowserSizeForEditing((BrowserSize)e.AddedItems[0]);
        }

        private void OnWindowLoaded(object sender, RoutedEventArgs e)
        {
            // The cursor position is in device pixels, and TransformFromDevice converts it to WPF
            // units so the window's top-left corner opens at the cursor. This needs the window's
            // presentation source, which exists once the window has loaded.
            Matrix m = PresentationSource.FromVisual(this).CompositionTarget.TransformFromDevice;
            var position = m.Transform(this.GetMousePosition());
            this.Left = position.X;
            this.Top = position.Y;
        }

        private void OnNewBrowserSize(object sender, RoutedEventArgs e)
        {
            this.Clear();
        }

        private void OnClose(object sender, RoutedEventArgs e)
        {
            this.Close();
        }

        /// <summary>
        /// Any key press in an edit field clears the last validation message.
        /// </summary>
        private void OnCurrentBrowserSizeKeyUp(object sender, KeyEventArgs e)
        {
            this.txtErrorMessage.Text = "";
        }

        #endregion

        private void Clear()
        {
            this.lbBrowserSizeList.SelectedItem = null;
            this.CurrentBrowserSize = null;
            this.EditName = string.Empty;
            this.EditWidth = string.Empty;
            this.EditHeight = string.Empty;

            this.txtErrorMessage.Text = "";
            // Focus moves to the name box so a new preset can be typed straight away.
            this.txtCurrentBrowserSizeName.Focus();
        }

        private void LoadBrowserSizeForEditing(BrowserSize browserSize)
        {
            this.CurrentBrowserSize = browserSize;
            if (browserSize == null)
            {
                this.EditName = string.Empty;
                this.EditWidth = string.Empty;
                this.EditHeight = string.Empty;
            }
            else
            {
                this.EditName = browserSize.Name;
                this.EditWidth = browserSize.Width.ToString();
                this.EditHeight = browserSize.Height.ToString();
            }

            this.txtErrorMessage.Text = "";
        }

        public System.Windows.Point GetMousePosition()
        {
            // Reads the screen cursor position through Windows Forms, in device pixels, which
            // OnWindowLoaded then converts.
            var p = System.Windows.Forms.Control.MousePosition;
            return new System.Windows.Point(p.X, p.Y);
        }
    }
}
