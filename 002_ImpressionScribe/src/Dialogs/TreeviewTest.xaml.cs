/*
 * A window that uses itself as its DataContext and offers only the PropertyChanged plumbing, with
 * no bindable properties of its own.
 */
using RichTextBoxToolBar;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;

namespace ImpressionScribe.Dialogs
{
    /// <summary>
    /// Interaction logic for TreeviewTest.xaml
    /// </summary>
    public partial class TreeviewTest : Window, INotifyPropertyChanged
    {
        public TreeviewTest()
        {
            InitializeComponent();
            DataContext = this;
        }

        #region Events
        public event PropertyChangedEventHandler PropertyChanged;
        /// <summary>
        /// Raises PropertyChanged for the given name; nothing in this class calls it.
        /// </summary>
        protected void NotifyPropertyChanged(string info)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(info));
        }
        #endregion
    }
}
