using System;

namespace ImpressionScribe.AI.OpenAI;

/// <summary>
/// The author's writing rules kept in the Guides folder (GrammarRules.md), read fresh for
/// each request so a saved edit takes effect at once. The rules are sent whole.
/// </summary>
internal static class HouseStyle
{
    public const string FileName = "GrammarRules.md";

    /// <summary>Characters past which the guide's length is logged - a long rule list is
    /// followed less reliably.</summary>
    public const int LongRules = 12000;

    /// <summary>
    /// Not synchronized; concurrent calls may log the same length twice, which does no harm.
    /// </summary>
    private static int _notedLength;

    /// <summary>
    /// The house writing style prompt section, or empty when the file is missing or cannot be
    /// read. A long guide's length is logged when it changes, not at each request.
    /// </summary>
    public static string Section()
    {
        string? text;
        // A read error logs and gives an empty section, so a request goes ahead without the rules
        // rather than failing.
        try { text = SmartContentAssistant.ReadGuide(FileName); }
        catch (Exception ex)
        {
            Logger.LogText("House writing style: GrammarRules.md could not be read: " + ex.Message);
            return string.Empty;
        }
        if (string.IsNullOrWhiteSpace(text)) return string.Empty;
        text = text!.Trim();
        // Logged only when the length changes: repeated requests with the same long file log once,
        // and an edit that changes the length logs again.
        if (text.Length > LongRules && text.Length != _notedLength)
        {
            _notedLength = text.Length;
            Logger.LogText("House writing style: GrammarRules.md is " + text.Length
                + " characters long. It is sent whole with every request; a long list of rules is followed less reliably than a short one.");
        }
        // The rules sit between fixed start and end markers and come with their scope and
        // precedence, so the model can tell them from the rest of the prompt.
        return Environment.NewLine + "HOUSE WRITING STYLE (the author's rules): apply them to all text learners read, such as titles, directions, narration, feedback and on-screen text. They do not apply to JSON keys, identifiers, file names or other values that are not prose. Where a field's layout description asks for something different, the layout wins." + Environment.NewLine
            + text + Environment.NewLine + "END HOUSE WRITING STYLE" + Environment.NewLine;
    }
}
