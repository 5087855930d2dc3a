using System.Windows;
using System.Windows.Controls;
using Impression.Components;
using Impression.Persistence;

namespace Impression.Editors.DataEditors.UserControls
{
    /// <summary>
    /// What every layout control shares: a caption, the property it edits in Data, its change
    /// and focus events. A subclass builds its editing parts in Body and shows the value in
    /// UpdateView.
    /// </summary>
    public abstract class LayoutControl : UserControl, ILayoutControl
    {
        private PersistedPropertiesCollection _data;

        protected LayoutControl(string propertyName, string caption, string contentType)
        {
            PropertyName = propertyName ?? "";
            Caption = caption ?? "";
            ContentType = contentType;
            var panel = new DockPanel { Margin = new Thickness(0, 2, 0, 2) };
            if (!string.IsNullOrEmpty(Caption))
            {
                var label = new TextBlock { Text = Caption, Width = 140, VerticalAlignment = VerticalAlignment.Top, Margin = new Thickness(0, 3, 6, 0) };
                DockPanel.SetDock(label, Dock.Left);
                panel.Children.Add(label);
            }
            Body = new StackPanel();
            panel.Children.Add(Body);
            Content = panel;
            GotKeyboardFocus += (s, e) => PropertyFocusChanged?.Invoke(this, new PropertyFocusChangedEventArgs(PropertyName, Data, ChildElementName, ContentType));
        }

        public event DataChangedEventHandler DataChanged;
        public event PropertyFocusChangedEventHandler PropertyFocusChanged;

        public string Caption { get; }
        public string PropertyName { get; }

        /// <summary>"text", "graphic", "audio", "video" or null: what kind of content the property holds.</summary>
        public string ContentType { get; }

        /// <summary>The name of the child element whose property this is, when it edits one.</summary>
        public string ChildElementName { get; set; }

        /// <summary>The sequencer that shows the child element this control edits, if any.</summary>
        public ISequencerControl ParentSequencer { get; set; }

        protected StackPanel Body { get; }

        public PersistedPropertiesCollection Data
        {
            get => _data;
            set { _data = value; UpdateView(); }
        }

        public abstract void UpdateView();

        /// <summary>Reports a change made to Data (the value is already stored).</summary>
        protected void RaiseDataChanged(object newData, object oldData, DataChangeTypes changeType)
        {
            DataChanged?.Invoke(this, new DataChangedEventArgs(PropertyName, newData, oldData, changeType, Data, null, ParentSequencer));
        }
    }
}
