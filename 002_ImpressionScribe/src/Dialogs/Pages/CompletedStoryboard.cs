/*
 * Holds a storyboard title and a status string, set through the constructor, for display on a
 * dialog page.
 */
using System.ComponentModel;

namespace ImpressionScribe.Dialogs.Pages
{
    public class CompletedStoryboard : INotifyPropertyChanged
    {
        private string _storyboardTitle = "";
        private string _status = "";

        public CompletedStoryboard(string title, string status)
        {
            _storyboardTitle = title;
            _status = status;
        }

        public string StoryboardTitle { get => _storyboardTitle; set => _storyboardTitle = value; }
        public string Status { get => _status; set => _status = value; }

        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Raises PropertyChanged with the given name only when a handler is attached; the
        /// null-conditional call skips it otherwise.
        /// </summary>
        protected void NotifyPropertyChanged(string info)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(info));
        }
    }
}
