/*
 * Keeps a library of named dock layouts in an XML file under the user's local application data
 * folder. Users save, update, load and delete these layouts through the hosting MainWindow. Each
 * DockLayoutEntry holds an id, a name, a timestamp and the layout XML that the window captured.
 * Layouts is refilled from disk when the control loads, and the whole file is rewritten after
 * every add, update or delete. Selecting an entry copies its name into the name box, and that box
 * supplies the name for new or updated entries. Handlers that need the window do nothing when the
 * control is not hosted in a MainWindow.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Xml.Linq;

namespace ImpressionScribe.UserControls
{
    /// <summary>
    /// One saved layout. Id and LayoutXml are plain auto-properties with no change notification;
    /// only Name and Updated raise PropertyChanged.
    /// </summary>
    public class DockLayoutEntry : INotifyPropertyChanged
    {
        private string _name;
        private DateTime _updated;

        public string Id { get; set; }
        public string LayoutXml { get; set; }

        public string Name
        {
            get { return _name; }
            set
            {
                _name = value;
                NotifyPropertyChanged("Name");
            }
        }

        public DateTime Updated
        {
            get { return _updated; }
            set
            {
                _updated = value;
                NotifyPropertyChanged("Updated");
                // UpdatedDisplay is computed from Updated, so it must be announced here too, or
                // bound text would keep showing the old time.
                NotifyPropertyChanged("UpdatedDisplay");
            }
        }

        /// <summary>
        /// "g" is the general short date and time pattern of the current culture.
        /// </summary>
        public string UpdatedDisplay => "Updated: " + Updated.ToString("g");

        public event PropertyChangedEventHandler PropertyChanged;
        protected void NotifyPropertyChanged(String info)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(info));
        }
    }

    public partial class DockLayoutManager : UserControl, INotifyPropertyChanged
    {
        /// <summary>
        /// Readonly, and LoadLayoutLibrary clears and refills it instead of replacing it, so
        /// bindings to Layouts stay attached to the same instance.
        /// </summary>
        private readonly ObservableCollection<DockLayoutEntry> _layouts = new ObservableCollection<DockLayoutEntry>();
        private DockLayoutEntry _selectedLayout;

        public DockLayoutManager()
        {
            InitializeComponent();
            this.DataContext = this;
        }

        public ObservableCollection<DockLayoutEntry> Layouts => _layouts;

        public DockLayoutEntry SelectedLayout
        {
            get { return _selectedLayout; }
            set
            {
                _selectedLayout = value;
                NotifyPropertyChanged("SelectedLayout");
                // HasSelectedLayout is derived from SelectedLayout and has no setter, so it is
                // announced here.
                NotifyPropertyChanged("HasSelectedLayout");
            }
        }

        public bool HasSelectedLayout => SelectedLayout != null;

        private string LayoutLibraryPath
        {
            get
            {
                // This runs on every access. CreateDirectory does nothing when the folder already
                // exists, so the path can always be written.
                string directory = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "SybeMex", "Impression Scribe");
                Directory.CreateDirectory(directory);
                return Path.Combine(directory, "DockLayouts.xml");
            }
        }

        /// <summary>
        /// Null when the control sits in some other window or is not in a window yet; the handlers
        /// check for this before using it.
        /// </summary>
        private MainWindow MainWindow => Window.GetWindow(this) as MainWindow;

        private void OnUserControlLoaded(object sender, RoutedEventArgs e)
        {
            LoadLayoutLibrary();
            // The default name only fills an empty box, so text the user typed before loading is
            // kept.
            if (String.IsNullOrWhiteSpace(LayoutNameTextBox.Text))
                LayoutNameTextBox.Text = GetDefaultLayoutName();
        }

        private void OnSaveNewLayoutClick(object sender, RoutedEventArgs e)
        {
            MainWindow main = this.MainWindow;
            if (main == null)
                return;

            // A new entry gets a fresh GUID and a name made unique against the existing entries.
            string name = GetUniqueLayoutName(GetRequestedLayoutName());
            DockLayoutEntry entry = new DockLayoutEntry()
            {
                Id = Guid.NewGuid().ToString("N"),
                Name = name,
                Updated = DateTime.Now,
                LayoutXml = main.CaptureDockLayoutXml()
            };
            _layouts.Add(entry);
            SelectedLayout = entry;
            SaveLayoutLibrary();
        }

        private void OnUpdateLayoutClick(object sender, RoutedEventArgs e)
        {
            MainWindow main = this.MainWindow;
            if (main == null || SelectedLayout == null)
                return;

            // Update takes the requested name as it is, without GetUniqueLayoutName, so it can
            // match another entry's name.
            SelectedLayout.Name = GetRequestedLayoutName();
            SelectedLayout.LayoutXml = main.CaptureDockLayoutXml();
            SelectedLayout.Updated = DateTime.Now;
            SaveLayoutLibrary();
        }

        private void OnLoadLayoutClick(object sender, RoutedEventArgs e)
        {
            MainWindow main = this.MainWindow;
            if (main == null || SelectedLayout == null)
                return;

            // ApplyDockLayoutXml reports failure by returning false. The applied layout is saved
            // as current and the backstage closed only on success.
            if (main.ApplyDockLayoutXml(SelectedLayout.LayoutXml))
            {
                main.SaveCurrentDockLayout();
                main.CloseBackstage();
            }
            else
            {
                MessageBox.Show(Window.GetWindow(this), "The selected layout could not be loaded.", "Load Layout", MessageBoxButton.OK, MessageBoxImage.Hand);
            }
        }

        private void OnDeleteLayoutClick(object sender, RoutedEventArgs e)
        {
            if (SelectedLayout == null)
                return;

            MessageBoxResult response = MessageBox.Show(Window.GetWindow(this), String.Format("Delete '{0}'?", SelectedLayout.Name), "Delete Layout", MessageBoxButton.YesNo, MessageBoxImage.Question);
            if (response != MessageBoxResult.Yes)
                return;

            DockLayoutEntry selected = SelectedLayout;
            // The index is taken before removal so the selection moves to the entry that slides
            // into its place, or to the new last entry. With 3 entries, deleting index 2 gives
            // Min(2, 1) = 1; deleting index 0 selects the new index 0.
            int index = _layouts.IndexOf(selected);
            _layouts.Remove(selected);
            SelectedLayout = _layouts.Count == 0 ? null : _layouts[Math.Min(index, _layouts.Count - 1)];
            SaveLayoutLibrary();
        }

        private void OnRestoreDefaultLayoutClick(object sender, RoutedEventArgs e)
        {
            MainWindow main = this.MainWindow;
            if (main == null)
                return;

            MessageBoxResult response = MessageBox.Show(Window.GetWindow(this), "Restore the default Scribe window layout?", "Restore Default Layout", MessageBoxButton.YesNo, MessageBoxImage.Question);
            if (response != MessageBoxResult.Yes)
                return;

            main.RestoreDefaultDockLayoutAndSave();
            main.CloseBackstage();
        }

        private void OnLayoutSelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // Copying the name into the box lets the user rename the entry and press Update, or
            // save a copy under a unique name.
            if (SelectedLayout != null)
                LayoutNameTextBox.Text = SelectedLayout.Name;
        }

        private string GetRequestedLayoutName()
        {
            string name = LayoutNameTextBox.Text;
            if (String.IsNullOrWhiteSpace(name))
                name = GetDefaultLayoutName();
            // The blank check happens before trimming, so whitespace-only input becomes the
            // default name and not an empty string.
            return name.Trim();
        }

        private string GetDefaultLayoutName()
        {
            return "Layout " + DateTime.Now.ToString("yyyy-MM-dd h.mm tt");
        }

        private string GetUniqueLayoutName(string requestedName)
        {
            string name = requestedName;
            int suffix = 2;
            // Compared case-insensitively, and each suffix is built from the original request, not
            // from the last try. With "Work" and "Work (2)" present, "work" becomes "work (3)".
            while (_layouts.Any(l => String.Equals(l.Name, name, StringComparison.OrdinalIgnoreCase)))
            {
                name = String.Format("{0} ({1})", requestedName, suffix++);
            }
            return name;
        }

        private void LoadLayoutLibrary()
        {
            // Clears first, so a missing file leaves an empty library.
            _layouts.Clear();
            if (!File.Exists(LayoutLibraryPath))
                return;

            try
            {
                XDocument document = XDocument.Load(LayoutLibraryPath);
                // Missing attributes fall back to a new id, the name "Layout", the current time
                // and empty XML. If loading fails partway, the entries read so far stay and the
                // failure is only logged.
                foreach (XElement node in document.Root.Elements("layout"))
                {
                    _layouts.Add(new DockLayoutEntry()
                    {
                        Id = (string)node.Attribute("id") ?? Guid.NewGuid().ToString("N"),
                        Name = (string)node.Attribute("name") ?? "Layout",
                        Updated = ParseDate((string)node.Attribute("updated")),
                        LayoutXml = (string)node.Element("xml") ?? String.Empty
                    });
                }
            }
            catch (Exception exc)
            {
                Logger.LogException("LoadLayoutLibrary", exc);
            }
        }

        private void SaveLayoutLibrary()
        {
            try
            {
                // The file is rebuilt in full from _layouts each time. The layout XML is stored as
                // text in a CDATA section, so it is kept as one string and is not parsed as child
                // elements.
                XDocument document = new XDocument(
                    new XElement("dockLayouts",
                        _layouts.Select(layout =>
                            new XElement("layout",
                                new XAttribute("id", layout.Id),
                                new XAttribute("name", layout.Name),
                                new XAttribute("updated", layout.Updated.ToString("o")),
                                new XElement("xml", new XCData(layout.LayoutXml ?? String.Empty))
                            )
                        )
                    )
                );
                document.Save(LayoutLibraryPath);
            }
            catch (Exception exc)
            {
                Logger.LogException("SaveLayoutLibrary", exc);
                // Unlike a load failure, a save failure is also shown to the user.
                MessageBox.Show(Window.GetWindow(this), "The layout library could not be saved.", "Save Layout", MessageBoxButton.OK, MessageBoxImage.Hand);
            }
        }

        private DateTime ParseDate(string value)
        {
            DateTime parsed;
            // A null or unreadable value makes TryParse return false, so the entry is stamped with
            // the current time.
            return DateTime.TryParse(value, out parsed) ? parsed : DateTime.Now;
        }

        #region INotifyPropertyChanged Members

        public event PropertyChangedEventHandler PropertyChanged;

        protected void NotifyPropertyChanged(String info)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(info));
        }

        #endregion
    }
}
