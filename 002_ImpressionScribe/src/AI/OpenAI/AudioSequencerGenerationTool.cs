/*
 * Produces narration audio and WebVTT captions for a lesson storyboard and reports each outcome as
 * a JSON string. GetOrGenerateAsync tries these steps in order: reuse readable captions already
 * linked to the audio asset, return a skipped result when narration is disabled in
 * LessonMediaSettings, transcribe an existing audio file into a new caption file, or synthesize
 * speech from the script and transcribe that. Every file it reads or writes lies in the project
 * media directory, which comes from the MediaPath project property. If a run fails, files it
 * created are deleted on a best-effort basis before the exception is rethrown.
 */
using System;
using System.IO;
using System.Text;
using System.Text.Encodings.Web;
using System.Text.Json;
using System.Threading;
using System.Threading.Tasks;
using Impression.Components;
using Impression.Database;
using Impression.Database.SQLite;
using Impression.Persistence;

namespace ImpressionScribe.AI.OpenAI
{
    internal sealed class AudioSequencerGenerationTool
    {
        /// <summary>
        /// Supplies the text-to-speech stream; only GenerateAsync uses it.
        /// </summary>
        private readonly IAiSpeechService _speechService;
        /// <summary>
        /// Turns an audio stream into a VTT stream, both for existing audio and for freshly
        /// generated speech.
        /// </summary>
        private readonly IAiTranscriptionService _transcriptionService;

        /// <summary>
        /// A null session, or one missing either service, throws here, so later methods use both
        /// fields without null checks.
        /// </summary>
        public AudioSequencerGenerationTool(IAiSession? session)
        {
            if (session == null)
                throw new ArgumentNullException(nameof(session));

            _speechService = session.Speech ?? throw new InvalidOperationException("The AI session does not provide a speech service.");
            _transcriptionService = session.Transcription ?? throw new InvalidOperationException("The AI session does not provide a transcription service.");
        }

        /// <summary>
        /// The JSON takes one of five shapes: reused captions, skipped (success false, skipped
        /// true), transcription of existing audio, newly generated audio, or an error for a blank
        /// script. Exceptions from the services or file I/O reach the caller and are not
        /// serialized.
        /// </summary>
        public async Task<string> GetOrGenerateAsync(string? audioScript, AssetData? existingAudioAsset, System.Threading.CancellationToken token)
        {
            // Reuse is checked first, so existing captions are returned even when narration is
            // disabled.
            var existingVtt = TryReadExistingTiming(existingAudioAsset);
            if (existingVtt != null)
            {
                // The asset is non-null here because TryReadExistingTiming returns null for a null
                // asset; missing MediaOptions fall back to a default instance for autoPlay and
                // loop.
                var existingMedia = existingAudioAsset!.MediaOptions ?? new MediaOptions();
                return JsonSerializer.Serialize(new
                {
                    success = true,
                    reused = true,
                    audioFilename = existingAudioAsset.Filename ?? string.Empty,
                    captionsFilename = existingMedia.CaptionsFile ?? string.Empty,
                    audioAsset = new
                    {
                        filename = existingAudioAsset.Filename ?? string.Empty,
                        description = existingAudioAsset.Description ?? string.Empty,
                        source = existingAudioAsset.Source ?? string.Empty,
                        mediaOptions = new
                        {
                            captionsFile = existingMedia.CaptionsFile ?? string.Empty,
                            autoPlay = existingMedia.AutoPlay,
                            loop = existingMedia.Loop
                        }
                    },
                    vtt = existingVtt
                });
            }

            // This is reached only when no usable captions exist; the message tells the caller not
            // to author timed actions and to keep the script for later.
            if (!LessonMediaSettings.NarrationEnabled)
            {
                return JsonSerializer.Serialize(new
                {
                    success = false,
                    skipped = true,
                    message = "Narration audio and captions are set to Don't generate, and this storyboard has no existing audio with readable captions. Do not author timed sequencer actions for it: leave its sequencer as it is, and keep the narration script in the audio asset's description so narration can be generated later."
                });
            }

            // An asset whose audio file exists in the media directory is transcribed, so the
            // recorded audio is kept rather than regenerated.
            var existingAudioPath = TryResolveExistingAudioPath(existingAudioAsset);
            if (existingAudioPath != null)
                return await TranscribeExistingAsync(existingAudioAsset!, existingAudioPath, token).ConfigureAwait(false);

            // A null script becomes empty, which GenerateAsync answers with an error JSON instead
            // of throwing.
            return await GenerateAsync(audioScript ?? string.Empty, token).ConfigureAwait(false);
        }

        /// <summary>
        /// Writes new captions beside the existing audio. The returned asset keeps the original
        /// filename, description and source and only swaps in the new captions file; created is
        /// false because no audio was produced.
        /// </summary>
        private async Task<string> TranscribeExistingAsync(AssetData existingAudioAsset, string audioPath, System.Threading.CancellationToken token)
        {
            var mediaDirectory = ResolveMediaDirectory();
            var captionsFilename = CreateAvailableCaptionsFilename(mediaDirectory, Path.GetFileNameWithoutExtension(existingAudioAsset.Filename));
            var captionsPath = Path.Combine(mediaDirectory, captionsFilename);
            var captionsCreated = false;

            try
            {
                token.ThrowIfCancellationRequested();
                string vtt;
                using (var audioInput = new FileStream(audioPath, FileMode.Open, FileAccess.Read, FileShare.Read))
                using (var vttStream = await _transcriptionService.TranscribeToVttStreamAsync(audioInput, Path.GetFileName(existingAudioAsset.Filename), token).ConfigureAwait(false))
                {
                    // Guards against a service that returns null instead of throwing.
                    if (vttStream == null)
                        throw new InvalidOperationException("The transcription service returned no VTT data.");

                    // Rewinds a seekable stream in case the service left its position at the end;
                    // a non-seekable stream is read from its current position.
                    if (vttStream.CanSeek)
                        vttStream.Position = 0;

                    // Byte order mark detection is on and leaveOpen is true, so the enclosing
                    // using disposes the VTT stream.
                    using (var reader = new StreamReader(vttStream, Encoding.UTF8, true, 4096, true))
                    {
                        vtt = await reader.ReadToEndAsync().ConfigureAwait(false);
                    }
                }

                if (string.IsNullOrWhiteSpace(vtt) || !vtt.TrimStart('\uFEFF', ' ', '\t', '\r', '\n').StartsWith("WEBVTT", StringComparison.OrdinalIgnoreCase))
                    throw new InvalidOperationException("The transcription service returned invalid VTT data.");

                token.ThrowIfCancellationRequested();
                // CreateNew throws if a file with this name already exists, so an existing caption
                // file is never overwritten.
                using (var captionsOutput = new FileStream(captionsPath, FileMode.CreateNew, FileAccess.Write, FileShare.Read))
                using (var writer = new StreamWriter(captionsOutput, new UTF8Encoding(false)))
                {
                    // Set before writing, so a failed write still lets the catch block delete the
                    // partly written file.
                    captionsCreated = true;
                    await writer.WriteAsync(vtt).ConfigureAwait(false);
                }

                var existingMedia = existingAudioAsset.MediaOptions ?? new MediaOptions();
                return JsonSerializer.Serialize(new
                {
                    success = true,
                    created = false,
                    captionsCreated = true,
                    audioFilename = existingAudioAsset.Filename ?? string.Empty,
                    captionsFilename = captionsFilename,
                    audioAsset = new
                    {
                        filename = existingAudioAsset.Filename ?? string.Empty,
                        description = existingAudioAsset.Description ?? string.Empty,
                        source = existingAudioAsset.Source ?? string.Empty,
                        mediaOptions = new
                        {
                            captionsFile = captionsFilename,
                            autoPlay = existingMedia.AutoPlay,
                            loop = existingMedia.Loop
                        }
                    },
                    vtt = vtt
                });
            }
            catch
            {
                // Deletes only a captions file this call created; the existing audio file is never
                // deleted.
                TryDeleteCreatedFile(captionsPath, captionsCreated);
                throw;
            }
        }

        /// <summary>
        /// Synthesizes the trimmed script with the configured voice into a new MP3, transcribes
        /// that MP3 into VTT, and writes both into the media directory. A blank script returns an
        /// error JSON without touching any file.
        /// </summary>
        public async Task<string> GenerateAsync(string audioScript, System.Threading.CancellationToken token)
        {
            if (string.IsNullOrWhiteSpace(audioScript))
                return SerializeError("audioScript is required.");

            var mediaDirectory = ResolveMediaDirectory();
            // A GUID in "N" format has 32 hex digits, giving both files one shared stem, for
            // example ai_narration_ followed by 32 hex digits, then .mp3 or .vtt.
            var fileStem = "ai_narration_" + Guid.NewGuid().ToString("N");
            var audioFilename = fileStem + ".mp3";
            var captionsFilename = fileStem + ".vtt";
            var audioPath = Path.Combine(mediaDirectory, audioFilename);
            var captionsPath = Path.Combine(mediaDirectory, captionsFilename);
            var audioCreated = false;
            var captionsCreated = false;

            try
            {
                token.ThrowIfCancellationRequested();
                using (var speechStream = await _speechService.ConvertTextToSpeechAsync(audioScript.Trim(), LessonMediaSettings.Voice, token).ConfigureAwait(false))
                {
                    if (speechStream == null)
                        throw new InvalidOperationException("The speech service returned no audio data.");

                    if (speechStream.CanSeek)
                        speechStream.Position = 0;

                    // CreateNew refuses to overwrite an existing file at this path.
                    using (var output = new FileStream(audioPath, FileMode.CreateNew, FileAccess.Write, FileShare.Read))
                    {
                        // Copies in 81920-byte chunks and flushes before the file is closed and
                        // reopened for reading below.
                        await speechStream.CopyToAsync(output, 81920, token).ConfigureAwait(false);
                        await output.FlushAsync(token).ConfigureAwait(false);
                    }
                    // From here on, a failure in any later step deletes the MP3.
                    audioCreated = true;
                }

                string vtt;
                // The audio is reopened from disk because the speech stream has already been
                // consumed by the copy.
                using (var output = new FileStream(audioPath, FileMode.Open, FileAccess.Read, FileShare.Read))
                using (var vttStream = await _transcriptionService.TranscribeToVttStreamAsync(output, audioFilename, token).ConfigureAwait(false))
                {
                    if (vttStream == null)
                        throw new InvalidOperationException("The transcription service returned no VTT data.");

                    if (vttStream.CanSeek)
                        vttStream.Position = 0;

                    using (var reader = new StreamReader(vttStream, Encoding.UTF8, true, 4096, true))
                    {
                        vtt = await reader.ReadToEndAsync().ConfigureAwait(false);
                    }
                }

                token.ThrowIfCancellationRequested();
                // Written without a byte order mark; a null transcription result becomes an empty
                // file.
                File.WriteAllText(captionsPath, vtt ?? string.Empty, new UTF8Encoding(false));
                captionsCreated = true;

                // New assets get a fixed description, an empty source, and autoPlay and loop set
                // to false.
                return JsonSerializer.Serialize(new
                {
                    success = true,
                    audioFilename = audioFilename,
                    captionsFilename = captionsFilename,
                    audioAsset = new
                    {
                        filename = audioFilename,
                        description = "AI-generated narration",
                        source = string.Empty,
                        mediaOptions = new
                        {
                            captionsFile = captionsFilename,
                            autoPlay = false,
                            loop = false
                        }
                    },
                    vtt = vtt ?? string.Empty
                });
            }
            catch
            {
                // Captions are removed before audio, and each deletion runs only if this call
                // wrote that file.
                TryDeleteCreatedFile(captionsPath, captionsCreated);
                TryDeleteCreatedFile(audioPath, audioCreated);
                throw;
            }
        }

        /// <summary>
        /// Resolves tokens in the MediaPath project property through a Detokenizer over the current
        /// database. It throws when the property is blank or the resolved directory does not exist,
        /// so callers get either an existing directory or an exception.
        /// </summary>
        private static string ResolveMediaDirectory()
        {
            var pathToken = ProjectProperties.Media.GetString("MediaPath", string.Empty);
            if (string.IsNullOrWhiteSpace(pathToken))
                throw new InvalidOperationException("The project MediaPath is not configured.");

            var detokenizer = new Detokenizer(StateData.Database);
            var mediaDirectory = detokenizer.DetokenizePath(pathToken);
            if (string.IsNullOrWhiteSpace(mediaDirectory) || !Directory.Exists(mediaDirectory))
                throw new DirectoryNotFoundException("The resolved project media path does not exist: " + mediaDirectory);

            return mediaDirectory;
        }

        /// <summary>
        /// Returns caption text only when the asset names a .vtt file that lies inside the media
        /// directory, exists, and starts with WEBVTT after any BOM or whitespace. Any failure,
        /// including an unresolvable media directory, yields null, so the caller moves on to the
        /// later steps.
        /// </summary>
        private static string? TryReadExistingTiming(AssetData? audioAsset)
        {
            var captionsFile = audioAsset?.MediaOptions?.CaptionsFile;
            if (string.IsNullOrWhiteSpace(captionsFile))
                return null;

            try
            {
                if (!string.Equals(Path.GetExtension(captionsFile), ".vtt", StringComparison.OrdinalIgnoreCase))
                    return null;

                var mediaDirectory = ResolveMediaDirectory();
                // Trimming trailing separators and then adding one gives a prefix such as
                // C:\Media\, so C:\MediaOld\x.vtt, or a name like ..\x.vtt that resolves outside,
                // fails the case-insensitive StartsWith test.
                var mediaDirectoryFull = Path.GetFullPath(mediaDirectory).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar);
                var mediaPrefix = mediaDirectoryFull + Path.DirectorySeparatorChar;
                var captionsPath = Path.GetFullPath(Path.Combine(mediaDirectory, captionsFile));
                if (!captionsPath.StartsWith(mediaPrefix, StringComparison.OrdinalIgnoreCase))
                    return null;

                if (!File.Exists(captionsPath))
                    return null;

                var vtt = File.ReadAllText(captionsPath, Encoding.UTF8);
                return !string.IsNullOrWhiteSpace(vtt) && vtt.TrimStart('\uFEFF', ' ', '\t', '\r', '\n').StartsWith("WEBVTT", StringComparison.OrdinalIgnoreCase)
                    ? vtt
                    : null;
            }
            catch
            {
                return null;
            }
        }

        /// <summary>
        /// Applies the same containment test to the asset's audio filename and returns the full
        /// path only when that file exists; any error yields null.
        /// </summary>
        private static string? TryResolveExistingAudioPath(AssetData? audioAsset)
        {
            var filename = audioAsset?.Filename;
            if (string.IsNullOrWhiteSpace(filename))
                return null;

            try
            {
                var mediaDirectory = ResolveMediaDirectory();
                var mediaDirectoryFull = Path.GetFullPath(mediaDirectory).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar);
                var mediaPrefix = mediaDirectoryFull + Path.DirectorySeparatorChar;
                var audioPath = Path.GetFullPath(Path.Combine(mediaDirectory, filename));
                return audioPath.StartsWith(mediaPrefix, StringComparison.OrdinalIgnoreCase) && File.Exists(audioPath)
                    ? audioPath
                    : null;
            }
            catch
            {
                return null;
            }
        }

        /// <summary>
        /// Prefers the audio name with a .vtt extension: intro.mp3 gives intro.vtt, or
        /// intro_captions_ plus 32 hex digits and .vtt when intro.vtt is taken. A blank audio name
        /// falls back to audio_captions.
        /// </summary>
        private static string CreateAvailableCaptionsFilename(string mediaDirectory, string? audioBaseName)
        {
            var baseName = string.IsNullOrWhiteSpace(audioBaseName) ? "audio_captions" : audioBaseName;
            var candidate = baseName + ".vtt";
            if (!File.Exists(Path.Combine(mediaDirectory, candidate)))
                return candidate;

            return baseName + "_captions_" + Guid.NewGuid().ToString("N") + ".vtt";
        }

        /// <summary>
        /// A null message is serialized as an empty string.
        /// </summary>
        private static string SerializeError(string message)
        {
            return JsonSerializer.Serialize(new { success = false, message = message ?? string.Empty });
        }

        /// <summary>
        /// Acts only when created is true and swallows any error, so cleanup never replaces the
        /// exception being rethrown.
        /// </summary>
        private static void TryDeleteCreatedFile(string path, bool created)
        {
            if (!created || string.IsNullOrWhiteSpace(path))
                return;

            try
            {
                if (File.Exists(path))
                    File.Delete(path);
            }
            catch
            {
                // Best-effort cleanup for validation/provider failures before the lesson asset is added.
            }
        }
    }
}
