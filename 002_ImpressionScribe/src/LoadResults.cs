namespace ImpressionScribe
{
    /// <summary>How opening a project database ended (DatabaseLoadStatusEventArgs.Result).</summary>
    public enum DatabaseLoadResults
    {
        Unknown,
        Success,
        Loaded,
        Missing,
        Invalid,
        Failed,
        Canceled
    }

    /// <summary>How checking a database's structure ended (DatabaseInitializer).</summary>
    public enum ValidationResults
    {
        Unknown,
        Valid,
        Invalid,
        Canceled
    }

    /// <summary>How ProjectLoader ended.</summary>
    public enum ProjectLoadResults
    {
        Unknown,
        Success,
        SuccessWithErrors,
        Connect,
        Failed,
        Canceled
    }

    /// <summary>How opening a lesson ended (LessonInitializer).</summary>
    public enum LessonLoadResults
    {
        Success,
        Failed,
        Canceled
    }
}
