using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Text.Json;
using System.Threading;
using System.Threading.Tasks;
using ImpressionScribe.AI;
using Impression.References;
using Impression.References.Pipe;
using OpenAI.Responses;

namespace ImpressionScribe.AI.OpenAI;

/// <summary>
/// Checks an image description against the passages and figures in the lesson's reference
/// documents, before the picture is drawn. Two jobs. The facts guard the names, labels and
/// parts the references state, one request before the slow image request; a quote the model
/// cannot back from the passage it credits is dropped rather than believed. The figure gives
/// the image model a picture of the thing to draw.
/// </summary>
public sealed class ImageReferenceGrounding
{
    // Passages asked for.
    private const int Passages = 8;
    // Longest passage text sent to the model.
    private const int MaxPassageChars = 1800;
    // The description is cut to this for the search.
    private const int MaxQueryChars = 600;
    /// <summary>
    /// Quotes past this count are skipped after checking, even when the model returns more; the
    /// instructions ask for at most 8 as well.
    /// </summary>
    private const int MaxFacts = 8;
    private const string Instructions =
        "An image model will draw a picture for an e-learning lesson from a description. Before it does, you check the description against passages found in the lesson's reference documents (manuals, publications).\n" +
        "Return:\n" +
        "- facts: what a picture of this subject must get right and the passages state: names, labels and markings and their order and position, controls and their settings, symbols, readings, colours, the parts present and how they connect. Copy each quote word for word from one passage (a short phrase or sentence), and name that passage's id. Only facts about what this picture shows; nothing about procedures or other subjects. At most 8; none when the passages do not cover what the picture shows.\n" +
        "- figure: the id of one passage of kind figure or table whose figure shows the same equipment, part or scene the picture must show, so the picture should look like it; empty when none does. A figure of other equipment, or one that only shares words with the description, does not count.\n" +
        "- reason: at most 20 words on the figure choice.";
    /// <summary>
    /// Strict JSON schema: every property is required and no others are allowed, so the answer
    /// always carries facts, figure and reason, though figure may be empty.
    /// </summary>
    private const string Schema =
        "{\n" +
        "  \"type\": \"object\",\n" +
        "  \"properties\": {\n" +
        "    \"facts\": {\n" +
        "      \"type\": \"array\",\n" +
        "      \"items\": {\n" +
        "        \"type\": \"object\",\n" +
        "        \"properties\": {\n" +
        "          \"passage\": { \"type\": \"string\" },\n" +
        "          \"quote\": { \"type\": \"string\" }\n" +
        "        },\n" +
        "        \"required\": [\"passage\", \"quote\"],\n" +
        "        \"additionalProperties\": false\n" +
        "      }\n" +
        "    },\n" +
        "    \"figure\": { \"type\": \"string\" },\n" +
        "    \"reason\": { \"type\": \"string\" }\n" +
        "  },\n" +
        "  \"required\": [\"facts\", \"figure\", \"reason\"],\n" +
        "  \"additionalProperties\": false\n" +
        "}";

    private readonly IAiSession _session;

    /// <summary>The grounding of each lesson and description already checked, so a repeated
    /// description does not repeat the search and the request. Capped.</summary>
    private static readonly Dictionary<string, ImageGrounding> Cache = new(StringComparer.Ordinal);
    /// <summary>
    /// Reaching the cap clears the whole cache rather than evicting one entry, so the 201st
    /// distinct key starts over from empty.
    /// </summary>
    private const int MaxCached = 200;

    /// <summary>The model's answer: the facts to use (by passage index, 0-based, with their
    /// quote) and the index of the figure to show, or -1 for none.</summary>
    public sealed class Choice
    {
        public List<Tuple<int, string>> Facts = new List<Tuple<int, string>>();
        public int Figure = -1;
    }

    public ImageReferenceGrounding(IAiSession session, string model)
    {
        _session = session ?? throw new ArgumentNullException(nameof(session));
        // A blank model name falls back to the session's default; a given one is trimmed.
        Model = string.IsNullOrWhiteSpace(model) ? session.DefaultModelOrDeployment : model.Trim();
    }

    public string Model { get; }

    /// <summary>
    /// What the open lesson's references say about a description and the figure to show beside
    /// it. Lessons with no references, or any failure, ground nothing: the picture is then made
    /// from the description alone.
    /// </summary>
    public static Task<ImageGrounding> ForOpenLessonAsync(string description, CancellationToken token)
    {
        // With a connection but no grounding service, the caller gets a reason to show; with no
        // connection at all, plain None.
        var g = ReferenceLibraryConnection.Current?.ImageGrounding;
        return g != null
            ? g.GroundAsync(StateData.Lesson?.LessonID, description, token)
            : Task.FromResult(ReferenceLibraryConnection.Current == null ? ImageGrounding.None : ImageGrounding.Nothing(
                "no AI model is available for the reference check"));
    }

    public async Task<ImageGrounding> GroundAsync(string lessonId, string description, CancellationToken token)
    {
        // A blank lesson or description grounds nothing and makes no search or request.
        if (string.IsNullOrWhiteSpace(lessonId) || string.IsNullOrWhiteSpace(description))
            return ImageGrounding.None;
        try
        {
            var host = ReferenceLibraryConnection.Current;
            if (host == null) return ImageGrounding.None;
            var pair = await host.GetSourceAsync(token, lessonId).ConfigureAwait(false);
            if (pair == null) return ImageGrounding.None;
            var (source, used) = pair;
            // The source's documents are part of the search's scope, so they are part of the
            // cache key, not just the lesson.
            var key = lessonId + "\n" + string.Join("|", source.Documents.Select(d => d.Id).OrderBy(id => id, StringComparer.Ordinal))
                + "\n" + description.Trim();
            // The check and the store take the lock separately, so two concurrent calls with one
            // key may both search and ask; the later store wins.
            lock (Cache) if (Cache.TryGetValue(key, out var cached)) return cached;
            var grounding = await GroundAsync(source, description, token).ConfigureAwait(false);
            lock (Cache)
            {
                // Clearing before the insert keeps the count at or below MaxCached.
                if (Cache.Count >= MaxCached) Cache.Clear();
                Cache[key] = grounding;
            }
            return grounding;
        }
        catch (OperationCanceledException) when (token.IsCancellationRequested) { throw; }
        catch (Exception ex)
        {
            Logger.LogText("Image references: the lesson's references could not be used for an image (" + ex.Message + "); it is made from its description alone.");
            return ImageGrounding.Nothing("the references could not be checked (" + ex.Message + ")");
        }
    }

    private async Task<ImageGrounding> GroundAsync(LibraryReferenceSource source, string description, CancellationToken token)
    {
        var query = description.Trim();
        // The search sees at most the first 600 characters, while the model request still gets the
        // whole trimmed description.
        if (query.Length > MaxQueryChars) query = query.Substring(0, MaxQueryChars);
        var result = await source.SearchAsync(new ReferenceQuery { Text = query, MaxResults = Passages }, token).ConfigureAwait(false);
        // Blank passages are dropped before numbering, so the ids R1..Rn the model sees match this
        // list and index it directly.
        var hits = result.Hits.Where(h => !string.IsNullOrWhiteSpace(h.Text)).ToList();
        if (hits.Count == 0)
            return ImageGrounding.Nothing("no passage in the lesson's references matched the description");

        var asked = await ChooseAsync(description, hits, token).ConfigureAwait(false);

        // The facts: the quotes the checker took from the passages, checked against them - a
        // quote the model cannot back from the passage named is never believed.
        var grounding = new ImageGrounding();
        foreach (var (index, quote) in asked.Facts)
        {
            if (grounding.Facts.Count >= MaxFacts) break;
            // Parse only keeps indices within hits.Count, so this lookup stays in range.
            var hit = hits[index];
            // The quote must appear in the full passage text, not just the part sent to the model,
            // after normalizing quotes, dashes, whitespace and case.
            if (!Contains(hit.Text, quote)) continue;
            var citation = "\"" + Collapse(quote) + "\" (" + Where(hit) + ")";
            // The same quote from the same place is listed once.
            if (!grounding.Facts.Contains(citation)) grounding.Facts.Add(citation);
        }

        // The figure: the figure or table passage the model chose, with its picture when the
        // references carry one.
        if (asked.Figure >= 0)
        {
            // Parse sets Figure only for passages where IsFigure holds, so Page has a value here.
            var hit = hits[asked.Figure];
            var png = await FigurePictureAsync(source, hit, token).ConfigureAwait(false);
            // A chosen figure whose page holds no matching picture is dropped without a message;
            // the facts still count.
            if (png != null)
            {
                grounding.Picture = png;
                grounding.PictureSource = (FirstLine(hit.Text) ?? "a figure") + " (" + Where(hit) + ")";
            }
        }
        // A grounding with neither a backed fact nor a picture is reported as nothing matched.
        return grounding.IsEmpty ? ImageGrounding.Nothing("nothing in the lesson's references matched closely enough") : grounding;
    }

    /// <summary>
    /// One structured request: the description and the passages, each with its id, kind,
    /// place and section.
    /// </summary>
    private async Task<Choice> ChooseAsync(string description, IList<ReferenceHit> hits, CancellationToken token)
    {
        var text = new StringBuilder();
        text.AppendLine("Picture description:");
        text.AppendLine(description.Trim());
        for (int i = 0; i < hits.Count; i++)
        {
            var hit = hits[i];
            // A passage over 1800 characters is cut and ends with an ellipsis, so a quote from
            // past the cut cannot have come from what the model saw.
            var passage = hit.Text.Length > MaxPassageChars ? hit.Text.Substring(0, MaxPassageChars) + "…" : hit.Text;
            text.AppendLine();
            // Ids start at R1; Index maps them back to 0-based.
            text.AppendLine("--- passage R" + (i + 1)
                + ", kind " + (IsFigure(hit) ? hit.Kind : "text")
                + ", " + Where(hit)
                + (string.IsNullOrEmpty(hit.SectionPath) ? "" : ", section: " + hit.SectionPath)
                + " ---");
            text.AppendLine(passage);
        }

        var client = _session.GetResponsesClient(Model);
        var input = new List<ResponseItem>
        {
            ResponseItem.CreateUserMessageItem(new List<ResponseContentPart> { ResponseContentPart.CreateInputTextPart(text.ToString()) })
        };
        var options = new ResponseCreationOptions
        {
            Instructions = Instructions,
            TextOptions = new ResponseTextOptions
            {
                TextFormat = ResponseTextFormat.CreateJsonSchemaFormat(
                    "image_references",
                    BinaryData.FromString(Schema),
                    jsonSchemaIsStrict: true)
            }
        };
        ReasoningHandler.MaybeAttachReasoning(Model, options, ResponseReasoningEffortLevel.Medium);
        OpenAIResponse response;
        // When the model rejects reasoning options, the same request is sent once more without
        // them.
        try { response = (await client.CreateResponseAsync(input, options, token).ConfigureAwait(false)).Value; }
        catch (Exception ex) when (ReasoningHandler.LooksLikeReasoningUnsupported(ex))
        {
            options.ReasoningOptions = null;
            response = (await client.CreateResponseAsync(input, options, token).ConfigureAwait(false)).Value;
        }

        var raw = new StringBuilder();
        foreach (var item in response.OutputItems ?? Enumerable.Empty<ResponseItem>())
            if (item is MessageResponseItem message && message.Content != null)
                foreach (var part in message.Content)
                    if (!string.IsNullOrEmpty(part?.Text)) raw.Append(part.Text);
        // Text parts of all message items are joined before parsing; nothing else in the output is
        // read.
        return Parse(raw.ToString(), hits.Select(IsFigure).ToList());
    }

    /// <summary>
    /// The checker's answer: facts whose passage id is in range, and a figure only when its
    /// passage is a figure. A passage being a figure in the references does not mean it
    /// matches the picture; choosing one is the model's judgement.
    /// </summary>
    public static Choice Parse(string raw, IList<bool> isFigure)
    {
        var choice = new Choice();
        // An empty or unparsable answer yields no facts and no figure rather than an error.
        if (string.IsNullOrWhiteSpace(raw)) return choice;
        try
        {
            using var doc = JsonDocument.Parse(raw);
            var root = doc.RootElement;
            if (root.TryGetProperty("facts", out var facts) && facts.ValueKind == JsonValueKind.Array)
                foreach (var item in facts.EnumerateArray())
                {
                    var index = Index(item.TryGetProperty("passage", out var p) && p.ValueKind == JsonValueKind.String ? p.GetString() : null, isFigure.Count);
                    var quote = item.TryGetProperty("quote", out var q) && q.ValueKind == JsonValueKind.String ? q.GetString()?.Trim() : null;
                    // Facts with an unknown id or a blank quote are skipped one by one; the rest
                    // are kept.
                    if (index >= 0 && !string.IsNullOrEmpty(quote))
                        choice.Facts.Add(Tuple.Create(index, quote));
                }
            var figure = Index(root.TryGetProperty("figure", out var f) && f.ValueKind == JsonValueKind.String ? f.GetString() : null, isFigure.Count);
            // An id in range that names a text passage is ignored, so only a figure passage can
            // become the figure.
            if (figure >= 0 && isFigure[figure]) choice.Figure = figure;
        }
        catch (JsonException) { /* no grounding */ }
        return choice;
    }

    /// <summary>"R1".."Rn" to its 0-based index, or -1 for anything else.</summary>
    private static int Index(string? id, int count)
    {
        if (string.IsNullOrWhiteSpace(id)) return -1;
        id = id.Trim();
        // Case and spaces are forgiven: "r3" and " R3 " both give 2 when there are at least 3
        // passages; "R0", "R" and "Rx" give -1.
        return id.StartsWith("R", StringComparison.OrdinalIgnoreCase) && int.TryParse(id.Substring(1), out var n) && n >= 1 && n <= count
            ? n - 1 : -1;
    }

    /// <summary>
    /// A figure passage: a figure or table on a page, with its own figure id or derived.
    /// </summary>
    private static bool IsFigure(ReferenceHit hit)
        => hit.Page.HasValue && (hit.Kind == "figure" || hit.Kind == "table")
           && (!string.IsNullOrEmpty(hit.FigureId) || hit.Origin == "derived");

    /// <summary>
    /// The picture a chosen passage stands for: the figure with the passage's figure id on its
    /// page, or the page's only figure when the passage names none.
    /// </summary>
    private static async Task<byte[]?> FigurePictureAsync(LibraryReferenceSource source, ReferenceHit hit, CancellationToken token)
    {
        var page = await source.GetPageImageAsync(hit.DocumentId, hit.Page!.Value, token).ConfigureAwait(false);
        // Figures without picture bytes are left out before matching.
        var seat = page?.Figures.Where(f => f.Png != null && f.Png.Length > 0).ToList();
        var figure = !string.IsNullOrEmpty(hit.FigureId)
            ? seat?.FirstOrDefault(f => string.Equals(f.Id, hit.FigureId, StringComparison.Ordinal))
            : seat?.Count == 1 ? seat[0] : null;
        return figure?.Png;
    }

    public static bool Contains(string passage, string quote)
    {
        var needle = Normalize(quote);
        // Quotes under two characters after normalizing never match, so a stray letter or mark
        // cannot pass the check.
        return needle.Length >= 2 && Normalize(passage).IndexOf(needle, StringComparison.Ordinal) >= 0;
    }

    private static string Normalize(string? text)
    {
        if (string.IsNullOrEmpty(text)) return string.Empty;
        text = text.Replace('“', '"').Replace('”', '"').Replace('‘', '\'').Replace('’', '\'')
                   .Replace('–', '-').Replace('—', '-').Trim().Trim('"', '\'', '.', ' ');
        return System.Text.RegularExpressions.Regex.Replace(text, @"\s+", " ").ToLowerInvariant();
    }

    private static string Collapse(string? text) => System.Text.RegularExpressions.Regex.Replace(text ?? "", @"\s+", " ").Trim();

    private static string Where(ReferenceHit hit)
    {
        var page = string.IsNullOrEmpty(hit.PageLabel) ? hit.Page?.ToString(System.Globalization.CultureInfo.InvariantCulture) : hit.PageLabel;
        // A page label wins over the page number; with neither, only the title shows.
        return (hit.DocumentTitle ?? "reference") + (page == null ? "" : ", p. " + page);
    }

    /// <summary>
    /// Draw with grounding: try the call that carries the references' figure picture when the
    /// model can edit images, and when that call errors, make the image without it and say so.
    /// The failure is reported in the Log stream.
    /// </summary>
    internal static async Task<List<GeneratedImageResult>> GenerateAsync(
        IAiImageService images, string prompt, ImageGrounding? grounding, int count,
        global::OpenAI.Images.ImageGenerationOptions options, string? model, GeneratedImageOutputOptions output,
        CancellationToken token)
    {
        grounding ??= ImageGrounding.None;
        var service = images as OpenAiImageService;
        var chosen = model ?? service?.DefaultModelOrDeployment;
        // Each prompt is built only on the path that uses it; the section differs by whether a
        // picture is attached.
        string withReferences() => prompt + grounding.PromptSection("the attached image");
        string withoutReferences() => prompt + grounding.PromptSection(null);
        // A chosen model goes to the overload that takes it.
        Task<List<GeneratedImageResult>> generate(string text) => model != null && service != null
            ? service.GenerateImageResultsWithModelAsync(text, count, options, model, output, token)
            : images.GenerateImageResultsAsync(text, count, options, output, token);

        // Trying with the picture needs the picture, the OpenAI service and a chosen model that
        // can edit images; otherwise the plain request runs straight away.
        if (grounding.Picture != null && service != null && OpenAiImageService.SupportsImageEditingModel(chosen))
        {
            try
            {
                return await service.EditImageResultsWithModelAsync(withReferences(),
                    new[] { new OpenAiImageService.ImageInput(grounding.Picture, "reference.png") },
                    count, options, chosen, output, token).ConfigureAwait(false);
            }
            catch (OperationCanceledException) when (token.IsCancellationRequested) { throw; }
            catch (Exception ex)
            {
                // The error is kept on the grounding so the caller can report that the picture was
                // left out.
                grounding.PictureNotUsed = ex.Message;
                Logger.LogText("Image references: the request with the reference picture failed (" + ex.Message + "); the image is made without it.");
            }
        }
        // Every path that does not return from the edit ends here, without the picture.
        return await generate(withoutReferences()).ConfigureAwait(false);
    }

    /// <summary>
    /// Edit with grounding, the same fallback as GenerateAsync: the reference picture rides
    /// along as a second input.
    /// </summary>
    internal static async Task<List<GeneratedImageResult>> EditAsync(
        OpenAiImageService service, string prompt, byte[] source, string sourceName,
        ImageGrounding? grounding, int count, global::OpenAI.Images.ImageGenerationOptions options, string model,
        GeneratedImageOutputOptions output, CancellationToken token)
    {
        grounding ??= ImageGrounding.None;
        if (grounding.Picture != null)
        {
            try
            {
                return await service.EditImageResultsWithModelAsync(
                    prompt + grounding.PromptSection("the second image"),
                    new[]
                    {
                        new OpenAiImageService.ImageInput(source, sourceName),
                        new OpenAiImageService.ImageInput(grounding.Picture, "reference.png")
                    },
                    count, options, model, output, token).ConfigureAwait(false);
            }
            catch (OperationCanceledException) when (token.IsCancellationRequested) { throw; }
            catch (Exception ex)
            {
                grounding.PictureNotUsed = ex.Message;
                Logger.LogText("Image references: the edit with the reference picture failed (" + ex.Message + "); it is made without it.");
            }
        }
        // The fallback edits the source image alone, with the text-only references section.
        return await service.EditImageResultsWithModelAsync(prompt + grounding.PromptSection(null), source,
            sourceName, count, options, model, output, token).ConfigureAwait(false);
    }

    private static string? FirstLine(string? text)
    {
        if (string.IsNullOrWhiteSpace(text)) return null;
        // A leading bracketed note on who wrote the description is removed, so the first real line
        // names the figure.
        var line = System.Text.RegularExpressions.Regex.Replace(text!, @"^\[Description written by [^\]]*\]\s*", string.Empty).Trim().Split('\n')[0].Trim();
        // Cut to 80 characters plus an ellipsis.
        if (line.Length > 80) line = line.Substring(0, 80).TrimEnd() + "…";
        return line.Length > 0 ? line : null;
    }
}
