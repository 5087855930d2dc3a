/*
 * Shows a list of preview notifications in a window, holding either error notifications or dialog
 * notifications. Each constructor fills one of the two collections, leaves the other null, and
 * sets a matching title. The window is its own DataContext, so the XAML binds straight to
 * WindowTitle, ErrorMessages and DialogMessages and is told of changes through PropertyChanged. It
 * opens centred on the application's main window, which it takes as its owner.
 */
using static ImpressionScribe.UserControls.LivePreviewViewer;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Windows;

namespace ImpressionScribe.Dialogs
{
    /// <summary>
    /// Interaction logic for PreivewNotificationsDialog.xaml
    /// </summary>
    public partial class PreivewNotificationsDialog : Window, INotifyPropertyChanged
    {
        private const string ERROR_WINDOW_TITLE = "JavaScript Error Mesages";
        private const string DIALOG_WINDOW_TITLE = "Dailog Messages";

        private ObservableCollection<ErrorNotification> _errorMessages;
        private ObservableCollection<DialogNotification> _dialogMessages;
        /// <summary>
        /// Both constructors overwrite this starting title.
        /// </summary>
        private string _windowTitle = DIALOG_WINDOW_TITLE;

        public PreivewNotificationsDialog(ObservableCollection<ErrorNotification> errorNotifications)
        {
            WindowStartupLocation = WindowStartupLocation.CenterOwner;
            Owner = System.Windows.Application.Current.MainWindow;
            InitializeComponent();
            // DataContext is set before the collections and title are assigned, so the
            // notifications their setters raise reach the new bindings.
            this.DataContext = this;
            _dialogMessages = null;
            this.ErrorMessages = errorNotifications;
            this.WindowTitle = ERROR_WINDOW_TITLE;
        }

        public PreivewNotificationsDialog(ObservableCollection<DialogNotification> dialogNotifications)
        {
            WindowStartupLocation = WindowStartupLocation.CenterOwner;
            Owner = System.Windows.Application.Current.MainWindow;
            InitializeComponent();
            this.DataContext = this;
            _errorMessages = null;
            this.DialogMessages = dialogNotifications;
            this.WindowTitle = DIALOG_WINDOW_TITLE;
        }

        /// <summary>
        /// The setter is private, so only the constructors change the title.
        /// </summary>
        public string WindowTitle { get => _windowTitle; private set { _windowTitle = value; NotifyPropertyChanged(nameof(WindowTitle)); } }

        public ObservableCollection<ErrorNotification> ErrorMessages { get => _errorMessages; private set
            {
                _errorMessages = value;
                NotifyPropertyChanged(nameof(ErrorMessages));
            }
        }

        public ObservableCollection<DialogNotification> DialogMessages { get => _dialogMessages; private set
            {
                _dialogMessages = value;
                NotifyPropertyChanged(nameof(DialogMessages));
            }
        }
        public event PropertyChangedEventHandler PropertyChanged;
        /// <summary>
        /// With no subscribers, PropertyChanged is null and the call does nothing.
        /// </summary>
        protected void NotifyPropertyChanged(string info)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(info));
        }
    }
}
