/*
 * Edits the report-wide settings of the current project: name, default font, header and footer,
 * page numbers, spell check, margin, orientation, paper size, page-break rule, date format and the
 * storyboard types excluded from all templates. Each bound property reads and writes
 * ProjectVariables.ProjectData directly, so a change takes effect at once and there is no copy to
 * roll back. The constructor fills the font description and the type list. OnWindowLoaded then
 * preselects the date format and exclusions before attaching their change handlers, so the initial
 * selection does not count as an edit. IsDirty tells the caller whether any notifying change
 * happened.
 */
namespace ReportGenerator.Dialogs
{
    using System;
    using System.Collections.Generic;
    using System.Windows;
    using System.Windows.Controls;

    using Xceed.Wpf.Toolkit;
    using Xceed.Wpf.Toolkit.Primitives;

    using WpfColorFontDialog;

    /// <summary>
    /// Interaction logic for ReportSettingsDialog.xaml
    /// </summary>
    public partial class ReportSettingsDialog : Window, System.ComponentModel.INotifyPropertyChanged
    {
        /// <summary>
        /// UpdateDescription writes this field directly, bypassing the FontDesciption setter, so
        /// rebuilding the text raises no notification and leaves the dirty flag alone.
        /// </summary>
        private string _fontDescription = string.Empty;

        /// <summary>
        /// Set by every NotifyPropertyChanged call and never cleared here, so IsDirty stays true
        /// once any notifying edit has happened.
        /// </summary>
        private bool _isDirty = false;
        public bool IsDirty
        {
            get
            {
                return this._isDirty;
            }
        }
        
        /// <summary>
        /// SetSelectedExclusions only ticks exclusions whose names appear in this list, so the list
        /// must be filled before the window loads.
        /// </summary>
        public List<string> StoryboardTypes { get; set; } = new List<string>();

        public ReportSettingsDialog()
        {
            this.InitializeComponent();
            this.DataContext = this;
            
            // Runs in the constructor so the font text box shows the stored default font before
            // the first render, without marking the dialog dirty.
            this.UpdateDescription(ProjectVariables.ProjectData.ReportSettings.DefaultFont);
            // "Container" is offered first, ahead of the types from ConnectionInformation.
            this.StoryboardTypes.Add("Container");
            this.StoryboardTypes.AddRange(ConnectionInformation.StoryboardTypes);
        }
        
        #region Properties

        /// <summary>Name of the report</summary>
        public string ReportName
        {
            get
            {
                return ProjectVariables.ProjectData.ReportName;
            }

            set
            {
                ProjectVariables.ProjectData.ReportName = value;
                this.NotifyPropertyChanged("ReportName");
            }
        }
        
        /// <summary>Description of the default report font</summary>
        public string FontDesciption
        {
            get
            {
                return this._fontDescription;
            }

            set
            {
                this._fontDescription = value;
                this.NotifyPropertyChanged("FontDesciption");
            }
        }

        /// <summary>Include page header in printed report</summary>
        public bool UseHeader
        {
            get
            {
                return ProjectVariables.ProjectData.ReportSettings.UseHeader;
            }

            set
            {
                ProjectVariables.ProjectData.ReportSettings.UseHeader = value;
                this.NotifyPropertyChanged("UseHeader");
            }
        }

        /// <summary>Include page footer in printed report</summary>
        public bool UseFooter
        {
            get
            {
                return ProjectVariables.ProjectData.ReportSettings.UseFooter;
            }

            set
            {
                ProjectVariables.ProjectData.ReportSettings.UseFooter = value;
                this.NotifyPropertyChanged("UseFooter");
            }
        }

        /// <summary>Show page numbers in printed report</summary>
        public bool ShowPageNumbers
        {
            get
            {
                return ProjectVariables.ProjectData.ReportSettings.ShowPageNumbers;
            }

            set
            {
                ProjectVariables.ProjectData.ReportSettings.ShowPageNumbers = value;
                this.NotifyPropertyChanged("ShowPageNumbers");
            }
        }

        /// <summary>Enable built-in spell checker for fields that support spell checking</summary>
        public bool EnableSpellCheck
        {
            get
            {
                return ProjectVariables.ProjectData.ReportSettings.EnableSpellCheck;
            }

            set
            {
                ProjectVariables.ProjectData.ReportSettings.EnableSpellCheck = value;
                this.NotifyPropertyChanged("EnableSpellCheck");
            }
        }
        
        public PageNumberLocations PageNumberLocation
        {
            get 
            { 
                return ProjectVariables.ProjectData.ReportSettings.PageNumberLocation; 
            }

            set
            {
                ProjectVariables.ProjectData.ReportSettings.PageNumberLocation = value;
                this.NotifyPropertyChanged("PageNumberLocations");
            }
        }
        
        /// <summary>How much empty space to leave between text and edges of page</summary>
        public double HeaderFooterMargin
        {
            get { return ProjectVariables.ProjectData.ReportSettings.HeaderFooterMargin; }
            set 
            {
                ProjectVariables.ProjectData.ReportSettings.HeaderFooterMargin = value;
                this.NotifyPropertyChanged("HeaderFooterMargin");
            }
        }
        
        /// <summary>Switch between landscape and portrait printing</summary>
        public string Orientation
        {
            get
            {
                return ProjectVariables.ProjectData.ReportSettings.Orientation.ToString();
            }

            set
            {
                // This TryParse overload is case-sensitive: "Landscape" sets Landscape, while
                // "landscape" or an unknown name leaves the setting unchanged. No notification is
                // raised in either case, so changing this alone does not mark the dialog dirty.
                if(Enum.TryParse(value, out PageOrientation orientation))
                { 
                    ProjectVariables.ProjectData.ReportSettings.Orientation = orientation;
                }
            }
        }
        
        public string PaperSize
        {
            get { return ProjectVariables.ProjectData.ReportSettings.PaperSize.ToString(); }
            set 
            {
                // Same rule as Orientation: the parse is case-sensitive, unknown text is ignored,
                // and nothing is notified or marked dirty.
                if(Enum.TryParse(value, out PaperSizes size))
                {
                    ProjectVariables.ProjectData.ReportSettings.PaperSize = size;
                }
            }
        }

        /// <summary>Method to use to add page breaks while printing report</summary>
        public string PageBreakRule
        {
            get
            {
                return ProjectVariables.ProjectData.ReportSettings.PageBreakRule.ToString();
            }

            set
            {
                // Parsing ignores case, so "afterstoryboard" selects AfterStoryboard; any text
                // that fails to parse, including an empty string, falls back to Manual. No
                // notification is raised here either.
                if (Enum.TryParse(value, true, out PageBreakRules rule))
                {
                    ProjectVariables.ProjectData.ReportSettings.PageBreakRule = rule;
                }
                else
                {
                    ProjectVariables.ProjectData.ReportSettings.PageBreakRule = PageBreakRules.Manual;
                }
            }
        }
        #endregion Properties

        /// <summary>Used to track dirty flag and update UI</summary>
        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Update all UI elements
        /// </summary>
        /// <param name="info">new value</param>
        protected void NotifyPropertyChanged(String info)
        {
            // Every notification counts as an edit. That is why UpdateDescription writes the field
            // directly and OnWindowLoaded attaches its handlers only after making its
            // preselections.
            this._isDirty = true;
            PropertyChanged?.Invoke(this, new System.ComponentModel.PropertyChangedEventArgs(info));
        }

        /// <summary>
        /// Allows user to select font and update document descriptions
        /// </summary>
        /// <param name="sender">button which was clicked</param>
        /// <param name="e">click event args</param>        
        private void OnBrowseButtonClick(object sender, RoutedEventArgs e)
        {
            bool showStyle = true;
            bool showColors = true;

            ColorFontDialog dialog = new ColorFontDialog(showStyle, showColors, false);

            dialog.Owner = this;
            dialog.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterOwner;
            dialog.Font = ProjectVariables.ProjectData.ReportSettings.DefaultFont;

            dialog.Width = 600;
            dialog.Height = 550;
            dialog.FontSizes = new int[] { 10, 12, 14, 16, 18, 20, 22, 24, 26, 28, 36, 48, 72 };

            if (dialog != null)
            {
                // Only an accepted dialog changes anything; cancelling leaves the stored font and
                // the dirty flag untouched.
                if (dialog.ShowDialog() == true)
                {
                    FontInfo fontInfo = dialog.Font;

                    // The font is stored before the description is rebuilt. The explicit
                    // notification afterwards refreshes the bound text and marks the dialog dirty,
                    // which UpdateDescription alone would not do.
                    ProjectVariables.ProjectData.ReportSettings.DefaultFont = fontInfo;

                    this.UpdateDescription(fontInfo);

                    this.NotifyPropertyChanged("FontDesciption");
                    
                }
            }
        }

        /// <summary>
        /// Set new datetime format to apply to report generation
        /// </summary>
        /// <param name="sender">combobox being changed</param>
        /// <param name="e">selection arguments</param>
        private void OnDateFormatSelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // Expects the combo's items to be ComboBoxItem objects that keep the format string in
            // Tag; a Tag that is not a string stores null as the format.
            ComboBoxItem selectedItem = (ComboBoxItem)((ComboBox)sender).SelectedValue;
            string dtf = selectedItem.Tag as string;
            ProjectVariables.ProjectData.ReportSettings.DateTimeFormat = dtf;
            this.NotifyPropertyChanged("DateTimeFormat");
        }

        /// <summary>
        /// Load settings into UI
        /// </summary>
        /// <param name="sender">dialog</param>
        /// <param name="e">load arguments</param>
        private void OnWindowLoaded(object sender, RoutedEventArgs e)
        {
            // Preselects the item whose Tag equals the stored format, and the combo stays
            // unselected if none matches. This runs before the SelectionChanged handler is
            // attached, so it does not write back or set the dirty flag.
            foreach (ComboBoxItem item in this._dateFormatSelector.Items)
            {
                if (item.Tag.ToString() == ProjectVariables.ProjectData.ReportSettings.DateTimeFormat)
                {
                    this._dateFormatSelector.SelectedItem = item;
                    break;
                }
            }

            this.SetSelectedExclusions();

            // Attached only after the initial selections, so those programmatic changes never
            // reach the handlers.
            this._dateFormatSelector.SelectionChanged += this.OnDateFormatSelectionChanged;
            this._exclusionsSelector.ItemSelectionChanged += this.OnCheckListBoxItemSelectionChanged;
        }

        private void OnCheckListBoxItemSelectionChanged(object sender, ItemSelectionChangedEventArgs e)
        {
            try
            {
                // The list is rebuilt from the control's full selection on every change rather
                // than from the single item in the event args. For example, ticking "Container"
                // while "Map" is checked leaves both names in the list.
                ProjectVariables.ProjectData.ReportSettings.AllTemplateExclusions.Clear();

                foreach (object selectedItem in ((CheckComboBox)sender).SelectedItems)
                {
                    ProjectVariables.ProjectData.ReportSettings.AllTemplateExclusions.Add(selectedItem.ToString());
                }

                this.NotifyPropertyChanged("AllTemplateExclusions");
            }
            catch (Exception err)
            {
                // Errors go only to the console: the user sees nothing and the notification step
                // is skipped.
                System.Console.WriteLine(err.Message);
            }
        }

        private void UpdateDescription(FontInfo fontInfo)
        {
            // The same string fills both the field and the text box. For example, Arial, Italic,
            // Bold and size 12 give "Arial Italic Bold 12pt"; a Normal style or weight is left
            // out, so Arial at 12 with both Normal gives "Arial 12pt".
            this._fontFamilySelector.Text = this._fontDescription = String.Format("{0}{1}{2} {3}pt", fontInfo.Family, fontInfo.Style == FontStyles.Normal ? "" : " " + fontInfo.Style.ToString(), fontInfo.Weight == FontWeights.Normal ? "" : " " + fontInfo.Weight.ToString(), fontInfo.Size);
        }

        private void SetSelectedExclusions()
        {
            // Clearing first makes the ticked items match the stored list exactly, dropping any
            // earlier ticks.
            this._exclusionsSelector.SelectedItems.Clear();

            foreach (string st in this.StoryboardTypes)
            {
                if(ProjectVariables.ProjectData.ReportSettings.AllTemplateExclusions.Contains(st))
                {
                    this._exclusionsSelector.SelectedItems.Add(st);
                }
            }
        }
    }
}
