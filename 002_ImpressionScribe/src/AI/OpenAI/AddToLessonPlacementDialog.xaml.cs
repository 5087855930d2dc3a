using System.Windows;

namespace ImpressionScribe.AI.OpenAI
{
    /// <summary>
    /// Asks where a new storyboard should go when no storyboard is selected in
    /// the lesson.
    /// </summary>
    public partial class AddToLessonPlacementDialog : Window
    {
        /// <summary>The chosen placement; set when one of the choices is clicked.</summary>
        public AddToLessonNoSelectionChoice Choice { get; private set; }

        public AddToLessonPlacementDialog(Window owner = null)
        {
            InitializeComponent();
            // Owner is set only when given, so CenterOwner placement has an owner to center on.
            if (owner != null) Owner = owner;
        }

        private void OnSelectStoryboardClick(object sender, RoutedEventArgs e)
            => Complete(AddToLessonNoSelectionChoice.SelectStoryboard);

        private void OnPrependClick(object sender, RoutedEventArgs e)
            => Complete(AddToLessonNoSelectionChoice.PrependToLesson);

        private void OnAppendClick(object sender, RoutedEventArgs e)
            => Complete(AddToLessonNoSelectionChoice.AppendToLesson);

        /// <summary>
        /// Every button ends here; Choice is set before DialogResult so a caller reading it after
        /// ShowDialog returns true sees the clicked option.
        /// </summary>
        private void Complete(AddToLessonNoSelectionChoice choice)
        {
            Choice = choice;
            // Setting DialogResult on a modal window already closes it and ends ShowDialog with
            // true.
            DialogResult = true;
            Close();
        }
    }
}
