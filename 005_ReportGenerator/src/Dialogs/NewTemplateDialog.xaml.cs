/*
 * Lets the user add a document template for a storyboard type that has none yet, or remove an
 * existing one, in a modal dialog centred on the main window. The chosen type arrives through the
 * set-only SelectedStoryboardType. Create checks it against the existing templates and adds an
 * empty DocumentTemplate, while Remove deletes the template picked in _templateSelector. Removals
 * mark the dialog dirty, and closing a dirty dialog asks whether to save, raising SaveRequest so
 * the owner does the saving.
 */
namespace ReportGenerator.Dialogs
{
    using System;
    using System.Collections.Generic;
    using System.ComponentModel;
    using System.Linq;
    using System.Windows;

    /// <summary>
    /// Interaction logic for NewTemplateDialog.xaml
    /// </summary>
    public partial class NewTemplateDialog : Window, INotifyPropertyChanged
    {
        /// <summary>
        /// Stays empty until a type is chosen; OnCreateClick treats empty or null as nothing
        /// selected and returns without any message.
        /// </summary>
        private string _selectedStoryboardType = string.Empty;
        /// <summary>
        /// OnCreateClick searches and extends this list, whereas Templates and OnRemoveClick go
        /// through ProjectVariables.ProjectData.
        /// </summary>
        private ProjectData _projectData;   // new reference to global projectData
        /// <summary>
        /// Set by NotifyPropertyChanged and by a removal; creating a template does not set it, so a
        /// dialog that only created a template closes without the save prompt.
        /// </summary>
        private bool _isDirty = false;
        
        public NewTemplateDialog(ProjectData projectData)
        {
            this.InitializeComponent();
            this.DataContext = this;
            this.WindowStartupLocation = WindowStartupLocation.CenterOwner;
            this.Owner = Application.Current.MainWindow;

            this._projectData = projectData;
        }

        /// <summary>
        /// Get all of the template storyboard types found in ConnectionInformation
        /// </summary>
        public List<string> StoryboardTypes
        {
            get
            {
                // A new list is built on every read: the ConnectionInformation types are copied in
                // and "ALL" is appended last, so changes to the returned list never reach
                // ConnectionInformation.
                List<string> storyboardTypes = new List<string>();

                storyboardTypes.AddRange(ConnectionInformation.StoryboardTypes);
                storyboardTypes.Add("ALL");

                return storyboardTypes;
            }            
        }

        /// <summary>
        /// Get the Templates from the parent project data set
        /// </summary>
        public List<DocumentTemplate> Templates
        {
            get { return ProjectVariables.ProjectData.Templates; }
        }
        
        public DocumentTemplate NewTemplate { get; set; }

        public event EventHandler SaveRequest;

        /// <summary>
        /// Update the storyboard type to apply the new template to
        /// </summary>
        public string SelectedStoryboardType
        {
            set
            {
                this._selectedStoryboardType = value;
            }
        }
        public event PropertyChangedEventHandler PropertyChanged;
        
        /// <summary>
        /// Update UI and track that there are unsaved changes
        /// </summary>
        /// <param name="info"></param>
        protected void NotifyPropertyChanged(string info)
        {
            this._isDirty = true;
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(info));
        }

        /// <summary>
        /// Create a new template
        /// </summary>
        /// <param name="sender">button</param>
        /// <param name="e">event arguments</param>
        private void OnCreateClick(object sender, RoutedEventArgs e)
        {
            if (this._selectedStoryboardType == string.Empty)
            {
                return;
            }

            if (this._selectedStoryboardType == null)
            {
                return;
            }

            // Both sides are lowered before comparing, so an existing "Map" template also blocks
            // creating "map".
            if (this._projectData.Templates.Find(x => x.StoryboardType.ToLower() == this._selectedStoryboardType.ToLower()) != null)
            {
                MessageBox.Show("A template for this storyboard type already exists.  Please select another type.",
                                "Type Exists",
                                MessageBoxButton.OK,
                                MessageBoxImage.Warning);
                return;
            }

            this.NewTemplate = new DocumentTemplate(this._selectedStoryboardType, new DocumentFormatCollection());
            this._projectData.Templates.Add(this.NewTemplate);
            // Setting DialogResult on a window opened with ShowDialog makes ShowDialog return
            // true, which tells the caller NewTemplate has been filled.
            this.DialogResult = true;
            this.Close();
        }

        /// <summary>
        /// Delete selected template
        /// </summary>
        /// <param name="sender">button</param>
        /// <param name="e">event arguments</param>
        private void OnRemoveClick(object sender, RoutedEventArgs e)
        {
            MessageBoxResult deletionConfirm = MessageBox.Show("Are you sure you want to remove the selected template?",
                    "Remove Template",
                    MessageBoxButton.OKCancel,
                    MessageBoxImage.Question);

            if (deletionConfirm == MessageBoxResult.OK)
            {
                try
                {
                    // If SelectedValue is not a DocumentTemplate, the cast throws and the catch
                    // below reports it; null means nothing is selected and nothing happens.
                    DocumentTemplate selectedTemplate = (DocumentTemplate)this._templateSelector.SelectedValue;

                    if (selectedTemplate != null)
                    {
                        // Matching here is by exact, case-sensitive StoryboardType, and only the
                        // first match is removed.
                        DocumentTemplate foundTemplate = ProjectVariables.ProjectData.Templates.Where(x => x.StoryboardType == selectedTemplate.StoryboardType).FirstOrDefault();

                        if (foundTemplate != null)
                        {
                            ProjectVariables.ProjectData.Templates.Remove(foundTemplate);
                            // Templates returns the same list instance, so the combo's items
                            // are refreshed as well as notified.
                            this.NotifyPropertyChanged("Templates");
                            this._templateSelector.Items.Refresh();
                            this._isDirty = true;
                        }
                    }
                }
                catch (Exception err)
                {
                    MessageBox.Show("Error deleting template.\n\nError: " + err.Message,
                                "Deletion Error",
                                MessageBoxButton.OK,
                                MessageBoxImage.Error);
                }
            }
        }

        /// <summary>
        /// Check to save changes
        /// </summary>
        /// <param name="sender">event sender</param>
        /// <param name="e">cancel arguments</param>
        private void OnWindowClosing(object sender, CancelEventArgs e)
        {
            if (this._isDirty)
            {
                MessageBoxResult result = MessageBox.Show(
                    "The Templates for this report has changed.  Would you like the save your changes now?",
                    "Save Changes",
                    MessageBoxButton.YesNoCancel,
                    MessageBoxImage.Question);

                switch (result)
                {
                    case MessageBoxResult.Yes:
                        // Only Yes raises SaveRequest; No lets the window close without raising
                        // it.
                        this.SaveRequest?.Invoke(this, new EventArgs());
                        break;
                    case MessageBoxResult.Cancel:
                        // Cancelling the close keeps the dialog open.
                        e.Cancel = true;
                        break;
                }

                // Cleared after every answer, including Cancel, so a later close attempt closes
                // without asking again unless another removal happens first.
                this._isDirty = false;
            }

            // otherwise, close the document dialog - any user changes were discarded
        }
    }
}
