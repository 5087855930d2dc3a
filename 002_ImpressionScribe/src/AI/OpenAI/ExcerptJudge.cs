using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Text.Json;
using System.Threading;
using System.Threading.Tasks;
using global::OpenAI.Responses;
using ImpressionScribe.AI;
using Impression.References.Pipe;

namespace ImpressionScribe.AI.OpenAI;

// Asks the model which parts of a document selection are about a subject, for
// the excerpt tool's "only pictures about" filter. One call judges a whole set of texts, so the
// filter costs one small request per selection rather than one per figure.
//
// The expected answer is a verdict per part, where a part is what the selection returned, not every
// paragraph of the document. Parts the answer does not mention are left out of the result.
public sealed class ExcerptJudge
{
    /// <summary>
    /// These strings must match the schema enum and the instructions; Parse accepts only these
    /// values.
    /// </summary>
    public const string About = "about";
    public const string Partly = "partly";
    public const string Not = "not";

    private const string Instructions =
      @"You help an author cut an excerpt about one topic out of a long technical document (a manual, a standard, a publication). You are given the topic and numbered parts of the document that a search found. For each part, decide from its text alone:
- ""about"": the part is about the topic, or a reader working on the topic needs it (its procedure, settings, limits, warnings or figures).
- ""partly"": the part mentions the topic or touches on it, but is mainly about something else.
- ""not"": the part is not about the topic (a word in common is not enough).
Give a reason of at most 15 words that names what the part is about. Judge every part, once, by its id.";

    private const string Schema =
      @"{
  ""type"": ""object"",
  ""properties"": {
    ""parts"": {
      ""type"": ""array"",
      ""items"": {
        ""type"": ""object"",
        ""properties"": {
          ""id"": { ""type"": ""string"" },
          ""verdict"": { ""type"": ""string"", ""enum"": [""about"", ""partly"", ""not""] },
          ""reason"": { ""type"": ""string"" }
        },
        ""required"": [""id"", ""verdict"", ""reason""],
        ""additionalProperties"": false
      }
    }
  },
  ""required"": [""parts""],
  ""additionalProperties"": false
}";

    private readonly IAiSession _session;


    public ExcerptJudge(IAiSession session, string model)
    {
        _session = session ?? throw new System.ArgumentNullException(nameof(session));

        Model = string.IsNullOrWhiteSpace(model)
            ? session.DefaultModelOrDeployment
            : model.Trim();
    }


    public string Model { get; }


    // Judges the selection's parts. The result lists the part indexes that were judged, mapped to the
    // verdict and reason; an index may be missing when the reply named none for it.
    public async Task<Dictionary<int, Judgement>> JudgeAsync(string topic, string documentTitle, System.Collections.Generic.IList<ExcerptPart> parts, CancellationToken token)
    {
        // Every part's id, once, with the section the part came from and the text itself. The ids
        // are assigned here, so the answer is matched to these parts rather than to the model's
        // own numbering.
        var prompt = new StringBuilder();
        prompt.AppendLine("Topic: " + topic);
        prompt.AppendLine("Document: " + documentTitle);

        // Ids are P1..Pn, one-based, so Parse maps Pn back to index n-1.
        for (var i = 0; i < parts.Count; i++)
        {
            prompt.AppendLine();
            prompt.Append("--- part P").Append(i + 1)
                .Append(string.IsNullOrEmpty(parts[i].SectionPath) ? string.Empty : " (section: " + parts[i].SectionPath + ")")
                .Append(", pages ").Append(parts[i].PagesText).AppendLine(" ---");
            // Falls back to the snippet when the part carries no full text.
            prompt.AppendLine(string.IsNullOrEmpty(parts[i].Text) ? parts[i].Snippet : parts[i].Text);
        }

        var client = _session.GetResponsesClient(Model);

        var input = new System.Collections.Generic.List<ResponseItem>
        {
            ResponseItem.CreateUserMessageItem(new System.Collections.Generic.List<ResponseContentPart>
            {
                ResponseContentPart.CreateInputTextPart(prompt.ToString())
            })
        };

        // The final true asks for strict schema adherence, so replies should carry exactly id,
        // verdict and reason.
        var options = new ResponseCreationOptions
        {
            Instructions = Instructions,
            TextOptions = new ResponseTextOptions
            {
                TextFormat = ResponseTextFormat.CreateJsonSchemaFormat(
                    "excerpt_parts",
                    System.BinaryData.FromString(Schema),
                    null,
                    true)
            }
        };

        ReasoningHandler.MaybeAttachReasoning(Model, options, ResponseReasoningEffortLevel.Medium);

        OpenAIResponse response;
        try
        {
            response = (await client.CreateResponseAsync(input, options, token).ConfigureAwait(false)).Value;
        }
        catch (System.Exception ex) when (ReasoningHandler.LooksLikeReasoningUnsupported(ex))
        {
            // Retried once without reasoning for models that reject it; other errors propagate.
            options.ReasoningOptions = null;
            response = (await client.CreateResponseAsync(input, options, token).ConfigureAwait(false)).Value;
        }

        var rawJson = new StringBuilder();

        foreach (var item in response.OutputItems ?? Enumerable.Empty<ResponseItem>())
        {
            if (item is MessageResponseItem message && message.Content != null)
            {
                foreach (var part in message.Content)
                {
                    if (!string.IsNullOrEmpty(part?.Text))
                    {
                        rawJson.Append(part.Text);
                    }
                }
            }
        }

        // The count bounds which ids Parse will accept.
        return Parse(rawJson.ToString(), parts.Count);
    }


    // Parses the judge's reply, tolerating a malformed or missing body: an unusable reply judges
    // nothing rather than failing the search.
    public static Dictionary<int, Judgement> Parse(string raw, int count)
    {
        var result = new Dictionary<int, Judgement>();

        if (string.IsNullOrWhiteSpace(raw))
        {
            return result;
        }

        try
        {
            using var doc = JsonDocument.Parse(raw);

            if (!doc.RootElement.TryGetProperty("parts", out var parts) || parts.ValueKind != JsonValueKind.Array)
            {
                return result;
            }

            foreach (var element in parts.EnumerateArray())
            {
                // A non-string id is treated as missing, and the entry is skipped.
                var id = element.TryGetProperty("id", out var idElement) && idElement.ValueKind == JsonValueKind.String
                    ? idElement.GetString()
                    : null;

                // Lowercased and trimmed so "About " still matches About.
                var verdict = element.TryGetProperty("verdict", out var verdictElement) && verdictElement.ValueKind == JsonValueKind.String
                    ? verdictElement.GetString()?.Trim().ToLowerInvariant()
                    : null;

                var reason = element.TryGetProperty("reason", out var reasonElement) && reasonElement.ValueKind == JsonValueKind.String
                    ? reasonElement.GetString()?.Trim()
                    : null;

                // Only ids of the parts that were sent are accepted, so an invented id cannot
                // judge anything.
                if (id == null || !id.StartsWith("P", System.StringComparison.OrdinalIgnoreCase)
                                || !int.TryParse(id.Substring(1), out var number) || number < 1 || number > count
                                || result.ContainsKey(number - 1))
                {
                    continue;
                }

                // An unknown verdict drops the entry, leaving that part unjudged.
                if (verdict != About && verdict != Partly && verdict != Not)
                {
                    continue;
                }

                // A missing reason becomes empty so callers never see null.
                result[number - 1] = new Judgement { Verdict = verdict!, Reason = reason ?? string.Empty };
            }
        }
        catch (JsonException)
        {
        }

        // Entries parsed before a JSON error are still returned; nothing is thrown.
        return result;
    }


    // One part's answer: one of About, Partly, Not, with a reason of at most 15 words.
    public sealed class Judgement
    {
        public string Verdict;
        public string Reason;
    }
}
