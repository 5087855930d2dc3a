namespace ImpressionScribe.Dialogs
{
    /// <summary>Who may import assets into a project (the canvas settings keep it as text; SystemDefaults.IMPORT_RIGHTS is the default).</summary>
    public enum AssetImportRights
    {
        users
    }
}
