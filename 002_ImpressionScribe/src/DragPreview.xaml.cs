/*
 * Shows a drag preview whose XAML binds to the control itself. `CanDrop` raises change
 * notifications so the view can react while a drag is in progress. `SetIcon` maps a storyboard
 * category name to one of the embedded 32-pixel icons. Any name it does not recognise leaves the
 * current icon unchanged.
 */
using System;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media.Imaging;


namespace ImpressionScribe
{
    /// <summary>
    /// Interaction logic for DragPreview.xaml
    /// </summary>
    public partial class DragPreview : UserControl, INotifyPropertyChanged
    {
        public String SBID { get; set; }

        /// <summary>
        /// Defaults to true, so a new preview shows as droppable until a caller sets it otherwise.
        /// </summary>
        private bool _canDrop = true;
        public bool CanDrop
        {
            get { return _canDrop; }
            set
            {
                _canDrop = value;
                NotifyPropertyChanged("CanDrop");
            }
        }

        public DragPreview()
        {
            InitializeComponent();
            // Bindings in the XAML resolve against this control's own properties, such as
            // `CanDrop`, rather than an outside view model.
            this.DataContext = this;
        }

        public event PropertyChangedEventHandler PropertyChanged;
        protected void NotifyPropertyChanged(String info)
        {
            // With no subscribers the event is null, so the check skips raising it.
            if (PropertyChanged != null)
            {
                PropertyChanged(this, new PropertyChangedEventArgs(info));
            }
        }

        public void SetIcon(string value)
        {
            // The input is lowercased before matching because `Enum.IsDefined` is case-sensitive.
            // For example, "Menu" becomes "menu" and matches. A string that names no member skips
            // everything, and `_icon` keeps its current Source.
            if (Enum.IsDefined(typeof(Impression.Persistence.StoryboardCategories), value.ToString().ToLower()))
            {
                var ct = (Impression.Persistence.StoryboardCategories)Enum.Parse(typeof(Impression.Persistence.StoryboardCategories), value.ToString().ToLower());
                BitmapImage bitmap = new BitmapImage();
                bitmap.BeginInit();
                switch(ct)
                {
                    case Impression.Persistence.StoryboardCategories.prompt:
                        bitmap.UriSource = new Uri("pack://application:,,,/ImpressionScribe;component/Images/LessonMap/icon-container32.png");
                        break;
                    case Impression.Persistence.StoryboardCategories.dialog:
                        bitmap.UriSource = new Uri("pack://application:,,,/ImpressionScribe;component/Images/LessonMap/icon-layout32.png");
                        break;
                    case Impression.Persistence.StoryboardCategories.menu:
                        bitmap.UriSource = new Uri("pack://application:,,,/ImpressionScribe;component/Images/LessonMap/icon-menu32.png");
                        break;
                    case Impression.Persistence.StoryboardCategories.other:
                        bitmap.UriSource = new Uri("pack://application:,,,/ImpressionScribe;component/Images/LessonMap/icon-other32.png");
                        break;
                    case Impression.Persistence.StoryboardCategories.questions:
                        bitmap.UriSource = new Uri("pack://application:,,,/ImpressionScribe;component/Images/LessonMap/icon-question32.png");
                        break;
                    // Any other member returns before `EndInit`, so the half-initialised bitmap is
                    // discarded and `_icon` is left as it was.
                    default:
                        bitmap.UriSource = null;
                        return;
                }

                // `EndInit` must follow `BeginInit` and the `UriSource` assignment; the image
                // loads only once initialisation ends.
                bitmap.EndInit();
                _icon.Source = bitmap;
            }
        }
    }
}
