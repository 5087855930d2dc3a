namespace ImpressionScribe
{
    /// <summary>
    /// When a lesson is saved without asking; the values are the positions of the autosave slider in
    /// PreferencesDialog and the number PreferencesConverter stores.
    /// </summary>
    public enum AutoSaveOptions
    {
        never = 0,
        lessonClosed = 1,
        storyboardChanged = 2
    }
}
