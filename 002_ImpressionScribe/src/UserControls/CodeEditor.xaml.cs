/*
 * Hosts a JavaScript text editor and tracks whether its text has been edited since it was last
 * loaded or saved. Edits set HasChanges, which is bound through the control's own DataContext. A
 * save wraps the current text in a CodeContent, raises EditorSaveRequest to whoever handles it,
 * then clears HasChanges.
 */
using System;
using System.Windows;
using System.Windows.Controls;

using System.ComponentModel;
using Impression.Persistence;
using Impression.DB;

namespace ImpressionScribe.UserControls
{
    /// <summary>
    /// Interaction logic for CodeEditor.xaml
    /// </summary>
    public partial class CodeEditor : UserControl, INotifyPropertyChanged
    {
        public event EditorSaveRequestEventHandler EditorSaveRequest;
        private  bool _hasChanges;
         
        public CodeEditor()
        {
            InitializeComponent();
            this.DataContext = this;
            JavaScriptTextEditor.TextChanged += OnDocumentChanged;
        }

        public CodeEditor(string code)
        {
            InitializeComponent();
            this.DataContext = this;
            // SetCode runs before TextChanged is subscribed, so loading the initial code does not
            // mark the editor as changed.
            this.SetCode(code);
            JavaScriptTextEditor.TextChanged += OnDocumentChanged;
        }


        #region Methods
        public bool HasChanges
        {
            get { return _hasChanges; }
            set
            {
                _hasChanges = value;
                NotifyPropertyChanged("HasChanges");
            }
        }

        public CodeContent GetContent()
        {
            CodeContent c = new CodeContent(JavaScriptTextEditor.Document.Text);
            return c;
        }


        #region INotifyPropertyChanged Members

        public event PropertyChangedEventHandler PropertyChanged;

        protected void NotifyPropertyChanged(String info)
        {
            if (PropertyChanged != null)
            {
                PropertyChanged(this, new PropertyChangedEventArgs(info));
            }
        }

        #endregion

        public  void SetCode(string code)
        {
            // Replaces the whole range from 0 to TextLength in one edit, so this raises
            // TextChanged. Once the handler is attached, calling this sets HasChanges to true.
            this.JavaScriptTextEditor.Document.Replace(0,JavaScriptTextEditor.Document.TextLength, code);
        }

        #region EventHandlers

        private void OnDocumentChanged(object sender, EventArgs e)
        {
            HasChanges = true;
        }

        private void OnDocumentSave(object sender, RoutedEventArgs e)
        {
            CodeContent c = new CodeContent(JavaScriptTextEditor.Document.Text);
            if (this.EditorSaveRequest != null)
            {
                EditorSaveRequest(this, new EditorSaveRequestEventArgs(c));
            }

            // HasChanges is cleared even when no handler is attached to EditorSaveRequest, so
            // nothing may actually have been stored.
            HasChanges = false;
        }
        #endregion

        #endregion
    }
}
