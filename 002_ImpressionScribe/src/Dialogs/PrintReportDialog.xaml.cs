/*
 * Lists the report files a user can choose to print. The constructor resolves the project's report
 * folder from the ProjectReportPath media setting through a Detokenizer bound to the current
 * database. When the window loads, each *.irpt file directly in that folder is added to
 * ReportFiles. With no database, no setting, or a folder that does not exist, the list stays
 * empty.
 */
using Impression.Components;
using System;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.IO;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Shapes;

namespace ImpressionScribe.Dialogs
{
    /// <summary>
    /// Interaction logic for PrintReportDialog.xaml
    /// </summary>
    public partial class PrintReportDialog : Window, INotifyPropertyChanged
    {
        private string _reportFolder = String.Empty;

        private ObservableCollection<Reports> _reportFiles = new ObservableCollection<Reports>();

        public PrintReportDialog()
        {
            InitializeComponent();

            DataContext = this;

            if (StateData.Database == null)
                return;

            // Find the report folder
            string projectFolder = ProjectProperties.Media.GetString("ProjectReportPath", "");
            if (!String.IsNullOrEmpty(projectFolder))
            {
                Detokenizer detokenizer = new Detokenizer(StateData.Database);
                _reportFolder = detokenizer.DetokenizePath(projectFolder);
            }


        }



        public event PropertyChangedEventHandler PropertyChanged;

        protected void NotifyPropertyChanged(string info)
        {
            if (PropertyChanged != null)
            {
                PropertyChanged(this, new PropertyChangedEventArgs(info));
            }
        }

        public ObservableCollection<Reports> ReportFiles
        {
            get { return _reportFiles; }
            set
            {
                _reportFiles = value;

                NotifyPropertyChanged("ReportFiles");
            }
        }

        private void OnWindowLoaded(object sender, RoutedEventArgs e)
        {
            if (!String.IsNullOrEmpty(_reportFolder) && Directory.Exists(_reportFolder))
            {

                string[] reports = Directory.GetFiles(_reportFolder, "*.irpt", SearchOption.TopDirectoryOnly);

                foreach (string report in reports)
                {
                    // Subdirectories are not searched; the display name drops the extension, while
                    // Filename keeps the full path that GetFiles returns.
                    _reportFiles.Add(new Reports() { ReportName = System.IO.Path.GetFileNameWithoutExtension(report), Filename = report });
                }


            }
        }

        private void OnPrintClick(object sender, RoutedEventArgs e)
        {

        }


    }

    /// <summary>
    /// One bound list entry pairing the name shown to the user with the report's file path.
    /// </summary>
    public class Reports
    {

        public string ReportName { get; set; }

        public string Filename { get; set; }

        public Reports()
        { }
    }
}
