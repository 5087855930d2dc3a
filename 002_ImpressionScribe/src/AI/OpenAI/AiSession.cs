// OpenAI 2.15 names the Responses API types otherwise than the files do: ResponseCreationOptions is now
// CreateResponseOptions and OpenAIResponse is ResponseResult. OpenAIResponseClient (a client bound to one model)
// is now ResponsesClient, which takes the model in the options; the class below binds it again.
global using ResponseCreationOptions = global::OpenAI.Responses.CreateResponseOptions;
global using OpenAIResponse = global::OpenAI.Responses.ResponseResult;

using System;
using System.ClientModel;
using System.Collections.Generic;
using System.IO;
using System.Threading;
using System.Threading.Tasks;
using OpenAI.Audio;
using OpenAI.Images;
using OpenAI.Responses;

#pragma warning disable OPENAI001

namespace ImpressionScribe.AI.OpenAI
{
    /// <summary>One provider's connected services, as the panels and services use them.</summary>
    public interface IAiSession
    {
        string ProviderKind { get; }
        string DefaultModelOrDeployment { get; }
        IAiImageService Images { get; }
        IAiTranscriptionService Transcription { get; }
        IAiSpeechService Speech { get; }
        OpenAIResponseClient GetResponsesClient(string modelOrDeployment = null);
        global::OpenAI.Chat.ChatClient GetChatClient(string modelOrDeployment = null);
    }

    public interface IAiImageService
    {
        /// <summary>The model that made the last images, once one has.</summary>
        string LastUsedModelOrDeployment { get; }
        Task<List<GeneratedImageResult>> GenerateImageResultsAsync(string userPrompt, int count, ImageGenerationOptions? options, GeneratedImageOutputOptions? outputOptions, CancellationToken token = default);
    }

    public interface IAiSpeechService
    {
        Task<Stream> ConvertTextToSpeechAsync(string inputText, GeneratedSpeechVoice voice, CancellationToken token);
    }

    public interface IAiTranscriptionService
    {
        Task<Stream> TranscribeToVttStreamAsync(Stream audioStream, string filenameHint, CancellationToken token);
    }

    /// <summary>The model that describes reference figures for the reference library.</summary>
    public interface IFigureVisionModel
    {
        string Provider { get; }
        string Model { get; }
        Task<string> DescribeAsync(string instructions, string text, byte[] png, CancellationToken token);
    }

    /// <summary>The model that embeds reference text for the reference library.</summary>
    public interface ITextEmbeddingModel
    {
        string Provider { get; }
        string Model { get; }
        Task<float[][]> EmbedAsync(IList<string> texts, CancellationToken token);
    }

    /// <summary>A Responses-API client bound to one model or deployment.</summary>
    public sealed class OpenAIResponseClient
    {
        private readonly ResponsesClient _client;

        public OpenAIResponseClient(ResponsesClient client, string model)
        {
            _client = client;
            Model = model;
        }

        public string Model { get; }

        public Task<ClientResult<ResponseResult>> CreateResponseAsync(IEnumerable<ResponseItem> inputItems, CreateResponseOptions options = null, CancellationToken cancellationToken = default)
            => _client.CreateResponseAsync(Bind(inputItems, options), cancellationToken);

        public IEnumerable<StreamingResponseUpdate> CreateResponseStreaming(IEnumerable<ResponseItem> inputItems, CreateResponseOptions options = null, CancellationToken cancellationToken = default)
        {
            var updates = _client.CreateResponseStreamingAsync(Bind(inputItems, options), cancellationToken).GetAwaiter().GetResult();
            var enumerator = ((IAsyncEnumerable<StreamingResponseUpdate>)updates).GetAsyncEnumerator(cancellationToken);
            try
            {
                while (enumerator.MoveNextAsync().AsTask().GetAwaiter().GetResult()) yield return enumerator.Current;
            }
            finally
            {
                enumerator.DisposeAsync().AsTask().GetAwaiter().GetResult();
                updates.DisposeAsync().AsTask().GetAwaiter().GetResult();
            }
        }

        // The options carry the model and the input in this API; a caller's options are filled, not copied,
        // so what it set stays as it was.
        private CreateResponseOptions Bind(IEnumerable<ResponseItem> inputItems, CreateResponseOptions options)
        {
            options ??= new CreateResponseOptions();
            options.Model = Model;
            options.InputItems.Clear();
            foreach (var item in inputItems) options.InputItems.Add(item);
            return options;
        }
    }

    /// <summary>OpenAI 2.15 takes a function tool's parameters before its description; the files pass the description first.</summary>
    internal static class ResponseToolNames
    {
        extension(ResponseTool)
        {
            public static FunctionTool CreateFunctionTool(string functionName, string functionDescription, BinaryData functionParameters, bool? strictModeEnabled)
                => ResponseTool.CreateFunctionTool(functionName, functionParameters, strictModeEnabled, functionDescription);
        }
    }
}
