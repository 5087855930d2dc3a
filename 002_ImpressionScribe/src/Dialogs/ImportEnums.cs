namespace ImpressionScribe.Dialogs
{
    /// <summary>How the import wizard brings a lesson in (ImportLessonWizard2's radio buttons).</summary>
    public enum ImportMethods
    {
        Unknown,
        Insert,
        Overwrite,
        Template
    }

    /// <summary>Where inserted storyboards go; NA for the methods that do not insert.</summary>
    public enum ImportLocations
    {
        NA,
        Container,
        Beginning,
        End
    }
}
