using ReportGenerator.Properties;
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Controls;

namespace ReportGenerator
{
    /// <summary>
    /// Keeps recent .irpt paths, newest first, in user settings and mirrors them as items under the
    /// given menu.
    /// </summary>
    public class MRUManager
    {
        // Event that the main window can subscribe to when a file is opened
        public EventHandler<string> FileOpenRequest;

        private readonly int _maxItems;
        private readonly List<string> _mruList;
        private readonly MenuItem _parentMenu;

        public MRUManager(MenuItem parentMenu, int maxItems = 10)
        {
            _maxItems = maxItems;
            _parentMenu = parentMenu;
            
            // Load the list from the settings
            _mruList = LoadMRUList();
            
            // Populate the menu
            UpdateMenuItems();

        }

        public void AddFile(string filePath)
        {
            // Only existing .irpt files are recorded; other paths are silently ignored. Remove
            // compares exact, case-sensitive strings, so differently cased paths become separate
            // entries.
            if (File.Exists(filePath) && filePath.EndsWith(".irpt", StringComparison.OrdinalIgnoreCase))
            {
                // Remove existing or updated entry, then insert at the top
                _mruList.Remove(filePath);
                _mruList.Insert(0, filePath);

                // Trim the list
                if (_mruList.Count > _maxItems)
                    _mruList.RemoveAt(_mruList.Count - 1);

                SaveMRUList();
                UpdateMenuItems();
            }
        }

        public string MRU => _mruList.Count > 0 ? _mruList.First() : null;

        private void UpdateMenuItems()
        {
            _parentMenu.Items.Clear();

            foreach (var file in _mruList)
            {
                var fileName = Path.GetFileName(file);
                var item = new MenuItem
                {
                    Header = fileName, // Display just the file name
                    Tag = file // Store the full path in the Tag property
                };

                // Attach click handler
                item.Click += (sender, e) => OpenFile(file);

                _parentMenu.Items.Add(item);
            }

            SaveMRUList();
        }
        /// <summary>
        /// A missing file leaves the list unchanged, but the request event still fires.
        /// </summary>
        public void OpenFile(string filePath)
        {
            // Trigger the FileOpenRequest event for the host window to handle
            AddFile(filePath);
            FileOpenRequest?.Invoke(this, filePath);
        }
        private void SaveMRUList()
        {
            var fileCollection = new StringCollection();
            fileCollection.AddRange(_mruList.ToArray());
            Settings.Default.MRUList = fileCollection;
            Settings.Default.Save();
        }
        private List<string> LoadMRUList()
        {
            var fileCollection = Settings.Default.MRUList;
            return fileCollection is null ? new List<string>() : fileCollection.Cast<string>().ToList();
        }
    }
}
