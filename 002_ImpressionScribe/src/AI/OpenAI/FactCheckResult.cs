using System.Text.Json;

namespace ImpressionScribe.AI.OpenAI;

// The result of one fact-check: either a parsed report plus its JSON form, or a user-facing
// error message that the caller can surface directly.
public sealed class FactCheckResult
{
    /// <summary>
    /// True only for results built by FromReport; Fail leaves it false, so check it before reading
    /// Report or RawJson.
    /// </summary>
    public bool Ok { get; set; }

    // User-facing explanation when Ok is false.
    public string? Error { get; set; }

    // The report; set when Ok is true.
    public FactCheckerReport? Report { get; set; }

    // The report serialized as JSON.
    public string? RawJson { get; set; }

    // Builds a failure result carrying a message the user sees as-is.
    public static FactCheckResult Fail(string message)
        => new() { Ok = false, Error = message ?? "Unknown error." };

    // Wraps a parsed report, keeping its JSON form as the raw text.
    public static FactCheckResult FromReport(FactCheckerReport report)
        => new() { Ok = true, Report = report, RawJson = JsonSerializer.Serialize(report) };
}
