/*
 * A user control used as a drag preview: it serves as its own binding source, exposes a CanDrop
 * flag that raises PropertyChanged so its XAML can react, and shows an icon in `_cursor`. SetIcon
 * lowercases a category string, parses it into a StoryboardCategories value and loads the matching
 * packed 32-pixel image. A string that names no category leaves the current image as it was.
 */
using System;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media.Imaging;

namespace ReportGenerator
{
    /// <summary>
    /// Interaction logic for DragPreview.xaml
    /// </summary>
    public partial class DragPreview : UserControl, INotifyPropertyChanged
    {
        public string ID { get; set; }

        /// <summary>
        /// Starts as true, so the preview reports a valid drop target until a caller clears it.
        /// </summary>
        private bool _canDrop = true;

        public DragPreview()
        {
            InitializeComponent();
            // Pointing DataContext at the control itself lets bindings in the XAML resolve CanDrop
            // directly on this instance.
            this.DataContext = this;
        }

        #region PropertyChange handler

        public event PropertyChangedEventHandler PropertyChanged;

        protected void NotifyPropertyChanged(string info)
        {
            if (PropertyChanged != null)
            {
                PropertyChanged(this, new PropertyChangedEventArgs(info));
            }
        }

        #endregion PropertyChange handler

        public bool CanDrop
        {
            get { return _canDrop; }
            set
            {
                _canDrop = value;
                // Raises PropertyChanged on every set, even when the new value equals the old one.
                NotifyPropertyChanged("CanDrop");
            }
        }

        public void SetIcon(string value)
        {
            // Enum.IsDefined with a string matches member names exactly, so the input is
            // lowercased first: "Menu" becomes "menu" and passes, while "menus" fails and the
            // method does nothing. A null value throws here because of the ToString call.
            if (Enum.IsDefined(typeof(Impression.Persistence.StoryboardCategories), value.ToString().ToLower()))
            {
                Impression.Persistence.StoryboardCategories enumValue_StoryboardCategories = (Impression.Persistence.StoryboardCategories)Enum.Parse(typeof(Impression.Persistence.StoryboardCategories), value.ToString().ToLower());
             
                BitmapImage iconImage = new BitmapImage();
                // UriSource may only be assigned between BeginInit and EndInit; EndInit is what
                // makes the bitmap load its source.
                iconImage.BeginInit();

                switch (enumValue_StoryboardCategories)
                {
                    case Impression.Persistence.StoryboardCategories.container:
                        iconImage.UriSource = new Uri("pack://application:,,,/ImpressionScribe;component/Images/LayoutMap/icon-container32.png");
                        break;
                    case Impression.Persistence.StoryboardCategories.layout:
                        iconImage.UriSource = new Uri("pack://application:,,,/ImpressionScribe;component/Images/LayoutMap/icon-layout32.png");
                        break;
                    case Impression.Persistence.StoryboardCategories.menu:
                        iconImage.UriSource = new Uri("pack://application:,,,/ImpressionScribe;component/Images/LayoutMap/icon-menu32.png");
                        break;
                    case Impression.Persistence.StoryboardCategories.other:
                        iconImage.UriSource = new Uri("pack://application:,,,/ImpressionScribe;component/Images/LayoutMap/icon-other32.png");
                        break;
                    case Impression.Persistence.StoryboardCategories.question:
                        iconImage.UriSource = new Uri("pack://application:,,,/ImpressionScribe;component/Images/LayoutMap/icon-question32.png");
                        break;
                    // A defined member without a case here returns before EndInit, so the
                    // half-initialized bitmap is dropped and `_cursor` keeps its previous image.
                    default:
                        iconImage.UriSource = null;
                        return;
                }

                iconImage.EndInit();
                _cursor.Source = iconImage;
            }
        }
    }
}
