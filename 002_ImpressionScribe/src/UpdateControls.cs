using Impression.Editors.DataEditors;
using ImpressionScribe.UserControls;

namespace ImpressionScribe
{
    /// <summary>
    /// Controls that might need to be updated
    /// </summary>
    public class UpdateControls
    {
        /// <summary>
        /// Control for the storyboard
        /// </summary>
        public StoryboardEditor StoryboardEditor { get; private set; }
        /// <summary>
        /// Passed in and held, not created, by this class.
        /// </summary>
        public LessonMapController LessonMapController { get; private set; }

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="storyboardEditor"></param>
        /// <param name="lessonMapController"></param>
        public UpdateControls(StoryboardEditor storyboardEditor, LessonMapController lessonMapController)
        {
            StoryboardEditor = storyboardEditor;
            LessonMapController = lessonMapController;
        }
    }
}
