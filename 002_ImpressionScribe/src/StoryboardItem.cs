namespace ImpressionScribe
{
    /// <summary>
    /// An item of the current storyboard
    /// </summary>
    public class StoryboardItem
    {
        public string Title { get; set; }
        public string Description { get; set; }

        /// <summary>
        /// The layout file for the item
        /// </summary>
        public string Layout { get; set; }
        /// <summary>
        /// Template file path, as opposed to the layout in Layout.
        /// </summary>
        public string File { get; set; }
    }
}
