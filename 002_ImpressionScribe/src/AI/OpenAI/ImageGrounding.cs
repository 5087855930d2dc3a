using System.Text;

namespace ImpressionScribe.AI.OpenAI;

// Everything the reference documents say about the equipment or subject a picture is meant to show,
// gathered for the picture requests: short facts the drawn figure has to agree with, and possibly one
// figure from the documents themselves to be used as the picture's reference image.
public sealed class ImageGrounding
{
    // Why nothing grounded the request.
    public static ImageGrounding Nothing(string why)
        => new() { NothingUsed = why };


    // The explanation when nothing grounded the request.
    public string? NothingUsed { get; private set; }


    // Sentences from the references about the equipment or subject: each one line in the prompt.
    public System.Collections.Generic.List<string> Facts { get; } = new();


    // Reference image for the picture, where it came from, and why none was used
    // when one might have been expected.
    public byte[]? Picture { get; set; }
    /// <summary>
    /// Describes where Picture came from; read only by Summary when Picture is set.
    /// </summary>
    public string? PictureSource { get; set; }
    public string? PictureNotUsed { get; set; }


    /// <summary>
    /// PictureNotUsed and NothingUsed do not count; only facts or an image make it non-empty.
    /// </summary>
    public bool IsEmpty => Facts.Count == 0 && Picture == null;


    // The same facts without the reference image. None when nothing but the image was there.
    public ImageGrounding WithoutPicture()
    {
        // Nothing to drop, so the same instance is returned.
        if (Picture == null)
        {
            return this;
        }

        var facts = new ImageGrounding();
        facts.Facts.AddRange(Facts);

        // Returns the shared None rather than a new empty instance, so no explanation text is
        // carried over.
        return facts.IsEmpty ? None : facts;
    }


    // The facts and the reference image as the text at the end of a picture request's instructions. The
    // image itself is attached separately by the request; pictureIndexText names it.
    public string PromptSection(string pictureIndexText)
    {
        // An empty grounding adds nothing to the prompt.
        if (IsEmpty)
        {
            return string.Empty;
        }

        var sb = new StringBuilder();

        sb.AppendLine();

        if (Facts.Count > 0)
        {
            sb.AppendLine("Facts from the reference documents for this equipment or subject. The picture must agree with them; where it shows markings, labels or controls they cover, show them exactly as quoted (spelling, order, position):");

            foreach (var fact in Facts)
            {
                sb.AppendLine("- " + fact);
            }
        }

        // The image line is written only when the caller names the image; without a name it would
        // point at nothing.
        if (Picture != null && !string.IsNullOrEmpty(pictureIndexText))
        {
            // The name's first letter is capitalised because it starts a sentence, for example
            // "the second image" becomes "The second image".
            sb.AppendLine(char.ToUpperInvariant(pictureIndexText[0]) + pictureIndexText.Substring(1) +
                          " is a figure from the reference documents showing the real equipment or subject. Match its appearance: shape, layout, controls, markings and colours. Draw the new picture the description asks for; do not copy the figure's callout numbers, leader lines, caption, figure number, border or page artwork.");
        }

        return sb.ToString();
    }

    public ImageGrounding()
    {
    }


    // The grounding with nothing in it, for callers that pass an argument they do not need.
    public static readonly ImageGrounding None = new();


    // A one-line account of what was grounded; null when nothing reached the request.
    public string? Summary
    {
        get
        {
            if (IsEmpty)
            {
                return null;
            }

            var parts = new System.Collections.Generic.List<string>();

            if (Facts.Count > 0)
            {
                parts.Add(Facts.Count.ToString() + (Facts.Count == 1 ? " fact" : " facts") + " from the references");
            }

            if (Picture != null)
            {
                // PictureSource may be null, which leaves just "reference picture " in the text.
                parts.Add("reference picture " + PictureSource);
            }

            return string.Join("; ", parts);
        }
    }
}
