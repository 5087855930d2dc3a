/*
 * Generates and edits images by posting to the OpenAI images endpoints over HttpClient, and
 * returns PNG bytes paired with downscaled WPF previews. Generation walks an ordered candidate
 * list: the last model that worked, then the configured default, then the fixed fallbacks. It
 * retries transient errors per model and moves to the next model when an error points at the model
 * itself. A success through the candidate path is stored in _resolvedCompatibleModel so later
 * calls try that model first. Editing uses one named model and sends one multipart request per
 * wanted image. Error bodies become OpenAiImageGenerationError values and then
 * HttpRequestException messages.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Media.Imaging;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using OpenAI;
using OpenAI.Images;

namespace ImpressionScribe.AI.OpenAI;

public class OpenAiImageService : IAiImageService
{
    // Under the client's endpoint (https://api.openai.com/v1 unless its options name another).
    private readonly Uri ImageGenerationEndpoint;
    private readonly Uri ImageEditEndpoint;
    /// <summary>
    /// Tried after the remembered and default models. Names already yielded are skipped, ignoring
    /// case.
    /// </summary>
    private static readonly string[] FallbackModels =
    [
        "gpt-image-2",
        "gpt-image-1.5",
        "gpt-image-1",
        "dall-e-3"
    ];
    /// <summary>
    /// One first try plus up to two retries on a transient error, per model, in generation only.
    /// Editing never retries.
    /// </summary>
    private const int MaxTransientAttemptsPerModel = 3;
    private readonly string _defaultModelOrDeployment;
    private readonly string _apiKey;
    private readonly HttpClient _httpClient;
    /// <summary>
    /// Written only by GenerateImageResultsCoreAsync when rememberCompatibleModel is true.
    /// BuildCandidateModels then yields it first.
    /// </summary>
    private string? _resolvedCompatibleModel;
    /// <summary>
    /// Previews from ParseImageResults are decoded 768 pixels wide. GenerateImagesAsync decodes the
    /// PNG bytes again at full size.
    /// </summary>
    private const int PreviewDecodePixelWidth = 768;
    /// <summary>
    /// Set after each successful generate or edit call, including the single-model paths.
    /// </summary>
    public string? LastUsedModelOrDeployment { get; private set; }
    public string DefaultModelOrDeployment => _defaultModelOrDeployment;

    public OpenAiImageService(OpenAIClient client, string defaultModelOrDeployment, string? apiKey)
    {
        if (client == null) throw new ArgumentNullException("client");

        // A blank or null default falls back to gpt-image-2. Any other value is trimmed.
        _defaultModelOrDeployment = string.IsNullOrWhiteSpace(defaultModelOrDeployment)
            ? "gpt-image-2"
            : defaultModelOrDeployment.Trim();

        if (string.IsNullOrWhiteSpace(apiKey))
            throw new ArgumentException("An OpenAI API key is required for direct image generation.", "apiKey");
        _apiKey = apiKey.Trim();

        // When this timeout expires, SendAsync throws TaskCanceledException while the caller's
        // token is not cancelled. The send sites turn that into an HttpRequestException.
        _httpClient = new HttpClient
        {
            Timeout = TimeSpan.FromMinutes(3)
        };
        // The key is sent on every request from this client. Of the OpenAIClient only the endpoint
        // is used.
        _httpClient.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Bearer", _apiKey);
        ImageGenerationEndpoint = new Uri(client.Endpoint.AbsoluteUri.TrimEnd('/') + "/images/generations");
        ImageEditEndpoint = new Uri(client.Endpoint.AbsoluteUri.TrimEnd('/') + "/images/edits");
    }
    public async Task<List<BitmapImage>> GenerateImagesAsync(
        string userPrompt,
        int count,
        ImageGenerationOptions? options,
        CancellationToken token = default)
    {
        return await GenerateImagesAsync(userPrompt, count, options, null, token).ConfigureAwait(false);
    }

    /// <summary>
    /// Output options are applied first. Then each non-empty PngBytes is decoded at full resolution
    /// (width 0), and null or empty results are dropped.
    /// </summary>
    public async Task<List<BitmapImage>> GenerateImagesAsync(
        string userPrompt,
        int count,
        ImageGenerationOptions? options,
        GeneratedImageOutputOptions? outputOptions,
        CancellationToken token = default)
    {
        var results = await GenerateImageResultsAsync(userPrompt, count, options, outputOptions, token).ConfigureAwait(false);
        var images = new List<BitmapImage>();
        foreach (var result in results)
        {
            if (result?.PngBytes == null || result.PngBytes.Length == 0) continue;
            images.Add(ToBitmapImage(result.PngBytes, 0));
        }

        return images;
    }

    public async Task<List<GeneratedImageResult>> GenerateImageResultsAsync(
        string userPrompt,
        int count,
        ImageGenerationOptions? options,
        CancellationToken token = default)
    {
        return await GenerateImageResultsAsync(userPrompt, count, options, null, token).ConfigureAwait(false);
    }

    /// <summary>
    /// Uses the full candidate list and remembers the model that succeeds.
    /// </summary>
    public async Task<List<GeneratedImageResult>> GenerateImageResultsAsync(
        string userPrompt,
        int count,
        ImageGenerationOptions? options,
        GeneratedImageOutputOptions? outputOptions,
        CancellationToken token = default)
    {
        var results = await GenerateImageResultsCoreAsync(
            userPrompt,
            count,
            options,
            BuildCandidateModels(),
            rememberCompatibleModel: true,
            token).ConfigureAwait(false);

        return ApplyOutputOptions(results, outputOptions);
    }

    /// <summary>
    /// Returns the input list itself when either argument is null. Otherwise it builds a new list
    /// with each result passed through GeneratedImageOutputProcessor.
    /// </summary>
    private static List<GeneratedImageResult> ApplyOutputOptions(
        List<GeneratedImageResult> results,
        GeneratedImageOutputOptions? outputOptions)
    {
        if (results == null || outputOptions == null) return results;

        var processed = new List<GeneratedImageResult>(results.Count);
        foreach (var result in results)
            processed.Add(GeneratedImageOutputProcessor.Process(result, outputOptions));
        return processed;
    }

    public async Task<List<GeneratedImageResult>> GenerateImageResultsWithModelAsync(
        string userPrompt,
        int count,
        ImageGenerationOptions? options,
        string model,
        CancellationToken token = default)
    {
        return await GenerateImageResultsWithModelAsync(userPrompt, count, options, model, null, token).ConfigureAwait(false);
    }

    /// <summary>
    /// Tries only the given model, with no fallback, though transient retries still apply. It
    /// updates LastUsedModelOrDeployment but not _resolvedCompatibleModel.
    /// </summary>
    public async Task<List<GeneratedImageResult>> GenerateImageResultsWithModelAsync(
        string userPrompt,
        int count,
        ImageGenerationOptions? options,
        string model,
        GeneratedImageOutputOptions? outputOptions,
        CancellationToken token = default)
    {
        var normalizedModel = (model ?? string.Empty).Trim();
        if (string.IsNullOrWhiteSpace(normalizedModel))
            throw new ArgumentException("An image model is required.", "model");

        var results = await GenerateImageResultsCoreAsync(
            userPrompt,
            count,
            options,
            new[] { normalizedModel },
            rememberCompatibleModel: false,
            token).ConfigureAwait(false);

        return ApplyOutputOptions(results, outputOptions);
    }

    public async Task<List<GeneratedImageResult>> EditImageResultsWithModelAsync(
        string userPrompt,
        byte[] sourceImageBytes,
        string? sourceFilename,
        int count,
        ImageGenerationOptions? options,
        string model,
        CancellationToken token = default)
    {
        return await EditImageResultsWithModelAsync(userPrompt, sourceImageBytes, sourceFilename, count, options, model, null, token).ConfigureAwait(false);
    }

    /// <summary>
    /// Rejects a missing source and wraps it as a one-item ImageInput list for the list overload.
    /// </summary>
    public async Task<List<GeneratedImageResult>> EditImageResultsWithModelAsync(
        string userPrompt,
        byte[] sourceImageBytes,
        string? sourceFilename,
        int count,
        ImageGenerationOptions? options,
        string model,
        GeneratedImageOutputOptions? outputOptions,
        CancellationToken token = default)
    {
        if (sourceImageBytes == null || sourceImageBytes.Length == 0)
            throw new ArgumentException("A source image is required for refinement.", "sourceImageBytes");

        return await EditImageResultsWithModelAsync(
            userPrompt,
            new[] { new ImageInput(sourceImageBytes, sourceFilename) },
            count,
            options,
            model,
            outputOptions,
            token).ConfigureAwait(false);
    }

    /// <summary>
    /// Sends one request per wanted image, each asking for n=1. The count is clamped to 1..10: 0
    /// gives one request, 25 gives ten. There is no retry or fallback. A failing request throws and
    /// discards the results gathered so far. Output options are applied to each response as it
    /// arrives.
    /// </summary>
    public async Task<List<GeneratedImageResult>> EditImageResultsWithModelAsync(
        string userPrompt,
        IList<ImageInput> images,
        int count,
        ImageGenerationOptions? options,
        string model,
        GeneratedImageOutputOptions? outputOptions,
        CancellationToken token = default)
    {
        if (images == null || images.Count == 0)
            throw new ArgumentException("At least one source image is required for image editing.", "images");

        string normalizedModel = (model ?? string.Empty).Trim();
        if (normalizedModel.Length == 0)
            throw new ArgumentException("An image model is required.", "model");

        bool isGptImageFamily = IsGptImageFamily(normalizedModel);
        string format = options?.ResponseFormat == GeneratedImageFormat.Uri
            ? "url"
            : "b64_json";
        // Size and quality use the same family mapping as generation. No style field is sent for
        // edits.
        string size = ResolveSizeValue(options?.Size, isGptImageFamily);
        string? quality = ResolveQualityValue(options?.Quality, isGptImageFamily);
        int attemptCount = Math.Min(Math.Max(1, count), 10);
        var results = new List<GeneratedImageResult>();

        for (int attempt = 0; attempt < attemptCount; attempt++)
        {
            token.ThrowIfCancellationRequested();

            // Content and request are disposed at the end of each iteration, so both are rebuilt
            // every time.
            using var content = new MultipartFormDataContent();
            content.Add(new StringContent(normalizedModel), "model");
            content.Add(new StringContent(userPrompt), "prompt");
            content.Add(new StringContent("1"), "n");
            content.Add(new StringContent(size), "size");
            content.Add(new StringContent(format), "response_format");
            if (!string.IsNullOrWhiteSpace(quality))
                content.Add(new StringContent(quality), "quality");

            // A null entry throws. An entry with no bytes is skipped. The field is "image[]"
            // whenever the list has more than one entry, counting skipped ones. A missing filename
            // becomes source.png and is sent as image/png.
            for (int i = 0; i < images.Count; i++)
            {
                var input = images[i] ?? throw new ArgumentException("Image input cannot be null.", "images");
                if (input.Bytes == null || input.Bytes.Length == 0) continue;
                string field = images.Count == 1 ? "image" : "image[]";
                var imageContent = new ByteArrayContent(input.Bytes);
                imageContent.Headers.ContentType = new MediaTypeHeaderValue(ResolveImageMediaType(input.Filename ?? "source.png"));
                content.Add(imageContent, field, input.Filename ?? "source.png");
            }

            using var request = new HttpRequestMessage(HttpMethod.Post, ImageEditEndpoint)
            {
                Content = content
            };
            HttpResponseMessage response;
            try
            {
                response = await _httpClient.SendAsync(request, HttpCompletionOption.ResponseContentRead, token).ConfigureAwait(false);
            }
            catch (TaskCanceledException) when (!token.IsCancellationRequested)
            {
                throw new HttpRequestException("OpenAI image editing timed out.");
            }

            string responseBody = await response.Content.ReadAsStringAsync().ConfigureAwait(false);
            if (!response.IsSuccessStatusCode)
            {
                var parsedError = ParseError((int)response.StatusCode, responseBody);
                throw new HttpRequestException(BuildErrorMessage(parsedError));
            }

            results.AddRange(ApplyOutputOptions(ParseImageResults(responseBody), outputOptions));
        }

        LastUsedModelOrDeployment = normalizedModel;
        return results;
    }

    /// <summary>
    /// Only names in the gpt-image family count as able to edit.
    /// </summary>
    internal static bool SupportsImageEditingModel(string model)
    {
        return IsGptImageFamily(model);
    }

    /// <summary>
    /// The extension is lowercased, so photo.JPG gives .jpg and image/jpeg. A missing or unknown
    /// extension gives image/png.
    /// </summary>
    private static string ResolveImageMediaType(string filename)
    {
        string extension = (Path.GetExtension(filename) ?? string.Empty).ToLowerInvariant();
        return extension switch
        {
            ".jpg" or ".jpeg" => "image/jpeg",
            ".webp" => "image/webp",
            _ => "image/png",
        };
    }

    /// <summary>
    /// The inner loop ends in only three ways: return on success, throw, or break on a
    /// fallback-class error. So the outer loop advances only after such a break, and lastError then
    /// holds the most recent one.
    /// </summary>
    private async Task<List<GeneratedImageResult>> GenerateImageResultsCoreAsync(
        string userPrompt,
        int count,
        ImageGenerationOptions? options,
        IEnumerable<string> candidateModels,
        bool rememberCompatibleModel,
        CancellationToken token)
    {
        OpenAiImageGenerationError? lastError = null;
        foreach (var model in candidateModels)
        {
            if (string.IsNullOrWhiteSpace(model)) continue;

            bool isGptImageFamily = IsGptImageFamily(model);
            // Built once per model and reused across its retries. It is serialized anew for each
            // request.
            var body = BuildRequestBody(model, userPrompt, count, options, isGptImageFamily);
            for (var attempt = 0; attempt < MaxTransientAttemptsPerModel; attempt++)
            {
                token.ThrowIfCancellationRequested();

                using var request = new HttpRequestMessage(HttpMethod.Post, ImageGenerationEndpoint)
                {
                    Content = new StringContent(body.ToString(), Encoding.UTF8, "application/json")
                };

                HttpResponseMessage response;
                try
                {
                    response = await _httpClient.SendAsync(request, HttpCompletionOption.ResponseContentRead, token).ConfigureAwait(false);
                }
                catch (TaskCanceledException) when (!token.IsCancellationRequested)
                {
                    throw new HttpRequestException("OpenAI image generation timed out.");
                }

                string responseBody = await response.Content.ReadAsStringAsync().ConfigureAwait(false);
                if (!response.IsSuccessStatusCode)
                {
                    var parsedError = ParseError((int)response.StatusCode, responseBody);
                    lastError = parsedError;

                    // Fallback is checked before transient retry, so a fallback-class 400 moves on
                    // at once. For example, a 404 on gpt-image-2 goes straight to the next
                    // candidate.
                    if (ShouldTryFallback(parsedError))
                        break;

                    // Delays come from DelayBeforeRetryAsync(attempt). After attempt 0 fails it
                    // waits 4000 ms, and after attempt 1 it waits 1000 ms. Attempt 2 is final, so
                    // its failure throws with no wait.
                    if (ShouldRetryTransient(parsedError))
                    {
                        bool isFinalAttempt = attempt == MaxTransientAttemptsPerModel - 1;
                        if (!isFinalAttempt)
                        {
                            await DelayBeforeRetryAsync(attempt, token).ConfigureAwait(false);
                            continue;
                        }
                    }

                    // A non-fallback, non-transient error, or a transient one on the final
                    // attempt, throws without trying further models.
                    throw new HttpRequestException(BuildErrorMessage(parsedError));
                }

                LastUsedModelOrDeployment = model;
                if (rememberCompatibleModel)
                    _resolvedCompatibleModel = model;
                return ParseImageResults(responseBody);
            }
        }

        // Reached after every candidate ended in a fallback-class error. If the list held no
        // non-blank names, InvalidOperationException follows instead.
        if (lastError != null)
            throw new HttpRequestException(BuildErrorMessage(lastError));

        throw new InvalidOperationException("No image models were available for generation.");
    }

    /// <summary>
    /// A lazy iterator, so _resolvedCompatibleModel is read when enumeration starts. Example:
    /// remembered gpt-image-1 and default gpt-image-2 yield gpt-image-1, gpt-image-2,
    /// gpt-image-1.5, dall-e-3.
    /// </summary>
    private IEnumerable<string> BuildCandidateModels()
    {
        var seen = new HashSet<string>(StringComparer.OrdinalIgnoreCase);

        if (!string.IsNullOrWhiteSpace(_resolvedCompatibleModel) && seen.Add(_resolvedCompatibleModel))
            yield return _resolvedCompatibleModel;

        if (!string.IsNullOrWhiteSpace(_defaultModelOrDeployment) && seen.Add(_defaultModelOrDeployment))
            yield return _defaultModelOrDeployment;

        foreach (var model in FallbackModels)
        {
            if (seen.Add(model))
                yield return model;
        }
    }

    /// <summary>
    /// Always asks for PNG output. Quality and style are added only when non-blank, and style is
    /// blank for the gpt-image family.
    /// </summary>
    private static JObject BuildRequestBody(
        string model,
        string prompt,
        int imageCount,
        ImageGenerationOptions? options,
        bool isGptImageFamily)
    {
        var body = new JObject
        {
            ["model"] = model,
            ["prompt"] = prompt,
            ["n"] = imageCount,
            ["size"] = ResolveSizeValue(options?.Size, isGptImageFamily),
            ["output_format"] = "png"
        };

        string quality = ResolveQualityValue(options?.Quality, isGptImageFamily);
        if (!string.IsNullOrWhiteSpace(quality))
            body["quality"] = quality;

        string style = ResolveStyleValue(options?.Style, isGptImageFamily);
        if (!string.IsNullOrWhiteSpace(style))
            body["style"] = style;

        return body;
    }

    /// <summary>
    /// Trims, then ignores case. GPT-Image-1 and chatgpt-image-latest match; dall-e-3 does not.
    /// </summary>
    private static bool IsGptImageFamily(string? modelOrDeployment)
    {
        var normalized = (modelOrDeployment ?? string.Empty).Trim();
        return normalized.StartsWith("gpt-image-", StringComparison.OrdinalIgnoreCase)
               || string.Equals(normalized, "chatgpt-image-latest", StringComparison.OrdinalIgnoreCase);
    }

    /// <summary>
    /// The gpt-image family takes long edges of 1536 and other models take 1792, so each is mapped
    /// to its family's equivalent. For example, 1792x1024 on gpt-image-1 becomes 1536x1024, and
    /// 1536x1024 on dall-e-3 becomes 1792x1024. A null size or any other string gives 1024x1024.
    /// </summary>
    private static string ResolveSizeValue(GeneratedImageSize? size, bool isGptImageFamily)
    {
        var normalized = size?.ToString() ?? string.Empty;

        return normalized switch
        {
            "1024x1024" => normalized,
            "1536x1024" when isGptImageFamily => normalized,
            "1536x1024" => "1792x1024",
            "1024x1536" when isGptImageFamily => normalized,
            "1024x1536" => "1024x1792",
            "1792x1024" when isGptImageFamily => "1536x1024",
            "1792x1024" => normalized,
            "1024x1792" when isGptImageFamily => "1024x1536",
            "1024x1792" => normalized,
            _ => "1024x1024"
        };
    }

    /// <summary>
    /// Blank input gives high for the gpt-image family, otherwise standard. For the family, low and
    /// medium pass through, hd or high become high, and anything else becomes medium. For example,
    /// HD on gpt-image-1 gives high. For other models, hd or high give hd and the rest give
    /// standard.
    /// </summary>
    private static string? ResolveQualityValue(GeneratedImageQuality? quality, bool isGptImageFamily)
    {
        var normalized = (quality?.ToString() ?? string.Empty).Trim().ToLowerInvariant();
        if (string.IsNullOrWhiteSpace(normalized))
            return isGptImageFamily ? "high" : "standard";

        if (isGptImageFamily)
        {
            return normalized switch
            {
                "low" or "medium" => normalized,
                "hd" or "high" => "high",
                _ => "medium"
            };
        }

        return normalized switch
        {
            "hd" or "high" => "hd",
            _ => "standard"
        };
    }

    /// <summary>
    /// Only natural or vivid survive, and only outside the gpt-image family. Anything else returns
    /// empty, which BuildRequestBody leaves out.
    /// </summary>
    private static string? ResolveStyleValue(GeneratedImageStyle? style, bool isGptImageFamily)
    {
        if (isGptImageFamily) return string.Empty;

        var normalized = (style?.ToString() ?? string.Empty).Trim().ToLowerInvariant();
        return normalized switch
        {
            "natural" or "vivid" => normalized,
            _ => string.Empty
        };
    }

    /// <summary>
    /// A 404 always falls back. A 403 falls back only on access or verification wording. A 400
    /// falls back on model-related wording or when Param is model. Every other status returns
    /// false.
    /// </summary>
    private static bool ShouldTryFallback(OpenAiImageGenerationError error)
    {
        if (error == null) return false;

        var message = error.Message ?? string.Empty;
        var param = error.Param ?? string.Empty;

        if (error.StatusCode == 403)
        {
            if (message.IndexOf("organization must be verified", StringComparison.OrdinalIgnoreCase) >= 0)
                return true;
            if (message.IndexOf("does not have access", StringComparison.OrdinalIgnoreCase) >= 0)
                return true;
            if (message.IndexOf("not authorized", StringComparison.OrdinalIgnoreCase) >= 0 &&
                message.IndexOf("model", StringComparison.OrdinalIgnoreCase) >= 0)
                return true;
            return false;
        }

        if (error.StatusCode == 404)
            return true;

        if (error.StatusCode != 400)
            return false;

        if (message.IndexOf("organization must be verified", StringComparison.OrdinalIgnoreCase) >= 0)
            return true;
        if (message.IndexOf("does not have access", StringComparison.OrdinalIgnoreCase) >= 0)
            return true;
        if (message.IndexOf("model", StringComparison.OrdinalIgnoreCase) >= 0 &&
            message.IndexOf("not found", StringComparison.OrdinalIgnoreCase) >= 0)
            return true;
        if (message.IndexOf("unsupported", StringComparison.OrdinalIgnoreCase) >= 0 &&
            message.IndexOf("model", StringComparison.OrdinalIgnoreCase) >= 0)
            return true;
        if (string.Equals(param, "model", StringComparison.OrdinalIgnoreCase))
            return true;

        return false;
    }

    /// <summary>
    /// The listed statuses always count as transient. For other statuses, certain message wording
    /// also counts, so a 400 saying "try again" is retried unless fallback matched first.
    /// </summary>
    private static bool ShouldRetryTransient(OpenAiImageGenerationError error)
    {
        if (error == null) return false;

        switch (error.StatusCode)
        {
            case 408:
            case 409:
            case 429:
            case 500:
            case 502:
            case 503:
            case 504:
            case 520:
            case 522:
            case 524:
                return true;
        }

        var message = error.Message ?? string.Empty;
        if (message.IndexOf("temporarily unavailable", StringComparison.OrdinalIgnoreCase) >= 0) return true;
        if (message.IndexOf("timed out", StringComparison.OrdinalIgnoreCase) >= 0) return true;
        if (message.IndexOf("try again", StringComparison.OrdinalIgnoreCase) >= 0) return true;
        return false;
    }

    /// <summary>
    /// Maps attempt 1 to 1000 ms, attempt 2 to 2500 ms and anything else, including 0, to 4000 ms.
    /// The token cancels the wait.
    /// </summary>
    private static Task DelayBeforeRetryAsync(int attempt, CancellationToken token)
    {
        var delayMs = attempt switch
        {
            1 => 1000,
            2 => 2500,
            _ => 4000
        };

        return Task.Delay(delayMs, token);
    }

    /// <summary>
    /// A blank body or a missing "data" array gives an empty list. Items without b64_json are
    /// skipped. Malformed JSON or base64 throws. Each result keeps the full bytes plus a
    /// 768-pixel-wide preview.
    /// </summary>
    private static List<GeneratedImageResult> ParseImageResults(string responseBody)
    {
        var results = new List<GeneratedImageResult>();
        if (string.IsNullOrWhiteSpace(responseBody)) return results;

        var payload = JObject.Parse(responseBody);
        if (payload["data"] is not JArray data) return results;

        foreach (var item in data)
        {
            var b64 = item?["b64_json"]?.Value<string>() ?? string.Empty;
            if (string.IsNullOrWhiteSpace(b64)) continue;

            var bytes = Convert.FromBase64String(b64);
            results.Add(new GeneratedImageResult(bytes, ToBitmapImage(bytes, PreviewDecodePixelWidth)));
        }

        return results;
    }

    /// <summary>
    /// OnLoad reads the whole stream during EndInit, so the stream can be disposed when the method
    /// returns. Freeze makes the image usable from other threads. A width of 0 keeps the native
    /// size.
    /// </summary>
    internal static BitmapImage ToBitmapImage(byte[] bytes, int decodePixelWidth = 0)
    {
        using var memory = new MemoryStream(bytes, false);
        var image = new BitmapImage();
        image.BeginInit();
        image.CacheOption = BitmapCacheOption.OnLoad;
        if (decodePixelWidth > 0)
            image.DecodePixelWidth = decodePixelWidth;
        image.StreamSource = memory;
        image.EndInit();
        image.Freeze();
        return image;
    }

    /// <summary>
    /// The message is taken from error.message, then a top-level message, then the default. A body
    /// that is not JSON becomes the message as trimmed text. Type and Param stay empty when absent.
    /// </summary>
    private static OpenAiImageGenerationError ParseError(int statusCode, string responseBody)
    {
        var error = new OpenAiImageGenerationError
        {
            StatusCode = statusCode,
            Message = "OpenAI image generation failed."
        };

        if (!string.IsNullOrWhiteSpace(responseBody))
        {
            error.RawResponse = responseBody.Trim();
            try
            {
                var payload = JObject.Parse(responseBody);
                error.Message = payload["error"]?["message"]?.Value<string>()?.Trim()
                                ?? payload["message"]?.Value<string>()?.Trim()
                                ?? error.Message;
                error.Type = payload["error"]?["type"]?.Value<string>()?.Trim() ?? string.Empty;
                error.Param = payload["error"]?["param"]?.Value<string>()?.Trim() ?? string.Empty;
            }
            catch
            {
                error.Message = responseBody.Trim();
            }
        }

        return error;
    }

    /// <summary>
    /// Example: status 400, type invalid_request_error, message "bad size" and param size give
    /// "HTTP 400 (invalid_request_error: bad size)", then a new line with "Parameter: size".
    /// </summary>
    private static string BuildErrorMessage(OpenAiImageGenerationError error)
    {
        if (error == null) return "OpenAI image generation failed.";
        var builder = new StringBuilder();
        builder.Append("HTTP ").Append(error.StatusCode).Append(" (");
        if (!string.IsNullOrWhiteSpace(error.Type))
            builder.Append(error.Type).Append(": ");
        builder.Append(error.Message ?? "OpenAI image generation failed.").Append(')');

        if (!string.IsNullOrWhiteSpace(error.Param))
            builder.AppendLine().Append("Parameter: ").Append(error.Param);

        return builder.ToString();
    }

    /// <summary>
    /// The filename sets both the multipart file name and the media type that ResolveImageMediaType
    /// derives from its extension.
    /// </summary>
    public sealed class ImageInput
    {
        public ImageInput(byte[] bytes, string? filename)
        {
            Bytes = bytes;
            Filename = filename;
        }

        public byte[] Bytes { get; }
        public string? Filename { get; }
    }
}

/// <summary>
/// Filled by ParseError. BuildErrorMessage uses every field except RawResponse.
/// </summary>
internal sealed class OpenAiImageGenerationError
{
    public int StatusCode { get; set; }
    public string? Type { get; set; }
    public string? Param { get; set; }
    public string? Message { get; set; }
    public string? RawResponse { get; set; }
}
