using System;
using OpenAI;
using OpenAI.Responses;

namespace ImpressionScribe.AI.OpenAI
{
    /// <summary>One account's connected services, ready to hand to a panel.</summary>
    public sealed class OpenAiSession : IAiSession
    {
        public string ProviderKind => "OpenAI";
        public string DefaultModelOrDeployment { get; }

        public IAiImageService Images { get; }
        public IAiTranscriptionService Transcription { get; }
        public IAiSpeechService Speech { get; }

        private readonly OpenAIClient _client;
        private readonly string _apiKey;

        public OpenAIClient RootClient => _client;

        /// <summary>The API key behind this session. Empty when the session was opened without one.</summary>
        public string ApiKey => _apiKey;

        public OpenAiSession(OpenAIClient client, string defaultModel = "gpt-5", string apiKey = null)
        {
            _client = client ?? throw new ArgumentNullException(nameof(client));
            // The key is stored trimmed, or as empty when missing, never null.
            _apiKey = string.IsNullOrWhiteSpace(apiKey) ? string.Empty : apiKey.Trim();
            DefaultModelOrDeployment = string.IsNullOrWhiteSpace(defaultModel) ? "gpt-5" : defaultModel.Trim();

            // Images, transcription and speech are not on the Responses API, so they get their own models.
            Images = new OpenAiImageService(_client, "gpt-image-2", _apiKey);
            // One audio service instance serves both transcription and speech, so both properties
            // refer to the same object.
            var audio = new OpenAiAudioService(_client, "whisper-1", "gpt-4o-mini-tts");
            Transcription = audio;
            Speech = audio;
        }

        /// <summary>A Responses-API client for any model or deployment reachable from this session.</summary>
        public OpenAIResponseClient GetResponsesClient(string modelOrDeployment = null)
        {
            // A blank name falls back to the session default; any other name is trimmed and passed
            // through unchecked.
            var name = string.IsNullOrWhiteSpace(modelOrDeployment)
                ? DefaultModelOrDeployment : modelOrDeployment.Trim();

            return new OpenAIResponseClient(_client.GetResponsesClient(), name);
        }

        /// <summary>A client for services still on the Chat Completions API.</summary>
        public global::OpenAI.Chat.ChatClient GetChatClient(string modelOrDeployment = null)
        {
            var name = string.IsNullOrWhiteSpace(modelOrDeployment)
                ? DefaultModelOrDeployment : modelOrDeployment.Trim();

            return _client.GetChatClient(name);
        }
    }
}
