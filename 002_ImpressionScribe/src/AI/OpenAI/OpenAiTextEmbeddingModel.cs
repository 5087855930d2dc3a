using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using OpenAI.Embeddings;

namespace ImpressionScribe.AI.OpenAI;

/// <summary>
/// Text embeddings on the OpenAI model connection - the same session and provider kind the
/// chat and image services use.
/// </summary>
public sealed class OpenAiTextEmbeddingModel : ITextEmbeddingModel
{
    /// <summary>
    /// The embedding model used when none is given.
    /// </summary>
    public const string DefaultModel = "text-embedding-3-large";

    private readonly OpenAiSession _session;

    public OpenAiTextEmbeddingModel(OpenAiSession session, string model = DefaultModel)
    {
        _session = session ?? throw new ArgumentNullException(nameof(session));
        // A blank model name falls back to the default.
        Model = string.IsNullOrWhiteSpace(model) ? DefaultModel : model.Trim();
    }

    /// <summary>
    /// Falls back to OpenAI when the session names no provider kind.
    /// </summary>
    public string Provider => _session.ProviderKind ?? "OpenAI";

    public string Model { get; }

    public async Task<float[][]> EmbedAsync(IList<string> texts, CancellationToken token)
    {
        var client = _session.RootClient.GetEmbeddingClient(Model);
        // A blank input fails the whole request; overlong inputs are cut.
        var inputs = texts.Select(t => string.IsNullOrEmpty(t) ? " " : t.Length > 24000 ? t.Substring(0, 24000) : t).ToList();
        var result = await client.GenerateEmbeddingsAsync(inputs, cancellationToken: token).ConfigureAwait(false);
        // Results are sorted by their index so output i always belongs to input i, whatever order
        // the service returns them in.
        return result.Value.OrderBy(e => e.Index).Select(e => e.ToFloats().ToArray()).ToArray();
    }
}
