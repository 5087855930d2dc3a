using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;
using System.Threading;
using System.Threading.Tasks;
using OpenAI.Responses;

namespace ImpressionScribe.AI.OpenAI
{
    /// <summary>
    /// Turns an image request that points at the open storyboard ("a picture for this storyboard") into a
    /// self-contained image prompt, written by the model from the storyboard's content.
    /// </summary>
    public sealed class GraphicPromptResolverService
    {
        private readonly IAiSession _session;

        public GraphicPromptResolverService(IAiSession session)
        {
            _session = session ?? throw new ArgumentNullException(nameof(session));
        }

        public static bool ReferencesCurrentStoryboard(string subject)
            => Regex.IsMatch(subject ?? string.Empty, @"\b(?:this|current|selected|open)\s+(?:storyboard|screen|page|slide)\b", RegexOptions.IgnoreCase);

        /// <summary>The image prompt; the request itself when there is no open storyboard or no answer.</summary>
        public async Task<string> ResolveAsync(string subject, string model, CancellationToken token)
        {
            var storyboard = StateData.Storyboard;
            if (storyboard == null) return subject;
            var options = new ResponseCreationOptions
            {
                Instructions = "Rewrite the image request as one self-contained image-generation prompt. Where it refers to the current storyboard, describe what that storyboard's content is about instead. Return only the prompt."
            };
            var input = new List<ResponseItem>
            {
                ResponseItem.CreateUserMessageItem("Image request:\n" + subject + "\n\nCurrent storyboard (" + storyboard.Title + "):\n" + storyboard.ToJsonString())
            };
            OpenAIResponse response = await _session.GetResponsesClient(model).CreateResponseAsync(input, options, token).ConfigureAwait(false);
            var text = response?.GetOutputText();
            return string.IsNullOrWhiteSpace(text) ? subject : text.Trim();
        }
    }
}
