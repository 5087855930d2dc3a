/*
 * Checks each instructional statement taken from a lesson's XML against passages found in a
 * reference library and against optional attached pictures, then builds a scored report.
 * FactCheckLessonAsync drives the whole flow. It extracts the statements and runs one
 * bounded-parallel library search per statement. It then looks each statement up in a static
 * verdict cache keyed on the statement, model, references, prompt and passages, and sends only the
 * uncached ones to the model in batches. Each batch prompt numbers its deduplicated passages (P1,
 * P2, ...) and images (I1, ...); the JSON reply is parsed against a strict schema, and Verify
 * downgrades any supported, inferred or contradicted verdict whose quotes cannot be matched to a
 * listed passage. BuildReport tallies the verdicts into counts and a percentage score, while
 * BuildFieldCatalog is a separate static helper that turns layout summaries into a field catalog.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Text.Json;
using System.Text.RegularExpressions;
using System.Threading;
using System.Threading.Tasks;
using global::OpenAI.Responses;
using Impression.References;

namespace ImpressionScribe.AI.OpenAI
{
    /// <summary>
    /// Checks a lesson's instructional statements against the Reference Library: is each one
    /// supported by the documents the author has ticked?
    ///
    /// It does the searching itself. The lesson's own text is asked against the library for the
    /// passages that look like it, and those passages - nothing from the model's memory - are what
    /// each statement is judged against. A "supported" verdict whose quote cannot be found in one
    /// of those passages is not counted.
    /// </summary>
    public sealed class FactCheckerService
    {
        /// <summary>
        /// Statements sent per model request. It is also the step for search progress, so with 25
        /// statements progress is reported at 10, 20 and 25.
        /// </summary>
        private const int BatchSize = 10;
        /// <summary>
        /// Upper bound on library searches in flight at once, enforced by a SemaphoreSlim in
        /// FactCheckLessonAsync.
        /// </summary>
        private const int MaxParallelSearches = 6;
        /// <summary>
        /// Upper bound on concurrent model requests; each request carries one batch.
        /// </summary>
        private const int MaxParallelBatches = 4;
        /// <summary>
        /// Passed as MaxResults to every library search, so it limits how many passages a statement
        /// brings into its prompt.
        /// </summary>
        private const int PassagesPerStatement = 6;

        /// <summary>
        /// Supported, Inferred, Unsupported, Contradicted and NotAClaim are the values the response
        /// schema lets the model return. In this class Unverified is assigned only by Verify, and
        /// NotChecked marks a statement with no usable model answer, which is kept out of the cache
        /// and the score.
        /// </summary>
        public const string Supported = "supported";
        public const string Inferred = "inferred";
        public const string Unsupported = "unsupported";
        public const string Contradicted = "contradicted";
        public const string Unverified = "unverified";
        public const string NotAClaim = "not_a_claim";
        public const string NotChecked = "not_checked";

        /// <summary>
        /// Supplies the default model name and creates response clients, which are then kept per
        /// model in _responsesByKey.
        /// </summary>
        private readonly IAiSession _session;
        private readonly string _defaultModelOrDeployment;

        /// <summary>
        /// One client per model or deployment name, compared case-insensitively so "GPT-5" and
        /// "gpt-5" share a client. It is accessed under a lock because batches run concurrently.
        /// </summary>
        private readonly Dictionary<string, OpenAIResponseClient> _responsesByKey =
            new Dictionary<string, OpenAIResponseClient>(StringComparer.OrdinalIgnoreCase);

        /// <summary>
        /// A non-blank model argument wins after trimming; otherwise the session's default is used,
        /// and "gpt-5" when that is null as well. A null session throws before anything else is
        /// read.
        /// </summary>
        public FactCheckerService(IAiSession session, string defaultModelOrDeployment = null)
        {
            _session = session ?? throw new ArgumentNullException(nameof(session));
            _defaultModelOrDeployment = !string.IsNullOrWhiteSpace(defaultModelOrDeployment)
                ? defaultModelOrDeployment.Trim()
                : session.DefaultModelOrDeployment ?? "gpt-5";
        }

        // Shared across instances so a verdict is not computed twice. The key covers the statement,
        // model, references, prompt and the passages found for it.
        private static readonly ConcurrentDictionary<string, Verdict> VerdictCache =
            new ConcurrentDictionary<string, Verdict>(StringComparer.Ordinal);

        /// <summary>
        /// Empties the process-wide verdict cache, so the next run sends every statement to the
        /// model again.
        /// </summary>
        public static void ClearCache()
        {
            VerdictCache.Clear();
        }

        /// <summary>
        /// An empty XML string, a lesson with no statements, or no documents and no images each
        /// return a failed result instead of throwing. Cancellation through the token propagates
        /// out of both parallel phases, while any other exception from a model batch is turned into
        /// a warning and that batch's statements show as not checked.
        /// </summary>
        public async Task<FactCheckResult> FactCheckLessonAsync(
            string lessonXml,
            FactCheckFieldCatalog fieldCatalog,
            ISet<string> skipStoryboardIds,
            string customPrompt,
            IReferenceSource references,
            IEnumerable<UploadedAssistantFile> refFiles,
            string model = null,
            ResponseReasoningEffortLevel reasoningLevel = default(ResponseReasoningEffortLevel),
            IProgress<string> progress = null,
            CancellationToken token = default(CancellationToken))
        {
            if (string.IsNullOrWhiteSpace(lessonXml))
                return FactCheckResult.Fail("Lesson XML is empty.");

            var claims = FactCheckClaimExtractor.Extract(lessonXml, fieldCatalog, skipStoryboardIds);
            if (claims.Statements.Count == 0)
                return FactCheckResult.Fail("No instructional text found in the lesson to evaluate.");

            // This runs after extraction, so a lesson with no statements reports that fact even
            // when references is null.
            if (references == null) throw new ArgumentNullException(nameof(references));
            string imageWarning;
            // Pictures are read from disk once here and reused by every batch request;
            // imageWarning is set when more were selected than can be sent.
            List<ReferenceImage> images = LoadReferenceImages(refFiles, out imageWarning);
            if (references.Documents.Count == 0 && images.Count == 0)
                return FactCheckResult.Fail("Nothing to check against. Tick this lesson's references in the Research panel, or add pictures to Quick Attachments.");

            string chosenModel = string.IsNullOrWhiteSpace(model) ? _defaultModelOrDeployment : model.Trim();
            // The key changes when the reference set's name, any document's kind, id or version,
            // or any image's content hash changes. Document entries are sorted, so "pdf:7:2" and
            // "pdf:3:1" always join as "pdf:3:1|pdf:7:2" whatever order the library gives; images
            // keep their selection order.
            string referenceKey = FactCheckClaimExtractor.Hash(references.Name + "\n" +
                string.Join("|", references.Documents.Select(doc => doc.Kind + ":" + doc.Id + ":" + doc.Version).OrderBy(x => x, StringComparer.Ordinal)) + "\n" +
                string.Join("|", images.Select(i => i.Hash)));
            // A null prompt hashes the same as an empty one, so the two share cache entries.
            string promptKey = FactCheckClaimExtractor.Hash(customPrompt ?? string.Empty);

            var warnings = new List<string>();
            if (!string.IsNullOrEmpty(imageWarning)) warnings.Add(imageWarning);

            // Passages per statement, in the library's order. A statement whose search hits nothing
            // is still judged - the model is expected to answer "unsupported" - but it can never
            // come back "supported", because there is no passage it could be pointing at.
            var evidence = new Dictionary<string, List<Passage>>(StringComparer.Ordinal);
            // A sorted set merges identical warnings coming from different searches and keeps
            // their order independent of which search finished first.
            var searchWarnings = new SortedSet<string>(StringComparer.Ordinal);
            // Counts completed searches; it is changed only while the evidence lock is held.
            int searched = 0;
            // Every statement gets its own task, but the semaphore lets only MaxParallelSearches
            // of them search at once; the rest wait in WaitAsync, which also observes the token.
            using (var gate = new SemaphoreSlim(MaxParallelSearches))
                await Task.WhenAll(claims.Statements.Select(async statement =>
                {
                    await gate.WaitAsync(token).ConfigureAwait(false);
                    try
                    {
                        var found = await FindEvidenceAsync(statement, references, searchWarnings, token).ConfigureAwait(false);
                        // Dictionary is not thread-safe, so the store and the progress counter
                        // share one lock. Progress is reported every BatchSize completions and
                        // once more when the last search finishes.
                        lock (evidence)
                        {
                            evidence[statement.Id] = found;
                            searched++;
                            if (searched % BatchSize == 0 || searched == claims.Statements.Count)
                                progress?.Report(string.Format("Finding evidence: {0} of {1} statements…", searched, claims.Statements.Count));
                        }
                    }
                    finally { gate.Release(); }
                })).ConfigureAwait(false);
            warnings.AddRange(searchWarnings);

            // Only statements the cache has never seen are sent to the model.
            var verdicts = new Dictionary<string, Verdict>(StringComparer.Ordinal);
            // Keeps each statement's cache key so that fresh verdicts can be stored later without
            // hashing again.
            var cacheKeys = new Dictionary<string, string>(StringComparer.Ordinal);
            var pending = new List<FactCheckStatement>();
            foreach (FactCheckStatement statement in claims.Statements)
            {
                // Every statement has an evidence entry here, because WhenAll has returned only
                // after each search task stored its list. The key covers each passage's source and
                // text in library order, so a changed passage, or the same passages in a new
                // order, gives a new key and the statement is judged again.
                string cacheKey = FactCheckClaimExtractor.Hash(statement.Key + "\n" + chosenModel + "\n" + referenceKey + "\n" +
                    promptKey + "\n" + string.Join("\n", evidence[statement.Id].Select(p => p.Source + "\n" + p.Text)));
                cacheKeys[statement.Id] = cacheKey;
                Verdict cached;
                if (VerdictCache.TryGetValue(cacheKey, out cached)) verdicts[statement.Id] = cached;
                else pending.Add(statement);
            }

            if (pending.Count > 0)
            {
                // Chunks the pending statements in order by index / BatchSize: 23 pending
                // statements become batches of 10, 10 and 3.
                List<List<FactCheckStatement>> batches = pending
                    .Select((s, i) => new { s, i })
                    .GroupBy(x => x.i / BatchSize)
                    .Select(g => g.Select(x => x.s).ToList())
                    .ToList();

                // Incremented only under the verdicts lock, so the reported batch count has no
                // gaps or repeats.
                int done = 0;
                progress?.Report(string.Format("Checking {0} statements in {1} batches…", pending.Count, batches.Count));

                // As with the searches, at most MaxParallelBatches requests run at once, and
                // waiting batches can be cancelled.
                using (var gate = new SemaphoreSlim(MaxParallelBatches))
                    await Task.WhenAll(batches.Select(async batch =>
                    {
                        await gate.WaitAsync(token).ConfigureAwait(false);
                        try
                        {
                            // The whole batch shares one prompt, so statements from several
                            // storyboards can be judged in the same request.
                            var result = await CheckBatchAsync(batch, claims, evidence, images, customPrompt, chosenModel, reasoningLevel, token)
                                .ConfigureAwait(false);
                            lock (verdicts)
                            {
                                // Several batches finish concurrently, so both the merge and the
                                // progress counter stay inside the lock.
                                foreach (var kv in result) verdicts[kv.Key] = kv.Value;
                                progress?.Report(string.Format("Checked {0} of {1} batches…", ++done, batches.Count));
                            }
                        }
                        catch (OperationCanceledException) { throw; }
                        catch (Exception ex)
                        {
                            // Any non-cancellation failure becomes a warning. The batch's
                            // statements get no verdict, so BuildReport shows them as not checked;
                            // cancellation was rethrown by the catch above so it is not reported
                            // as a failed batch.
                            lock (warnings) warnings.Add("A batch of " + batch.Count + " statements could not be checked: " + ex.Message);
                        }
                        finally { gate.Release(); }
                    })).ConfigureAwait(false);

                // Never cache a failure, or the next run would repeat it.
                foreach (FactCheckStatement statement in pending)
                {
                    Verdict verdict;
                    // A statement from a failed batch has no entry and is skipped. A verdict that
                    // Verify downgraded to unverified is still cached, because it is the model's
                    // real answer for exactly this evidence.
                    if (verdicts.TryGetValue(statement.Id, out verdict) && verdict.Classification != NotChecked)
                        VerdictCache[cacheKeys[statement.Id]] = verdict;
                }
            }

            return FactCheckResult.FromReport(BuildReport(claims, evidence, verdicts, warnings));
        }

        // Asks the library for passages matching the statement, then keeps what comes back in the
        // library's own order. The hits carry their page and section, which is what makes a
        // judgement checkable rather than merely plausible.
        private static async Task<List<Passage>> FindEvidenceAsync(
            FactCheckStatement statement, IReferenceSource references, ISet<string> warnings, CancellationToken token)
        {
            // MaxSummaryResults = 0 is passed for every search. A hit whose Origin is "derived" is
            // still marked IsSummary below, and the prompt labels such passages as summaries.
            ReferenceSearchResult result = await references.SearchAsync(
                new ReferenceQuery
                {
                    Text = SearchQuery(statement),
                    MaxResults = PassagesPerStatement,
                    MaxSummaryResults = 0
                }, token).ConfigureAwait(false);

            // Holds the caller's shared SortedSet, which several concurrent searches write to, so
            // every add happens under its lock.
            lock (warnings)
                foreach (string warning in result.Warnings) warnings.Add(warning);

            // Keeps the library's hit order, which feeds both the cache key and the P-numbering in
            // the prompt.
            return result.Hits.Select(hit => new Passage
            {
                Source = Citation(hit),
                Text = hit.Text,
                IsSummary = string.Equals(hit.Origin, "derived", StringComparison.Ordinal)
            }).ToList();
        }

        // Shown to the model and in the report, so the author can find the passage.
        public static string Citation(ReferenceHit hit)
        {
            // Builds text such as "Manual, page 12 · Safety › Meters · table" for a non-derived
            // table hit on page 12 in section "Safety > Meters". A blank title becomes
            // "Reference", a non-blank PageLabel is preferred over the numeric Page, and with
            // neither value no page part is added.
            var sb = new StringBuilder(string.IsNullOrWhiteSpace(hit.DocumentTitle) ? "Reference" : hit.DocumentTitle.Trim());
            string page = string.IsNullOrWhiteSpace(hit.PageLabel) ? hit.Page?.ToString(CultureInfo.InvariantCulture) : hit.PageLabel.Trim();
            if (page != null) sb.Append(", page ").Append(page);
            if (!string.IsNullOrWhiteSpace(hit.SectionPath)) sb.Append(" · ").Append(hit.SectionPath.Trim().Replace(" > ", " › "));
            bool described = string.Equals(hit.Origin, "derived", StringComparison.Ordinal);
            // Figure and symbol hits get a suffix only when derived, a table gets one either way,
            // an ocr hit always does, and any other kind gets none.
            switch (hit.Kind)
            {
                case "figure": if (described) sb.Append(" · figure description (AI-written)"); break;
                case "symbol": if (described) sb.Append(" · symbol description (AI-written)"); break;
                case "table": sb.Append(described ? " · table description (AI-written)" : " · table"); break;
                case "ocr": sb.Append(" · text read from a scanned page (AI)"); break;
            }
            return sb.ToString();
        }

        /// <summary>
        /// For example, "Set the meter to 10 V" in storyboard "Meters" is searched as "Set the
        /// meter to 10 V (Meters)"; a blank title leaves the text unchanged.
        /// </summary>
        private static string SearchQuery(FactCheckStatement statement)
        {
            // The storyboard title, when there is one, is added as a weak tie-break.
            return string.IsNullOrWhiteSpace(statement.StoryboardTitle)
                ? statement.Text
                : statement.Text + " (" + statement.StoryboardTitle.Trim() + ")";
        }

        // Up to two passes: the model sometimes drops a statement from a large batch, and retrying
        // only the missing ones is cheaper than failing the whole run.
        private async Task<Dictionary<string, Verdict>> CheckBatchAsync(
            List<FactCheckStatement> batch,
            FactCheckClaimSet claims,
            IDictionary<string, List<Passage>> evidence,
            List<ReferenceImage> images,
            string customPrompt,
            string model,
            ResponseReasoningEffortLevel reasoningLevel,
            CancellationToken token)
        {
            // Collects results across both attempts. The second attempt sends only the statements
            // the first reply left out, with a freshly built prompt whose passage numbering
            // restarts for that smaller set.
            var result = new Dictionary<string, Verdict>(StringComparer.Ordinal);
            List<FactCheckStatement> remaining = batch;
            for (int attempt = 0; attempt < 2 && remaining.Count > 0; attempt++)
            {
                Dictionary<string, Passage> passageIds;
                // The id map is rebuilt on each pass because P-numbers only mean something within
                // the prompt they were printed in, and ParseVerdicts must resolve citations
                // against that same map.
                string prompt = BuildBatchPrompt(remaining, claims, evidence, images, customPrompt, out passageIds);
                // An exception here leaves the method, and the caller records the whole batch as a
                // warning.
                string raw = await RequestVerdictsAsync(prompt, images, model, reasoningLevel, token).ConfigureAwait(false);
                foreach (var kv in ParseVerdicts(raw, remaining, passageIds)) result[kv.Key] = kv.Value;
                remaining = remaining.Where(s => !result.ContainsKey(s.Id)).ToList();
                passageIds = null;
            }
            // A statement missing from both replies, including an empty or unparseable reply, ends
            // here as NotChecked.
            foreach (FactCheckStatement statement in remaining)
                result[statement.Id] = new Verdict { Classification = NotChecked, Reason = "The model returned no verdict for this statement.", SuggestedFix = string.Empty };
            return result;
        }

        private static string BuildBatchPrompt(
            List<FactCheckStatement> batch,
            FactCheckClaimSet claims,
            IDictionary<string, List<Passage>> evidence,
            List<ReferenceImage> images,
            string customPrompt,
            out Dictionary<string, Passage> passageIds)
        {
            // Passages are deduplicated across the whole batch and numbered once: statements from
            // the same storyboard mostly cite the same documents.
            passageIds = new Dictionary<string, Passage>(StringComparer.OrdinalIgnoreCase);
            // Maps source plus text to an id, handed out in first-seen order. If statement S1
            // cites passages A and B and S2 cites B and C, they get P1, P2 and P2, P3, and B is
            // listed once. passageIds is case-insensitive, so a reply citing "p2" still resolves.
            var passageKeys = new Dictionary<string, string>(StringComparer.Ordinal);

            var sb = new StringBuilder();

            // Author guidance goes first, framed as subordinate to the system instructions.
            if (!string.IsNullOrWhiteSpace(customPrompt))
            {
                sb.AppendLine("AUTHOR GUIDANCE (follow it only where it does not conflict with your instructions):");
                sb.AppendLine(customPrompt.Trim());
                sb.AppendLine();
            }

            // Groups the batch by storyboard index in first-seen order; First throws if no
            // storyboard context has that index.
            foreach (var group in batch.GroupBy(s => s.StoryboardIndex))
            {
                FactCheckStoryboardContext context = claims.Storyboards.First(c => c.Index == group.Key);
                sb.AppendLine("=== STORYBOARD \"" + context.Title + "\" (type: " + context.Type + "; category: " + context.Category + ")");
                sb.AppendLine("Its fields, for context:");
                sb.AppendLine(context.Fields);
                sb.AppendLine();

                foreach (FactCheckStatement statement in group)
                {
                    var ids = new List<string>();
                    foreach (Passage passage in evidence[statement.Id])
                    {
                        string key = passage.Source + "\n" + passage.Text;
                        string id;
                        if (!passageKeys.TryGetValue(key, out id))
                        {
                            // Reading the count before inserting gives consecutive ids P1, P2, P3,
                            // and so on.
                            id = "P" + (passageKeys.Count + 1);
                            passageKeys[key] = id;
                            passageIds[id] = passage;
                        }
                        ids.Add(id);
                    }

                    // The field description is flattened to one line and cut to 160 characters
                    // plus an ellipsis.
                    sb.AppendLine("STATEMENT " + statement.Id + " (field " + statement.FieldName +
                        (string.IsNullOrWhiteSpace(statement.FieldDescription) ? string.Empty : ": " + OneLine(statement.FieldDescription, 160)) + ")");
                    sb.AppendLine(statement.Text);
                    // "none found" leaves the model nothing to quote. With Verify, such a
                    // statement cannot end up supported, inferred or contradicted.
                    sb.AppendLine("Evidence: " + (ids.Count == 0 ? "none found" : string.Join(", ", ids)));
                    sb.AppendLine();
                }
            }

            sb.AppendLine("=== EVIDENCE PASSAGES");
            // Each distinct passage is printed once under its id. Summaries are marked so the
            // instruction to prefer document passages can apply.
            foreach (var kv in passageIds)
            {
                sb.AppendLine("[" + kv.Key + "] " + kv.Value.Source + (kv.Value.IsSummary ? " (summary)" : string.Empty));
                sb.AppendLine(kv.Value.Text);
                sb.AppendLine();
            }
            if (passageIds.Count == 0) sb.AppendLine("(none)");

            // Image ids are added to passageIds as text-less IsImage entries, so Verify can
            // recognise an image citation. They never appear on any statement's Evidence line,
            // since the model may cite them for any statement.
            if (images.Count > 0)
            {
                sb.AppendLine();
                sb.AppendLine("=== REFERENCE IMAGES (attached after this text)");
                foreach (ReferenceImage image in images)
                {
                    sb.AppendLine("[" + image.Id + "] " + image.FileName);
                    passageIds[image.Id] = new Passage { Id = image.Id, Source = image.FileName, IsImage = true };
                }
            }
            return sb.ToString();
        }

        private async Task<string> RequestVerdictsAsync(
            string prompt, List<ReferenceImage> images, string model, ResponseReasoningEffortLevel reasoningLevel, CancellationToken token)
        {
            // Reuses the client cached for this model name.
            OpenAIResponseClient client = GetResponsesClient(model);

            // The prompt is the first part. Each image follows as a labelled text part and then
            // the image at high detail, with ids matching those listed in the prompt.
            var parts = new List<ResponseContentPart> { ResponseContentPart.CreateInputTextPart(prompt) };
            foreach (ReferenceImage image in images)
            {
                parts.Add(ResponseContentPart.CreateInputTextPart("Reference image " + image.Id + ": " + image.FileName));
                parts.Add(ResponseContentPart.CreateInputImagePart(BinaryData.FromBytes(image.Bytes, image.MediaType), ResponseImageDetailLevel.High));
            }
            var input = new List<ResponseItem> { ResponseItem.CreateUserMessageItem(parts) };

            // Asks for strict JSON-schema output, so the reply text should be an object with a
            // verdicts array shaped by VerdictSchema.
            var options = new ResponseCreationOptions { Instructions = Instructions };
            options.TextOptions = new ResponseTextOptions
            {
                TextFormat = ResponseTextFormat.CreateJsonSchemaFormat("fact_check_verdicts", BinaryData.FromString(VerdictSchema), null, true)
            };
            ReasoningHandler.MaybeAttachReasoning(model, options, reasoningLevel);

            OpenAIResponse response;
            try
            {
                // If the service rejects the reasoning options for this model, the request is
                // retried once without them; any other exception propagates to CheckBatchAsync.
                response = await client.CreateResponseAsync(input, options, token).ConfigureAwait(false);
            }
            catch (Exception ex) when (ReasoningHandler.LooksLikeReasoningUnsupported(ex))
            {
                options.ReasoningOptions = null;
                response = await client.CreateResponseAsync(input, options, token).ConfigureAwait(false);
            }

            // Concatenates the text of every message item's parts; output items that are not
            // messages are skipped.
            var sb = new StringBuilder();
            foreach (ResponseItem item in response.OutputItems ?? Enumerable.Empty<ResponseItem>())
            {
                var message = item as MessageResponseItem;
                if (message?.Content == null) continue;
                foreach (ResponseContentPart part in message.Content)
                    if (!string.IsNullOrEmpty(part?.Text)) sb.Append(part.Text);
            }
            return sb.ToString();
        }

        private static Dictionary<string, Verdict> ParseVerdicts(
            string raw, List<FactCheckStatement> batch, Dictionary<string, Passage> passageIds)
        {
            // Returns only the verdicts it can read. An empty reply, a missing verdicts array or
            // malformed JSON gives an empty map, which CheckBatchAsync treats as statements still
            // to retry.
            var result = new Dictionary<string, Verdict>(StringComparer.Ordinal);
            if (string.IsNullOrWhiteSpace(raw)) return result;

            var valid = new HashSet<string>(batch.Select(s => s.Id), StringComparer.Ordinal);
            try
            {
                using (var doc = JsonDocument.Parse(raw))
                {
                    JsonElement root = doc.RootElement;
                    JsonElement verdicts;
                    if (!root.TryGetProperty("verdicts", out verdicts) || verdicts.ValueKind != JsonValueKind.Array) return result;

                    foreach (JsonElement item in verdicts.EnumerateArray())
                    {
                        string id = GetString(item, "id");
                        // Ids outside this batch and repeated ids are ignored, so the first
                        // verdict for an id wins.
                        if (id == null || !valid.Contains(id) || result.ContainsKey(id)) continue;

                        var verdict = new Verdict
                        {
                            Classification = (GetString(item, "verdict") ?? Unsupported).Trim().ToLowerInvariant(),
                            Reason = GetString(item, "reason") ?? string.Empty,
                            SuggestedFix = GetString(item, "suggestedFix") ?? string.Empty
                        };
                        JsonElement evidence;
                        if (item.TryGetProperty("evidence", out evidence) && evidence.ValueKind == JsonValueKind.Array)
                        {
                            foreach (JsonElement e in evidence.EnumerateArray())
                            {
                                // Entries with blank quotes are dropped. Passage ids are trimmed
                                // and stripped of square brackets, so " [P3] " becomes "P3".
                                string quote = GetString(e, "quote");
                                if (string.IsNullOrWhiteSpace(quote)) continue;
                                verdict.Evidence.Add(Tuple.Create(
                                    (GetString(e, "passage") ?? string.Empty).Trim().Trim('[', ']'), quote.Trim()));
                            }
                        }
                        Verify(verdict, passageIds);
                        result[id] = verdict;
                    }
                }
            }
            catch (JsonException) { }
            return result;
        }

        // Downgrades a verdict the evidence does not support rather than letting it through.
        private static void Verify(Verdict verdict, Dictionary<string, Passage> passageIds)
        {
            // Only verdicts that claim something about the evidence are checked; every other
            // classification simply loses its evidence entries.
            if (verdict.Classification != Supported && verdict.Classification != Inferred && verdict.Classification != Contradicted)
            {
                verdict.Evidence.Clear();
                return;
            }

            var found = new List<Tuple<string, string>>();
            // Starts as an empty string when there are no entries, so a claim with no quote fails,
            // and as null when there are entries to check. It becomes the first quote that matches
            // nothing.
            string bad = verdict.Evidence.Count == 0 ? string.Empty : null;
            foreach (Tuple<string, string> entry in verdict.Evidence)
            {
                Passage cited;
                // Points at a picture: a picture cannot be word-matched, and the model is reading
                // it, so there is nothing else to check it against.
                if (passageIds.TryGetValue(entry.Item1, out cited) && cited.IsImage)
                {
                    found.Add(Tuple.Create(cited.Source + " (image, as described by the model)", entry.Item2));
                    continue;
                }
                // A quote is accepted from the cited passage, or failing that from any text
                // passage in this prompt, and the entry is rewritten to that passage's source. A
                // quote cited to P2 but found only in P5 is shown under P5's citation; an unknown
                // id falls straight to the full search.
                Passage source = cited != null && FactCheckVerification.QuoteFound(entry.Item2, cited.Text)
                    ? cited
                    : passageIds.Values.FirstOrDefault(p => !p.IsImage && FactCheckVerification.QuoteFound(entry.Item2, p.Text));
                // One unmatched quote fails the whole verdict, even when its other quotes matched.
                if (source == null) { bad = entry.Item2; break; }
                found.Add(Tuple.Create(source.Source, entry.Item2));
            }

            // When every entry matched, Item1 changes from a passage id to a readable citation.
            if (bad == null) { verdict.Evidence = found; return; }

            // Contradicted verdicts are downgraded to unverified too. The model's own reason is
            // kept after the explanation.
            string said = verdict.Classification;
            verdict.Classification = Unverified;
            verdict.Reason = bad.Length == 0
                ? "The model judged this " + said + " but gave no quote, so it cannot be shown and is not counted as supported. " + verdict.Reason
                : "The model judged this " + said + ", but this quote is not in the source passages, so it is not counted as supported: “" + bad + "”. Look for the quoted words in the document (Read full text). " + verdict.Reason;
            verdict.Evidence = new List<Tuple<string, string>>();
        }

        private static FactCheckerReport BuildReport(
            FactCheckClaimSet claims,
            IDictionary<string, List<Passage>> evidence,
            IDictionary<string, Verdict> verdicts,
            List<string> warnings)
        {
            // The caller's warnings list is reused, and this method appends to it.
            var report = new FactCheckerReport
            {
                summary = new FactCheckerReport.Summary { totalCandidates = claims.Statements.Count },
                items = new List<FactCheckerReport.Item>(),
                missingInfo = new List<FactCheckerReport.MissingInfo>(),
                warnings = warnings ?? new List<string>()
            };

            // Counts statements with a real verdict and at least one passage found, whatever that
            // verdict is.
            int cited = 0;
            foreach (FactCheckStatement statement in claims.Statements)
            {
                Verdict verdict;
                if (!verdicts.TryGetValue(statement.Id, out verdict))
                    verdict = new Verdict { Classification = NotChecked, Reason = "This statement could not be checked.", SuggestedFix = string.Empty };

                bool counted = verdict.Classification != NotAClaim && verdict.Classification != NotChecked;
                if (counted && evidence[statement.Id].Count > 0) cited++;

                switch (verdict.Classification)
                {
                    case Supported: report.summary.supported++; break;
                    case Inferred: report.summary.inferred++; break;
                    case Contradicted: report.summary.contradicted++; break;
                    case Unverified: report.summary.unverified++; break;
                    case NotAClaim: report.summary.skippedNonFactual++; break;
                    case NotChecked: report.summary.notChecked++; break;
                    // Unsupported, and any label outside the known set, lands in this bucket.
                    default: report.summary.unsupported++; break;
                }

                report.items.Add(new FactCheckerReport.Item
                {
                    claim = statement.Text,
                    check = counted,
                    classification = verdict.Classification == NotAClaim ? "skipped" : verdict.Classification == NotChecked ? "not checked" : verdict.Classification,
                    evidence = verdict.Evidence.Select(e => "“" + e.Item2 + "”" + Environment.NewLine + "— " + e.Item1).ToList(),
                    notes = verdict.Reason,
                    sourcePath = string.Join("; ", statement.Locations)
                });

                // A missingInfo entry is written only when the model supplied a non-blank fix.
                if (verdict.Classification == Unsupported || verdict.Classification == Contradicted)
                {
                    if (!string.IsNullOrWhiteSpace(verdict.SuggestedFix))
                        report.missingInfo.Add(new FactCheckerReport.MissingInfo
                        {
                            claim = statement.Text,
                            whyMissing = verdict.Classification == Contradicted ? "contradicted by the sources" : "not found in the sources",
                            suggestedFix = verdict.SuggestedFix
                        });
                }
            }

            // Skipped and not-checked statements stay out of the denominator.
            report.summary.checkedClaims = report.summary.supported + report.summary.inferred +
                report.summary.unsupported + report.summary.contradicted + report.summary.unverified;
            report.summary.withEvidence = cited;
            // For 6 supported, 2 inferred, 1 unsupported and 1 unverified, the score is 100 × 8 /
            // 10 = 80.0; it is null when nothing was checked.
            report.score = report.summary.checkedClaims != 0
                ? Math.Round(100d * (report.summary.supported + report.summary.inferred) / report.summary.checkedClaims, 1)
                : (double?)null;
            report.scoreMethod = "Computed by Scribe: supported and inferred = 1, unsupported, unverified and contradicted = 0, over the checked statements.";

            // The skipped-storyboard count comes from the extractor; a warning is added only when
            // it is positive.
            if (claims.SkippedStoryboards > 0)
                report.warnings.Add(claims.SkippedStoryboards + " deleted storyboard(s) not in any lesson map were left out.");
            if (report.summary.notChecked > 0)
                report.warnings.Add(report.summary.notChecked + " statement(s) could not be checked and are not in the score.");

            return report;
        }

        private OpenAIResponseClient GetResponsesClient(string modelOrDeployment)
        {
            // A blank name falls back to the default, and names are trimmed. The lock is held
            // while creating, so two batches for the same model share a single client.
            string key = string.IsNullOrWhiteSpace(modelOrDeployment) ? _defaultModelOrDeployment : modelOrDeployment.Trim();
            lock (_responsesByKey)
            {
                OpenAIResponseClient client;
                if (!_responsesByKey.TryGetValue(key, out client))
                {
                    client = _session.GetResponsesClient(key);
                    _responsesByKey[key] = client;
                }
                return client;
            }
        }

        private static string GetString(JsonElement item, string name)
        {
            JsonElement value;
            // Missing properties and non-string values, such as numbers or JSON null, both count
            // as absent.
            return item.TryGetProperty(name, out value) && value.ValueKind == JsonValueKind.String ? value.GetString() : null;
        }

        private static string Truncate(string s, int max)
        {
            // Null becomes empty. A longer string is cut to max characters plus "…", so the result
            // can be max + 1 characters long.
            return string.IsNullOrEmpty(s) || s.Length <= max ? s ?? string.Empty : s.Substring(0, max) + "…";
        }

        private static string OneLine(string s, int max) =>
            Truncate(Regex.Replace(s ?? string.Empty, @"\s+", " ").Trim(), max);

        // The author's picture library, limited to what an API call can usefully carry.
        private const int MaxReferenceImages = 6;

        private static List<ReferenceImage> LoadReferenceImages(IEnumerable<UploadedAssistantFile> refFiles, out string warning)
        {
            warning = null;
            var images = new List<ReferenceImage>();
            // Only selected image files with a path that exists on disk at this moment are
            // considered.
            List<UploadedAssistantFile> selected = (refFiles ?? Enumerable.Empty<UploadedAssistantFile>())
                .Where(f => f != null && f.IsSelected && f.IsImage && !string.IsNullOrWhiteSpace(f.LocalPath) && File.Exists(f.LocalPath))
                .ToList();

            // An unreadable file is skipped without a warning. Ids come from images.Count, so they
            // stay consecutive (I1, I2, ...) even when one is skipped.
            foreach (UploadedAssistantFile file in selected.Take(MaxReferenceImages))
            {
                byte[] bytes;
                try { bytes = File.ReadAllBytes(file.LocalPath); }
                catch (Exception) { continue; }
                images.Add(new ReferenceImage
                {
                    Id = "I" + (images.Count + 1),
                    FileName = string.IsNullOrWhiteSpace(file.FileName) ? Path.GetFileName(file.LocalPath) : file.FileName,
                    Bytes = bytes,
                    MediaType = string.IsNullOrWhiteSpace(file.MimeType) ? ImageMediaType(file.LocalPath) : file.MimeType,
                    Hash = FactCheckClaimExtractor.Hash(Convert.ToBase64String(bytes))
                });
            }

            // The warning counts the selected files, not the number that were actually read.
            if (selected.Count > MaxReferenceImages)
                warning = "Only the first " + MaxReferenceImages + " of " + selected.Count + " selected reference images were used.";

            return images;
        }

        private static string ImageMediaType(string path)
        {
            // Used only when the file has no MIME type; unknown or missing extensions fall back to
            // image/png.
            switch ((Path.GetExtension(path) ?? string.Empty).ToLowerInvariant())
            {
                case ".jpg": case ".jpeg": return "image/jpeg";
                case ".gif": return "image/gif";
                case ".webp": return "image/webp";
                default: return "image/png";
            }
        }

        /// <summary>
        /// Source is the citation shown to the model and in the report. Image entries have an Id
        /// and no Text, and Verify leaves them out of text matching.
        /// </summary>
        private sealed class Passage
        {
            public string Id { get; set; }
            public string Source { get; set; }
            public string Text { get; set; }
            public bool IsSummary { get; set; }
            public bool IsImage { get; set; }
        }

        /// <summary>
        /// Id runs I1, I2, ... in load order, and Hash feeds the reference key and so the verdict
        /// cache.
        /// </summary>
        private sealed class ReferenceImage
        {
            public string Id { get; set; }
            public string FileName { get; set; }
            public byte[] Bytes { get; set; }
            public string MediaType { get; set; }
            public string Hash { get; set; }
        }

        /// <summary>
        /// After parsing, each Evidence pair is (passage id, quote); after Verify it is (citation,
        /// quote), or the list is empty.
        /// </summary>
        private sealed class Verdict
        {
            public string Classification { get; set; }
            public string Reason { get; set; }
            public string SuggestedFix { get; set; }
            public List<Tuple<string, string>> Evidence { get; set; } = new List<Tuple<string, string>>();
        }

        # region Field catalog

        /// <summary>
        /// Builds the field catalog from the storyboard layout summaries and the common layout,
        /// recording each property's control type and description.
        /// </summary>
        public static FactCheckFieldCatalog BuildFieldCatalog(
            IDictionary<string, LayoutSummary> layoutsBySbType,
            CommonLayoutSummary commonLayout)
        {
            // Storyboard and child properties are registered per storyboard type under their leaf
            // name, and common-layout properties through AddCommonField. Null maps and lists are
            // treated as empty.
            var catalog = new FactCheckFieldCatalog();

            if (layoutsBySbType != null)
            {
                foreach (KeyValuePair<string, LayoutSummary> pair in layoutsBySbType)
                {
                    LayoutSummary layout = pair.Value;
                    if (layout == null) continue;

                    foreach (KeyValuePair<string, LayoutPropertySummary> prop in layout.properties ?? new Dictionary<string, LayoutPropertySummary>())
                        catalog.AddStoryboardField(pair.Key, LastSegment(prop.Key), prop.Value?.controlType, prop.Value?.description);

                    if (layout.children?.items != null)
                        foreach (LayoutChildKindSummary kind in layout.children.items.Values)
                            foreach (KeyValuePair<string, LayoutPropertySummary> prop in kind?.properties ?? new Dictionary<string, LayoutPropertySummary>())
                                catalog.AddChildField(pair.Key, LastSegment(prop.Key), prop.Value?.controlType, prop.Value?.description);
                }
            }

            if (commonLayout != null)
            {
                foreach (PropertyDefinition prop in commonLayout.properties ?? new List<PropertyDefinition>())
                    catalog.AddCommonField(prop.propertyName, prop.controlType, prop.description);

                foreach (ChildElementCollectionDefinition collection in commonLayout.childElementCollections ?? new List<ChildElementCollectionDefinition>())
                    foreach (ChildElementDefinition child in collection.children ?? new List<ChildElementDefinition>())
                        foreach (PropertyDefinition prop in child.properties ?? new List<PropertyDefinition>())
                            catalog.AddCommonField(prop.propertyName, prop.controlType, prop.description);
            }

            return catalog;
        }

        // Keys are dotted paths ("answers.answer.answerText"); the leaf is the field name.
        private static string LastSegment(string key)
        {
            // Null or empty is returned as is, and a key with no dot, such as "answerText", is
            // returned whole.
            if (string.IsNullOrEmpty(key)) return key;
            int dot = key.LastIndexOf('.');
            return dot >= 0 ? key.Substring(dot + 1) : key;
        }

        # endregion
        # region Prompts and schema

        /// <summary>
        /// Every field is required and no extra fields are allowed, so a strict reply carries all
        /// five per verdict, though reason and suggestedFix can be empty. The enum leaves out
        /// unverified and not_checked, which only the code assigns.
        /// </summary>
        private const string VerdictSchema = @"{
  ""type"": ""object"",
  ""additionalProperties"": false,
  ""required"": [""verdicts""],
  ""properties"": {
    ""verdicts"": {
      ""type"": ""array"",
      ""items"": {
        ""type"": ""object"",
        ""additionalProperties"": false,
        ""required"": [""id"", ""verdict"", ""evidence"", ""reason"", ""suggestedFix""],
        ""properties"": {
          ""id"": { ""type"": ""string"" },
          ""verdict"": { ""type"": ""string"", ""enum"": [""supported"", ""inferred"", ""unsupported"", ""contradicted"", ""not_a_claim""] },
          ""evidence"": {
            ""type"": ""array"",
            ""items"": {
              ""type"": ""object"",
              ""additionalProperties"": false,
              ""required"": [""passage"", ""quote""],
              ""properties"": {
                ""passage"": { ""type"": ""string"" },
                ""quote"": { ""type"": ""string"" }
              }
            }
          },
          ""reason"": { ""type"": ""string"" },
          ""suggestedFix"": { ""type"": ""string"" }
        }
      }
    }
  }
}";

        /// <summary>
        /// Sent as the instructions of every request. Its word-for-word quoting rule matters
        /// because Verify downgrades any supported, inferred or contradicted verdict whose quote
        /// cannot be matched in a listed passage.
        /// </summary>
        private const string Instructions =
"You check statements from an instructional lesson against reference evidence. Judge each statement only against the evidence passages listed for it; do not use outside knowledge.\n" +
"\n" +
"Verdicts:\n" +
"- supported: a passage states it.\n" +
"- inferred: it follows directly from what the passages state, without outside facts.\n" +
"- contradicted: a passage states something incompatible with it.\n" +
"- unsupported: the passages neither state nor contradict it.\n" +
"- not_a_claim: it asserts no checkable fact about the subject: a direction to the learner, a question, a transition or encouragement; a statement about the lesson itself (its length, scope, objectives, structure, or what the learner will do or learn); or an answer option or feedback that the storyboard's own fields mark as incorrect (for example a response whose ...correct field is false, or a distractor), which is wrong on purpose.\n" +
"\n" +
"For supported, inferred and contradicted: add evidence entries, each with a passage id (for example P3) and a quote from that passage copied word for word. A statement with several parts (for example several rules in one sentence) needs one entry per part, up to four; every part must be shown. Passages are extracted from documents and may run two columns together line by line; copy the words of the relevant sentence in order and leave out the other column's words, or use ... between parts. Otherwise leave evidence empty.\n" +
"reason: one short sentence. suggestedFix: for unsupported or contradicted, how to correct the statement or what source material to add; otherwise empty.\n" +
"A passage marked (summary) is a model-written summary of the documents, not a source document; prefer document passages when both apply.\n" +
"Reference images (I1, I2, ...) may be attached by the author. An image can be evidence: set passage to its id and quote to a short, literal description of what the image plainly shows that supports or contradicts the statement (for example \"the red lead is in the terminal labeled V with the ohm symbol\"). Use an image only for what it clearly shows; prefer a document passage when one states the same thing.\n" +
"Return one verdict for every statement id, and no others.";

        #endregion
    }
}
