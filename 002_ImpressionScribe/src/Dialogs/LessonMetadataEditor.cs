/*
 * Edits a lesson's metadata (entry, prefix, course number, description and a list of keywords) and
 * stores it in the current lesson's properties under Meta_ keys. The constructor reads the values
 * from StateData.Lesson into backing fields, and every edit goes through UpdateLesson.
 * UpdateLesson passes a callback to a DebounceDispatcher that writes all five values back and sets
 * _lessonChanged. That flag then controls whether Save or closing the window offers to write the
 * lesson through HelperFunctions.SaveLesson.
 */
using Impression.Persistence;
using ImpressionScribe.Properties;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace ImpressionScribe.Dialogs
{
    /// <summary>
    /// Interaction logic for LessonMetadataEditor.xaml
    /// </summary>
    public partial class LessonMetadataEditor : Window, INotifyPropertyChanged
    {

        /// <summary>
        /// Set only inside the UpdateLesson callback and cleared only after a successful save, so
        /// it means the lesson properties hold values that have not been saved yet.
        /// </summary>
        private bool _lessonChanged = false;
        private string _entry = string.Empty;
        private string _prefix = string.Empty;
        private string _courseNumber = string.Empty;
        private string _description = string.Empty;
        /// <summary>
        /// One KeywordData per row in the keyword list; blank rows are allowed here but are never
        /// written to the lesson.
        /// </summary>
        private ObservableCollection<KeywordData> _keywords = new ObservableCollection<KeywordData>();

        /// <summary>
        /// Delays the write-back in UpdateLesson; the callback reads the fields when it runs, so it
        /// writes the latest values rather than those present when the edit began.
        /// </summary>
        private DebounceDispatcher _debounceTimer = new DebounceDispatcher();
        public LessonMetadataEditor()
        {
            InitializeComponent();

            // DataContext is set before the fields are loaded, so the NotifyPropertyChanged calls
            // below are what refresh the bindings with the lesson's values.
            DataContext = this;

            WindowStartupLocation = WindowStartupLocation.CenterOwner;
            Owner = Application.Current.MainWindow;

            
            Lesson lesson = StateData.Lesson;
            if (lesson != null)
            {
                // Writing to the fields instead of the properties keeps UpdateLesson from running,
                // so opening the editor does not mark the lesson as changed; each field keeps its
                // empty default when the key is absent.
                _entry = lesson.Properties.GetString("Meta_Entry", _entry);
                _prefix = lesson.Properties.GetString("Meta_Prefix", _prefix);
                _courseNumber = lesson.Properties.GetString("Meta_CourseNumber", _courseNumber);
                _description = lesson.Properties.GetString("Meta_Description", _description);
                // The fallback passed here is an empty string, so a lesson without a
                // Meta_Keywords entry starts with a single blank keyword row.
                _keywords = CreateKeywordCollection(lesson.Properties.GetString("Meta_Keywords", string.Empty));

            }

            NotifyPropertyChanged("Entry");
            NotifyPropertyChanged("Prefix");
            NotifyPropertyChanged("CourseNumber");
            NotifyPropertyChanged("Description");
            NotifyPropertyChanged("Keywords");


        }

        /// <summary>
        /// Each setter stores the value, schedules the write-back through UpdateLesson and then
        /// raises PropertyChanged; the other four properties follow the same pattern.
        /// </summary>
        public string Entry
        {
            get { return _entry; }
            set
            {

                _entry = value;
                UpdateLesson();

                NotifyPropertyChanged("Entry");

            }
        }
        public string Prefix
        {
            get { return _prefix; }
            set
            {

                _prefix = value;
                UpdateLesson();

                NotifyPropertyChanged("Prefix");

            }
        }
        public string CourseNumber
        {
            get { return _courseNumber; }
            set
            {

                _courseNumber = value;
                UpdateLesson();

                NotifyPropertyChanged("CourseNumber");

            }
        }
        public string Description
        {
            get { return _description; }
            set
            {

                _description = value;
                UpdateLesson();

                NotifyPropertyChanged("Description");

            }
        }
        /// <summary>
        /// Assigning a new collection replaces the rows the view is bound to; adding or removing
        /// rows instead goes through the click handlers below.
        /// </summary>
        public ObservableCollection<KeywordData> Keywords
        {
            get { return _keywords; }
            set
            {

                _keywords = value;
                UpdateLesson();


                NotifyPropertyChanged("Keywords");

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


        /// <summary>
        /// The Remove button's DataContext is the KeywordData of its row; UpdateLesson runs
        /// afterwards so the removed keyword drops out of the stored list.
        /// </summary>
        private void OnRemoveKeyword(object sender, RoutedEventArgs e)
        {
            KeywordData k = (KeywordData)(sender as Button).DataContext;
            Keywords.Remove(k);
            UpdateLesson();
        }

        /// <summary>
        /// A new row starts blank, and blank values are skipped when saving, so there is nothing to
        /// write back until text is typed.
        /// </summary>
        private void OnAddKeyword(object sender, RoutedEventArgs e)
        {
            Keywords.Add(new KeywordData(""));
        }

        /// <summary>
        /// Copies the TextBox text into its row's KeywordData on every key release, then schedules
        /// the write-back so the stored keywords follow typing.
        /// </summary>
        private void OnKeywordValueKeyUp(object sender, KeyEventArgs e)
        {
            TextBox tb = sender as TextBox;  
            (tb.DataContext as KeywordData).Value = tb.Text;
            UpdateLesson();
        }
        /// <summary>
        /// Does nothing unless there are unwritten edits and StateData allows a save; on failure
        /// the flag stays set, so closing the window asks again.
        /// </summary>
        private void OnSaveLesson(object sender, RoutedEventArgs e)
        {
            if (_lessonChanged && StateData.CanOfferLessonSave())
            {
                Lesson lesson = StateData.Lesson;

                if (lesson != null)
                {
                    if (!HelperFunctions.SaveLesson(lesson))
                    {
                        Xceed.Wpf.Toolkit.MessageBox.Show(this, "Error saving lesson.", "Save Lesson Failed", MessageBoxButton.OK, MessageBoxImage.Error);
                    }
                    else
                        _lessonChanged = false;
                }
            }

        }

        /// <summary>
        /// Returns at once when no lesson is open, so edits made then are kept only in the fields.
        /// </summary>
        private void UpdateLesson()
        {
            if (StateData.Lesson == null)
                return;

            _debounceTimer.Debounce(300, (param) =>
            {
                try
                {
                    StateData.Lesson.Properties.SetString("Meta_Entry", _entry, EncodingTypes.Base64Text);
                    StateData.Lesson.Properties.SetString("Meta_Prefix", _prefix, EncodingTypes.Base64Text);
                    StateData.Lesson.Properties.SetString("Meta_CourseNumber", _courseNumber, EncodingTypes.Base64Text);
                    StateData.Lesson.Properties.SetString("Meta_Description", _description, EncodingTypes.Base64Text);

                    StringBuilder sb = new StringBuilder();
                    // Keywords are joined with ';' after skipping blank or whitespace values, e.g.
                    // rows "a", " ", "b" give "a;b;", and the Trim below turns that into "a;b".
                    foreach(KeywordData kd in _keywords) 
                    {
                        if (!String.IsNullOrWhiteSpace(kd.Value))
                        {
                            sb.Append(kd.Value).Append(";");
                        }
                        
                    }

                    StateData.Lesson.Properties.SetString("Meta_Keywords", sb.ToString().Trim(new char[] { ';' }), EncodingTypes.Base64Text);

                    _lessonChanged = true;
                    
                }
                catch (Exception ex)
                {
                    // Any exception from the property writes is shown in a message box, and
                    // _lessonChanged is then left as it was.
                    Xceed.Wpf.Toolkit.MessageBox.Show(ex.Message);

                }
            }, null);

        }

        /// <summary>
        /// Splits on ';' and keeps empty pieces, so "a;b" gives two rows, and an empty string gives
        /// one blank row.
        /// </summary>
        private ObservableCollection<KeywordData> CreateKeywordCollection(string keywords)
        {
            ObservableCollection<KeywordData> collection = new ObservableCollection<KeywordData>();
            
            string[] keywordArray = keywords.Split(';');
            foreach (string keyword in keywordArray) 
            {
                collection.Add(new KeywordData(keyword));
            }

            return collection;

        }

        /// <summary>
        /// Yes saves and then closes; No closes without saving the file; Cancel keeps the window
        /// open. If the save fails, the error is shown and the window still closes.
        /// </summary>
        private void OnWindowClosing(object sender, System.ComponentModel.CancelEventArgs e)
        {
            if (_lessonChanged && StateData.CanOfferLessonSave())
            {
                Lesson lesson = StateData.Lesson;

                if (lesson != null)
                {
                    MessageBoxResult result = Xceed.Wpf.Toolkit.MessageBox.Show(this, "There are unsaved changes.  Would you like to save the lesson now?", "Save Lesson", MessageBoxButton.YesNoCancel, MessageBoxImage.Question);

                    if (result != MessageBoxResult.Cancel)
                    {
                        if (result == MessageBoxResult.Yes)
                        {
                            if (!HelperFunctions.SaveLesson(lesson))
                            {
                                Xceed.Wpf.Toolkit.MessageBox.Show(this, "Error saving lesson.", "Save Lesson Failed", MessageBoxButton.OK, MessageBoxImage.Error);
                            }
                            else
                                _lessonChanged = false;

                        }
                    }
                    else
                    {
                        e.Cancel = true;
                    }
                }


            }
        }

    }

    /// <summary>
    /// Wraps one keyword string for a bound row; setting Value raises PropertyChanged, including
    /// the assignment made in the constructor.
    /// </summary>
    public class KeywordData : INotifyPropertyChanged
    {
        private string _value = string.Empty;

        public KeywordData(string value)
        { 
            Value = value;
        }


        public string Value
        {
            get { return _value; }
            set
            {
                _value = value;
                NotifyPropertyChanged("Value");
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

    }
}
