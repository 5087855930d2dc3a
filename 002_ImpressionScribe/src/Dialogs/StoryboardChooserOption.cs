using System;
using System.Windows;
using System.Windows.Controls;

namespace ImpressionScribe.Dialogs
{
    /// <summary>
    /// One storyboard template offered when a project is made: a check box with the template's title
    /// (its description as tool tip) that carries the template's layout. SelectionChanged tells of
    /// each tick or untick.
    /// </summary>
    public class StoryboardChooserOption : CheckBox
    {
        public StoryboardChooserOption(string title, string layout, string description, bool isSelected)
        {
            Title = title;
            Layout = layout;
            Description = description;
            Content = title;
            ToolTip = string.IsNullOrWhiteSpace(description) ? null : description;
            Margin = new Thickness(2);
            IsChecked = isSelected;
            Checked += (s, e) => SelectionChanged?.Invoke(this, EventArgs.Empty);
            Unchecked += (s, e) => SelectionChanged?.Invoke(this, EventArgs.Empty);
        }

        public event EventHandler SelectionChanged;

        public string Title { get; }
        public string Layout { get; }
        public string Description { get; }

        public bool IsSelected
        {
            get => IsChecked == true;
            set => IsChecked = value;
        }
    }
}
