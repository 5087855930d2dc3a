/*
 * Sends one picture with its accompanying text to the session's responses client and returns the
 * reply as plain text, serving FigureDescriber once per picture. Reasoning effort is attached when
 * the model takes it, and a failure that looks like unsupported reasoning is retried once without
 * it.
 */
using System.Linq;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using global::OpenAI.Responses;
using ImpressionScribe.AI;

namespace ImpressionScribe.AI.OpenAI;

// The same model class as the chat and the fact checker, asked with a picture attached.
public sealed class OpenAiFigureVisionModel : IFigureVisionModel
{
    private readonly IAiSession _session;


    public OpenAiFigureVisionModel(IAiSession session, string model)
    {
        _session = session ?? throw new System.ArgumentNullException(nameof(session));

        // A blank model name falls back to the session's default; any other name is trimmed.
        Model = string.IsNullOrWhiteSpace(model)
            ? session.DefaultModelOrDeployment
            : model.Trim();
    }


    /// <summary>
    /// Falls back to "OpenAI" when the session reports no provider kind.
    /// </summary>
    public string Provider => _session.ProviderKind ?? "OpenAI";

    public string Model { get; }


    public async Task<string> DescribeAsync(string instructions, string text, byte[] png, CancellationToken token)
    {
        var client = _session.GetResponsesClient(Model);

        // The text comes before the picture.
        var content = new System.Collections.Generic.List<ResponseContentPart>
        {
            ResponseContentPart.CreateInputTextPart(text),
            ResponseContentPart.CreateInputImagePart(System.BinaryData.FromBytes(png, "image/png"), ResponseImageDetailLevel.High)
        };

        var input = new System.Collections.Generic.List<ResponseItem>
        {
            ResponseItem.CreateUserMessageItem(content)
        };

        // No text format is set, so the reply is free text rather than JSON.
        var options = new ResponseCreationOptions
        {
            Instructions = instructions
        };

        ReasoningHandler.MaybeAttachReasoning(Model, options, ResponseReasoningEffortLevel.Medium);

        OpenAIResponse response;
        try
        {
            response = (await client.CreateResponseAsync(input, options, token).ConfigureAwait(false)).Value;
        }
        catch (System.Exception ex) when (ReasoningHandler.LooksLikeReasoningUnsupported(ex))
        {
            // A second failure propagates; FigureDescriber records its message as that picture's
            // error.
            options.ReasoningOptions = null;
            response = (await client.CreateResponseAsync(input, options, token).ConfigureAwait(false)).Value;
        }

        var sb = new StringBuilder();

        // Only message items contribute text, and their text parts are joined in order.
        foreach (var item in response.OutputItems ?? Enumerable.Empty<ResponseItem>())
        {
            if (item is MessageResponseItem message && message.Content != null)
            {
                foreach (var part in message.Content)
                {
                    if (!string.IsNullOrEmpty(part?.Text))
                    {
                        sb.Append(part.Text);
                    }
                }
            }
        }

        // An empty string here makes FigureDescriber report that no description was returned.
        return sb.ToString();
    }
}
