/*
 * Provides transcription and text-to-speech on one OpenAI client by taking two AudioClients from
 * it, one per model. A blank model name is replaced by its default, and any other is trimmed.
 * Transcription asks for WebVTT output with segment timestamps and returns the text as a UTF-8
 * MemoryStream. Speech generation returns the generated audio bytes in a MemoryStream. The
 * file-path overload opens the file and delegates to the stream overload.
 */
using System;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using OpenAI.Audio; // OpenAI .NET SDK audio namespace

namespace ImpressionScribe.AI.OpenAI
{
    /// <summary>
    /// OpenAI implementation of transcription + TTS.
    /// </summary>
    public sealed class OpenAiAudioService : IAiTranscriptionService, IAiSpeechService
    {
        /// <summary>
        /// Bound to the transcription model, while _speechClient is bound to the TTS model, so the
        /// two operations can use different models.
        /// </summary>
        private readonly global::OpenAI.Audio.AudioClient _audioClient;
        private readonly global::OpenAI.Audio.AudioClient _speechClient;

        public OpenAiAudioService(
            global::OpenAI.OpenAIClient client,
            string transcriptionModel = "whisper-1",
            string ttsModel = "gpt-4o-mini-tts")
        {
            if (client == null) throw new ArgumentNullException(nameof(client));

            transcriptionModel = string.IsNullOrWhiteSpace(transcriptionModel) ? "whisper-1" : transcriptionModel.Trim();
            ttsModel = string.IsNullOrWhiteSpace(ttsModel) ? "gpt-4o-mini-tts" : ttsModel.Trim();


            _audioClient = client.GetAudioClient(transcriptionModel);
            _speechClient = client.GetAudioClient(ttsModel);
        }

        /// <summary>
        /// Transcribes audio and returns a WebVTT stream with timestamps.
        /// </summary>
        public async Task<Stream> TranscribeToVttStreamAsync(Stream audioStream, string filenameHint, CancellationToken token)
        {
            if (audioStream == null) throw new ArgumentNullException(nameof(audioStream));
            if (!audioStream.CanRead) throw new ArgumentException("Audio stream must be readable.", nameof(audioStream));

            // Ensure stream position is at start (common caller issue)
            if (audioStream.CanSeek) audioStream.Position = 0;

            // A blank hint is replaced by "audio.wav" before the name is sent with the upload.
            if (string.IsNullOrWhiteSpace(filenameHint))
                filenameHint = "audio.wav";

            AudioTranscriptionOptions transcriptionOptions = new AudioTranscriptionOptions
            {
                ResponseFormat = AudioTranscriptionFormat.Vtt,
                TimestampGranularities = AudioTimestampGranularities.Segment
            };

            AudioTranscription response =
                await _audioClient.TranscribeAudioAsync(audioStream, filenameHint, transcriptionOptions, token).ConfigureAwait(false);

            // A null response or null text yields an empty stream rather than null; the new stream
            // starts at position 0.
            string resultText = response?.Text ?? string.Empty;
            return new MemoryStream(Encoding.UTF8.GetBytes(resultText));
        }

        /// <summary>
        /// Converts text to speech and returns a binary audio stream.
        /// </summary>
        public async Task<Stream> ConvertTextToSpeechAsync(string inputText, GeneratedSpeechVoice voice, CancellationToken token)
        {
            // Null, empty or whitespace text is rejected before any request; the voice and default
            // SpeechGenerationOptions are passed through unchanged.
            if (string.IsNullOrWhiteSpace(inputText)) throw new ArgumentException("Input text is required.", nameof(inputText));

            SpeechGenerationOptions speechOptions = new SpeechGenerationOptions();

            BinaryData result =
                (await _speechClient.GenerateSpeechAsync(inputText, voice, speechOptions, token).ConfigureAwait(false)).Value;

            // Copies the bytes into a new MemoryStream at position 0, owned by the caller.
            return new MemoryStream(result.ToArray());
        }

        /// <summary>
        /// Convenience overload if you still use file paths in places.
        /// </summary>
        public async Task<Stream> TranscribeToVttStreamAsync(string audioFilePath, CancellationToken token = default)
        {
            if (string.IsNullOrWhiteSpace(audioFilePath))
                throw new ArgumentNullException(nameof(audioFilePath));

            if (!File.Exists(audioFilePath))
                throw new FileNotFoundException("Audio file not found", audioFilePath);

            // The FileStream stays open while the awaited call reads it and is closed when that
            // call returns. The result is a separate MemoryStream, so it remains usable
            // afterwards. Only the file name, not the full path, is passed as the hint.
            using (FileStream fs = File.OpenRead(audioFilePath))
            {
                return await TranscribeToVttStreamAsync(fs, Path.GetFileName(audioFilePath), token).ConfigureAwait(false);
            }
        }
    }
}
