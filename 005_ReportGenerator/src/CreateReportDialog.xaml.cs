using System;
using System.IO;
using System.Windows;
using Microsoft.Win32;

namespace ReportGenerator
{
    /// <summary>
    /// Asks for the name and file of a new report and writes the empty report (.irpt) there, so
    /// the caller can add it to the recent files and open it like any other report.
    /// </summary>
    public partial class CreateReportDialog : Window
    {
        public CreateReportDialog(Window owner)
        {
            InitializeComponent();
            Owner = owner;
        }

        /// <summary>The new report, set when the dialog closes with Create.</summary>
        public ProjectData ProjectData { get; private set; }

        /// <summary>Where the new report was written, set when the dialog closes with Create.</summary>
        public string ProjectPath { get; private set; }

        private void OnBrowseClick(object sender, RoutedEventArgs e)
        {
            SaveFileDialog dialog = new SaveFileDialog
            {
                Filter = "Report files (*.irpt)|*.irpt",
                DefaultExt = ".irpt",
                FileName = _reportName.Text
            };
            if (Directory.Exists(ProjectVariables.ReportsFolder))
            {
                dialog.InitialDirectory = ProjectVariables.ReportsFolder;
            }
            if (dialog.ShowDialog(this) == true)
            {
                _reportPath.Text = dialog.FileName;
            }
        }

        private void OnCreateClick(object sender, RoutedEventArgs e)
        {
            string name = _reportName.Text.Trim();
            string path = _reportPath.Text.Trim();
            if (name.Length == 0 || path.Length == 0)
            {
                MessageBox.Show(this, "Enter a report name and a report file.", "New Report", MessageBoxButton.OK, MessageBoxImage.Information);
                return;
            }
            if (!path.EndsWith(".irpt", StringComparison.OrdinalIgnoreCase))
            {
                path += ".irpt";
            }

            try
            {
                ProjectData project = new ProjectData
                {
                    ReportName = name,
                    FilePath = path,
                    LastModified = DateTime.Now.ToShortDateString() + " " + DateTime.Now.ToShortTimeString()
                };
                string json = Newtonsoft.Json.JsonConvert.SerializeObject(project, new Newtonsoft.Json.JsonSerializerSettings
                {
                    TypeNameHandling = Newtonsoft.Json.TypeNameHandling.Auto
                });
                File.WriteAllText(path, json);

                ProjectData = project;
                ProjectPath = path;
                DialogResult = true;
            }
            catch (Exception ex)
            {
                MessageBox.Show(this, "The report could not be created.\n\nError: " + ex.Message, "New Report", MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }
    }
}
