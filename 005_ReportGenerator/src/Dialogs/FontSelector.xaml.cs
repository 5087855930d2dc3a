namespace ReportGenerator.Dialogs
{
    using System;
    using System.Windows;
    using WpfColorFontDialog;

    /// <summary>
    /// Interaction logic for FontSelector.xaml
    /// </summary>
    public partial class FontSelector : Window, System.ComponentModel.INotifyPropertyChanged
    {
        private string _fontDescription = string.Empty;
        /// <summary>
        /// The dialog is its own DataContext so the read-only text box can bind to FontDesciption;
        /// the property name is spelled as it is in the XAML binding and must stay matched.
        /// </summary>
        public FontSelector()
        {
            this.InitializeComponent();
            this.DataContext = this;
        }

        public string FontDesciption
        {
            get
            {
                return this._fontDescription;
            }
            set
            {
                this._fontDescription = value;
                // The string passed here must equal the property name exactly, or the bound text
                // box never refreshes.
                NotifyPropertyChanged("FontDesciption");
            }
        }

        /// <summary>
        /// Update all UI elements
        /// </summary>
        /// <param name="info">new value</param>
        protected void NotifyPropertyChanged(String info)
        {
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

            // Each Browse opens with the fixed Arial 16pt black defaults below rather than the
            // last chosen font.
            ColorFontDialog dialog = new ColorFontDialog(showStyle, showColors, true);

            // Define font initial values here, don't override in xml
            dialog.Font = new FontInfo(
                    new System.Windows.Media.FontFamily("Arial"), // Family
                    16, // Size
                    FontStyles.Normal, // Style
                    FontStretches.Normal, // Stretch
                    FontWeights.Normal, // Weight
                    new System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.Black)); // Color and alpha

            dialog.Width = 600;
            dialog.Height = 550;
            // The size list stops at 22; the report settings dialog offers sizes up to 72.
            dialog.FontSizes = new int[] { 10, 12, 14, 16, 18, 20, 22 };

            if (dialog != null)
            {
                if (dialog.ShowDialog() == true)
                {
                    FontInfo fontInfo = dialog.Font;

                    UpdateDescription(fontInfo);
                }
            }
        }

        /// <summary>
        /// Combine font information into string to display
        /// </summary>
        /// <param name="fontInfo">font information object</param>
        private void UpdateDescription(FontInfo fontInfo)
        {
            // Normal style and weight are left out, so Arial, Normal, Bold, 16 gives "Arial Bold
            // 16pt" and an all-normal font gives "Arial 16pt".
            this.FontDesciption = String.Format("{0}{1}{2} {3}pt",
                fontInfo.Family, fontInfo.Style == FontStyles.Normal ? "" : " " + fontInfo.Style.ToString(),
                fontInfo.Weight == FontWeights.Normal ? "" : " " + fontInfo.Weight.ToString(), fontInfo.Size);
        }

        /// <summary>Used to update UI</summary>
        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;
    }
}
