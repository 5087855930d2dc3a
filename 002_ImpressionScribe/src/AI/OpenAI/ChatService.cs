/*
 * Sends chat completion requests through an injected session and keeps one ChatClient per trimmed
 * model or deployment name in a case-insensitive dictionary. Both request paths resolve the model
 * the same way, with a blank name meaning the default. Each then takes the cached client, records
 * the name in LastModelUsed and calls the SDK's streaming completion. GenerateTextAsync reads the
 * whole stream and joins its text parts into one string, while CompleteChatStreamingAsync returns
 * the stream unread with temperature 0.9. The single-prompt overloads wrap the prompt in one user
 * message and delegate to the message-list overloads.
 */
using OpenAI.Chat;
using System;
using System.Collections.Generic;
using System.ClientModel;
using System.Threading.Tasks;
using System.Text;
using System.Threading;

namespace ImpressionScribe.AI.OpenAI
{
    public sealed class ChatService
    {
        private readonly IAiSession _session;

        /// <summary>
        /// Keys are trimmed names compared ignoring case, so "GPT-4o" and " gpt-4o " share one
        /// client; entries are never removed.
        /// </summary>
        private readonly Dictionary<string, ChatClient> _chatByKey =
            new Dictionary<string, ChatClient>(StringComparer.OrdinalIgnoreCase);

        private string _defaultModelOrDeployment = "gpt-4o";

        /// <summary>
        /// The model or deployment used for the most recent request.
        /// </summary>
        public string LastModelUsed { get; private set; }

        public ChatService(IAiSession session, string defaultModelOrDeployment = "gpt-4o")
        {
            _session = session ?? throw new ArgumentNullException(nameof(session));

            // A blank argument falls back to the session's default, then to "gpt-4o" when that is
            // null; a non-blank one is trimmed so it matches later cache keys.
            _defaultModelOrDeployment =
                string.IsNullOrWhiteSpace(defaultModelOrDeployment)
                    ? (session.DefaultModelOrDeployment ?? "gpt-4o")
                    : defaultModelOrDeployment.Trim();

            // Asks the session for the default client once here, so requests with no model later
            // find it in the cache; the returned value is not kept.
            GetChatClientCached(_defaultModelOrDeployment);
            LastModelUsed = _defaultModelOrDeployment;
        }

        private ChatClient GetChatClientCached(string modelOrDeployment)
        {
            string key = string.IsNullOrWhiteSpace(modelOrDeployment)
                ? _defaultModelOrDeployment
                : modelOrDeployment.Trim();

            if (_chatByKey.TryGetValue(key, out ChatClient cached))
                return cached;

            // On a miss the session builds the client, which is stored under the trimmed key and
            // reused for the same name in any case.
            ChatClient client = _session.GetChatClient(key);
            _chatByKey[key] = client;
            return client;
        }

        /// <summary>
        /// Returns all text parts joined in arrival order, or an empty string when no text arrives;
        /// default completion options are used here.
        /// </summary>
        public async System.Threading.Tasks.Task<string> GenerateTextAsync(
            IEnumerable<ChatMessage> messages,
            string modelOrDeployment = null,
            CancellationToken cancellationToken = default)
        {
            if (messages == null) throw new ArgumentNullException(nameof(messages));

            string modelUsed = string.IsNullOrWhiteSpace(modelOrDeployment)
                ? _defaultModelOrDeployment
                : modelOrDeployment.Trim();

            // LastModelUsed is assigned before the request is sent, so it names the chosen model
            // even if the call then fails or is cancelled.
            ChatClient chatClient = GetChatClientCached(modelUsed);

            // Track what we actually used (after we pick the final model)
            LastModelUsed = modelUsed;

            ChatCompletionOptions chatCompletionOptions = new ChatCompletionOptions();

            AsyncCollectionResult<StreamingChatCompletionUpdate> streamOfUpdates =
                chatClient.CompleteChatStreamingAsync(messages, chatCompletionOptions, cancellationToken);

            StringBuilder sb = new StringBuilder();

            // The token goes both to the SDK call and to WithCancellation, so cancellation also
            // stops the enumeration.
            await foreach (StreamingChatCompletionUpdate one in streamOfUpdates.WithCancellation(cancellationToken).ConfigureAwait(false))
            {
                // Updates without content parts are skipped, and within an update so are parts
                // whose text is null.
                if (one == null) continue;
                if (one.ContentUpdate == null) continue;
                if (one.ContentUpdate.Count <= 0) continue;

                for (int i = 0; i < one.ContentUpdate.Count; i++)
                {
                    ChatMessageContentPart part = one.ContentUpdate[i];
                    if (part != null && part.Text != null)
                        sb.Append(part.Text);
                }
            }

            return sb.ToString();
        }

        public AsyncCollectionResult<StreamingChatCompletionUpdate> CompleteChatStreamingAsync(
            IEnumerable<ChatMessage> messages,
            string modelOrDeployment = null,
            CancellationToken cancellationToken = default)
        {
            if (messages == null) throw new ArgumentNullException(nameof(messages));

            string modelUsed = string.IsNullOrWhiteSpace(modelOrDeployment)
                ? _defaultModelOrDeployment
                : modelOrDeployment.Trim();

            ChatClient chatClient = GetChatClientCached(modelUsed);

            // Track what we actually used (after we pick the final model)
            LastModelUsed = modelUsed;

            // Temperature 0.9 applies only to this path; GenerateTextAsync leaves it unset.
            ChatCompletionOptions chatCompletionOptions = new ChatCompletionOptions
            {
                Temperature = 0.9f
            };

            return chatClient.CompleteChatStreamingAsync(messages, chatCompletionOptions, cancellationToken);
        }

        /// <summary>
        /// Only a null prompt is rejected; an empty string is sent as a user message.
        /// </summary>
        public System.Threading.Tasks.Task<string> GenerateTextAsync(
            string userPrompt,
            string modelOrDeployment = null,
            CancellationToken cancellationToken = default)
        {
            if (userPrompt == null) throw new ArgumentNullException(nameof(userPrompt));

            List<ChatMessage> messages = new List<ChatMessage>
            {
                new UserChatMessage(userPrompt)
            };

            return GenerateTextAsync(messages, modelOrDeployment, cancellationToken);
        }

        public AsyncCollectionResult<StreamingChatCompletionUpdate> CompleteChatStreamingAsync(
            string userPrompt,
            string modelOrDeployment = null,
            CancellationToken cancellationToken = default)
        {
            if (userPrompt == null) throw new ArgumentNullException(nameof(userPrompt));

            List<ChatMessage> messages = new List<ChatMessage>
            {
                new UserChatMessage(userPrompt)
            };

            return CompleteChatStreamingAsync(messages, modelOrDeployment, cancellationToken);
        }
    }
}
