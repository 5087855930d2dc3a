using System;
using System.ComponentModel;
using System.Windows;
using System.Windows.Input;
using System.Windows.Threading;
using Impression.Editors.DataEditors;

namespace ImpressionScribe.Dialogs
{
    /// <summary>
    /// Interaction logic for CanvasEditorDialog.xaml
    /// </summary>
    public partial class CanvasEditorDialog : Window, IDisposable
    {
        /// <summary>
        /// Constructor.
        /// </summary>
        #region constructor

        public CanvasEditorDialog()
        {
            InitializeComponent();
            DataContext = this;

            ImpressionCanvas.WindowParameters info = new ImpressionCanvas.WindowParameters();

            //This ensures that the dialog was not opening up at preferred position/size but instead was opening up at same size
            WindowState = WindowState.Normal;
            //It was not opening up after the first occurrence. It was honoring the last saved state.
            Height = info.WindowHeight;
            Width = info.WindowWidth;
            Top = info.WindowTop;

            this.Left = info.WindowLeft;

            if (info.WindowState == WindowState.Maximized)
            {
                // Maximising is deferred until the application is idle, so the window is first
                // sized and placed with the saved normal bounds and then maximised.
                this.Dispatcher.BeginInvoke((Action)delegate ()
                {
                    this.WindowState = info.WindowState;
                }, DispatcherPriority.ApplicationIdle);
            }
        }

        #endregion
        /// <summary>
        /// Public events that can occur
        /// </summary>
        #region public events

        public event EventHandler SaveRequest;
        public event ExecutedRoutedEventHandler UndoExecuted, RedoExecuted;
        public event DataChangedEventHandler DataChanged;
        public event PropertyFocusChangedEventHandler PropertyFocusChanged;

        #endregion

        // Public members
        #region Public Data

        public ImpressionCanvas.CanvasEditor Canvas { get { return canvasEditor; } }

        #endregion

        #region IDisposable Members

        // This method allows us to cleanup some things that go beyond 
        // just the garbage collecter
        public void Dispose()
        {
            // Clears these dependency properties, which drops the editor's references to the
            // storyboard, database, project properties and lesson.
            canvasEditor.ClearValue(ImpressionCanvas.CanvasEditor.StoryboardProperty);
            canvasEditor.ClearValue(ImpressionCanvas.CanvasEditor.DatabaseProperty);
            canvasEditor.ClearValue(ImpressionCanvas.CanvasEditor.ProjectPropsProperty);
            canvasEditor.ClearValue(ImpressionCanvas.CanvasEditor.LessonProperty);
        }
        
        #endregion

        /// <summary>
        /// Event handlers
        /// </summary>
        #region event handlers

        // All DATA Changed evens propagate to MainWindow
        private void OnCanvasDataChanged(object Sender, DataChangedEventArgs e)
        {
            // The server manager is notified before subscribers, and is notified even when no one
            // has subscribed.
            Components.ConnectServerManager.StoryboardDataUpdated();

            if (DataChanged != null)
            {
                DataChanged(Sender, e);
            }
        }

        // This gets the text back and propagates the change above
        private void OnSaveRequest(object sender, EventArgs e)
        {
            if (SaveRequest != null)
                SaveRequest(this, new EventArgs());
        }

        private void OnUndoCommandExecuted(Object sender, ExecutedRoutedEventArgs e)
        {
            if (UndoExecuted != null)
                UndoExecuted(sender, e);
        }

        private void OnRedoCommandExecuted(Object sender, ExecutedRoutedEventArgs e)
        {
            if (RedoExecuted != null)
                RedoExecuted(sender, e);
        }

        public void OnPropertyFocusChanged(object sender, PropertyFocusChangedEventArgs e)
        {
            PropertyFocusChanged?.Invoke(sender, e);
        }

        private void OnWindowClosing(object sender, CancelEventArgs e)
        {
            (new ImpressionCanvas.WindowParameters() { WindowHeight = Height, WindowWidth = Width, WindowTop = Top, WindowLeft = Left, WindowState = WindowState }).Save();
        }
        #endregion
    }   
}
