using System;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using ImpressionScribe.AI;
using Impression.References.Pipe;

namespace ImpressionScribe.AI.OpenAI;

// Turns the pictures of a document region into text, one call per picture.
//
// The text becomes the picture's replacement in the text the pipeline receives, so it is what
// search and grounding see instead of the picture itself. The prompt therefore asks
// for the picture's content rather than for marks: labels and their values, how the parts are arranged
// and connected, and what a display reads.
//
// Up to three pictures are described at once. Each picture is its own conversation, so an error in
// one is reported against that picture.
public sealed class FigureDescriber
{
    /// <summary>
    /// Cap on calls in flight for one DescribeAsync; the semaphore below enforces it.
    /// </summary>
    public const int Parallel = 3;

    public const string Instructions =
@"You turn one picture from a technical document into text. The text replaces the picture when people search the document and when training material is checked against it, so it must say what the picture shows and nothing else.
- Read every label, value, unit, reading and callout exactly as printed, and say what each one points to.
- Say how things are arranged and connected: which part connects to which, positions of switches and controls, what a display shows, the direction of arrows, the order of numbered steps.
- Use the document's own names for parts and controls; the text printed in the picture is given and is correct.
- Do not add knowledge the picture does not show, and do not guess at parts you cannot read; write [unreadable] there.
- Write plain text: short paragraphs or lines. No Markdown headings, no introduction such as ""The image shows"".";

    // What one picture asks for, by what it is.
    //
    // A table is read row by row: cells separated by pipes keep every value where it was printed,
    // and a description that rewrites a table loses the one value a reader came for. A symbol or
    // icon is named, because the surrounding text already explains what it means. A page is read
    // as the text it carries.
    public static string KindInstructions(string kind)
    {
        // A null or unknown kind falls to the figure wording; matching ignores case.
        switch ((kind ?? string.Empty).ToLowerInvariant())
        {
            case "table":
                return @"This picture is a table. Transcribe it as a text table: one row per line, cells separated by "" | "", the header row first. Keep every row and every value; do not summarize. A symbol in a cell is named in square brackets, for example [battery symbol].";
            case "symbol":
                return @"This picture is a symbol or icon printed in the text. Give its usual name in a few words (for example ""battery indicator"" or ""continuity beeper symbol""), using the surrounding text to choose the name. Write only the name.";
            case "page":
                return "This picture is a whole page (scanned, or printed sideways). Write all of its text in reading order, then describe any drawings on it as above.";
            default:
                return "This picture is a figure (a drawing, photograph or diagram). Describe it as above, from the most important part to the details.";
        }
    }


    /// <summary>
    /// Set once in the constructor and never null afterwards.
    /// </summary>
    private readonly IFigureVisionModel _model;

    public FigureDescriber(IFigureVisionModel model)
    {
        _model = model ?? throw new System.ArgumentNullException(nameof(model));
    }

    // The cancellation source for requests in flight; Cancel trips it and Resume replaces it.
    private volatile CancellationTokenSource _stop = new CancellationTokenSource();

    // The message of the exception thrown when a request was stopped by Cancel.
    public const string Cancelled = "cancelled";


    // Describes every picture. A picture that could not be described carries an error instead of
    // text, and the rest are still returned.
    public async Task<DescribeFiguresResponse> DescribeAsync(DescribeFiguresRequest request, CancellationToken token)
    {
        var response = new DescribeFiguresResponse
        {
            Provider = _model.Provider,
            Model = _model.Model
        };

        // A null request or null list yields an empty Descriptions list rather than an error.
        var figures = request?.Figures ?? new System.Collections.Generic.List<FigureToDescribe>();

        // Every picture gets a result, even if it carries no picture or its call fails. The results
        // keep the pictures' order, so the attached lists match what was sent.
        var results = new FigureDescription[figures.Count];

        // Taken once so this call keeps the source it started with even if Resume swaps _stop
        // during the run.
        var stop = _stop;

        // A Cancel not yet followed by Resume refuses new work at once instead of starting tasks
        // that would be cancelled.
        if (stop.IsCancellationRequested)
        {
            throw new System.InvalidOperationException(Cancelled);
        }
        // Either the caller's token or Cancel stops every picture; the linked source is disposed
        // when all work ends.
        using (var linked = CancellationTokenSource.CreateLinkedTokenSource(token, stop.Token))
        using (var gate = new SemaphoreSlim(Parallel))
        {
            var run = linked.Token;

            var work = figures
                .Select((figure, index) => Task.Run(async () =>
                {
                    // Waiting on the gate with the run token lets queued pictures give up as soon
                    // as a stop arrives.
                    await gate.WaitAsync(run).ConfigureAwait(false);

                    try
                    {
                        // Each task writes only its own slot, so the array needs no lock and keeps
                        // the input order.
                        results[index] = await DescribeOneAsync(request, figure, run).ConfigureAwait(false);
                    }
                    finally
                    {
                        // Released in finally so a failed or cancelled call never starves the
                        // queued pictures.
                        gate.Release();
                    }
                }, run))
                .ToArray();

            try
            {
                // Per-picture failures are caught in DescribeOneAsync, so only cancellation
                // reaches here.
                await Task.WhenAll(work).ConfigureAwait(false);
            }
            catch (OperationCanceledException) when (stop.IsCancellationRequested && !token.IsCancellationRequested)
            {
                // Stopped by Cancel rather than by the caller's token.
                throw new System.InvalidOperationException(Cancelled);
            }
        }

        // A slot stays null when its task was cancelled before running, but cancellation throws
        // first, so returned lists are full.
        response.Descriptions = results.ToList();

        return response;
    }

    // Stops the requests in flight.
    public void Cancel()
    {
        // Affects only runs that took this source; Resume must be called before the next
        // DescribeAsync.
        _stop.Cancel();
    }


    // Arms the next request after a Cancel, because a CancellationTokenSource stays cancelled.
    public void Resume()
    {
        // Replacing only a tripped source keeps in-flight runs on a live source bound to the
        // current one.
        if (_stop.IsCancellationRequested)
        {
            _stop = new CancellationTokenSource();
        }
    }


    // One model call for one picture.
    //
    // An error is reported on the picture's result and the others carry on.
    private async Task<FigureDescription> DescribeOneAsync(DescribeFiguresRequest request, FigureToDescribe figure, CancellationToken token)
    {
        var result = new FigureDescription
        {
            Id = figure.Id
        };

        byte[] png;

        try
        {
            // Null or bad base64 both become "no picture", so the model is never called with empty
            // bytes.
            png = System.Convert.FromBase64String(figure.PngBase64 ?? string.Empty);
        }
        catch (System.FormatException)
        {
            png = null;
        }

        if (png == null || png.Length == 0)
        {
            result.Error = "No picture was sent.";

            return result;
        }

        try
        {
            // The general instructions and the kind's wording share one system prompt, separated
            // by a blank line.
            var text = await _model.DescribeAsync(Instructions + "\n\n" + KindInstructions(figure.Kind), FigureText(request, figure), png, token).ConfigureAwait(false);

            text = (text ?? string.Empty).Trim();

            // Whitespace-only replies count as no description rather than empty text.
            if (text.Length == 0)
            {
                result.Error = "The model returned no description.";
            }
            else
            {
                result.Text = text;
            }
        }
        catch (OperationCanceledException)
        {
            // Rethrown so a stop ends the whole run instead of becoming one picture's error
            // message.
            throw;
        }
        catch (System.Exception ex)
        {
            // Any other failure stays on this picture; the others continue.
            result.Error = ex.Message;
        }

        return result;
    }

    // The text sent with one picture: what the document says about it, and the text printed inside
    // it, which keeps the description to the labels the picture actually has.
    public static string FigureText(DescribeFiguresRequest request, FigureToDescribe figure)
    {
        var sb = new System.Text.StringBuilder();

        // Always present so the model has a title even when the document has none.
        sb.Append("Document: ").AppendLine(string.IsNullOrWhiteSpace(request?.DocumentTitle) ? "(untitled)" : request.DocumentTitle);

        if (!string.IsNullOrWhiteSpace(figure.Page))
        {
            sb.Append("Page: ").AppendLine(figure.Page);
        }

        if (!string.IsNullOrWhiteSpace(figure.Caption))
        {
            sb.Append("Caption: ").AppendLine(figure.Caption);
        }

        if (!string.IsNullOrWhiteSpace(figure.PrintedText))
        {
            sb.AppendLine("Text printed in the picture (read from the document, in no particular order):");
            // Clipped to 4000 characters, with an ellipsis marking the cut, to bound prompt size.
            sb.AppendLine(Clip(figure.PrintedText!, 4000));
        }

        if (!string.IsNullOrWhiteSpace(figure.Context))
        {
            sb.AppendLine("Text around the picture in the document:");
            // Context gets a smaller 2500-character budget than printed text.
            sb.AppendLine(Clip(figure.Context!, 2500));
        }

        return sb.ToString().TrimEnd();
    }

    private static string Clip(string text, int max)
    {
        if (text.Length > max)
        {
            // For max 4000, a 5000-character text becomes 4000 characters plus one ellipsis.
            return text.Substring(0, max) + "…";
        }

        return text;
    }
}
