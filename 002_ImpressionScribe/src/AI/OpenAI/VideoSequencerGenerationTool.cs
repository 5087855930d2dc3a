/*
 * Produces a WebVTT caption file for a video asset and reports the result as a JSON string.
 * GetOrTranscribeAsync first checks that the video lies inside the resolved project media folder.
 * It then reuses a referenced .vtt file if that file is inside the same folder and starts with
 * WEBVTT. Otherwise it runs the bundled ffmpeg to pull 16 kHz mono WAV into memory, hands it to
 * the transcription service, checks the returned header, writes the file beside the video and
 * returns a clone of the asset that names it. A missing video gives error JSON; later failures
 * surface as exceptions.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Runtime.CompilerServices;
using System.Text;
using System.Text.Json;
using System.Threading;
using System.Threading.Tasks;
using Impression.Components;
using Impression.Persistence;

namespace ImpressionScribe.AI.OpenAI
{
    // Resolves or generates the timed captions used for synchronized playback in
    // a Video Sequencer storyboard. This class intentionally does not know
    // about OpenAI, Whisper, or any other provider. A supplied transcription
    // service supplies VTT data; the process below owns MediaPath resolution,
    // ffmpeg, file creation, and cleanup of new artifacts on failure.
    internal sealed class VideoSequencerGenerationTool
    {
        private readonly IAiTranscriptionService _transcriptionService;

        public VideoSequencerGenerationTool(IAiSession session)
        {
            if(session == null)
                throw new ArgumentNullException(nameof(session));
            // Fails at construction, so a session without transcription never yields a tool that
            // fails only when called.
            _transcriptionService = session.Transcription ?? throw new InvalidOperationException("The AI session does not provide a transcription service.");
        }

        // Returns JSON:
        // - { success: true, reusedExisting, videoFile, captionsFile, asset, vtt }
        // - { success: false, message }
        //
        // The caller remains responsible for handing a new asset to the
        // storyboard tool. Lesson code is not modified by this class.
        public async Task<string> GetOrTranscribeAsync(AssetData existingVideoAsset, CancellationToken token)
        {
            // A null asset, a blank filename, an unresolvable media folder or a path outside it
            // all end here as the same error JSON, not as an exception.
            if(!TryResolveExistingVideoPath(existingVideoAsset, out var videoPath))
                return SerializeError("An existing video file is required for a Video Sequencer storyboard.");

            // A hand-edited or valid preparation VTT is never overwritten. Only
            // a confirmed missing timing artifact causes transcription API use.
            string vtt = TryReadExistingTiming(existingVideoAsset);
            if(vtt != null)
                return SerializeSuccess(existingVideoAsset, vtt, true);

            // Resolved again here, and unlike the guarded call inside TryResolveExistingVideoPath,
            // this call can throw.
            var mediaDirectory = ResolveMediaDirectory();
            // The name is chosen before transcription, but the file is created only after the VTT
            // has been received and checked.
            var captionsFilename = CreateAvailableCaptionsFilename(mediaDirectory, Path.GetFileNameWithoutExtension(existingVideoAsset.Filename));
            var captionsPath = Path.Combine(mediaDirectory, captionsFilename);
            // Set only after the FileStream opens. A CreateNew failure on a name that appeared
            // meanwhile therefore never deletes that other file.
            bool captionsCreated = false;

            try
            {
                token.ThrowIfCancellationRequested();
                // Both streams are disposed when this block ends; the audio stays in memory for
                // the whole transcription call.
                using(var audioStream = await ExtractAudioToStreamAsync(videoPath, token).ConfigureAwait(false))
                using(var vttStream = await _transcriptionService.TranscribeToVttStreamAsync(audioStream, "video_audio.wav", token).ConfigureAwait(false))
                {
                    if(vttStream == null)
                        throw new InvalidOperationException("The transcription service returned no VTT data.");
                    // Rewinds a stream the service may have left at its end; a non-seekable stream
                    // is read from its current position.
                    if(vttStream.CanSeek)
                        vttStream.Position = 0;

                    // leaveOpen leaves disposal of vttStream to the outer using that owns it.
                    using(var reader = new StreamReader(vttStream, Encoding.UTF8, detectEncodingFromByteOrderMarks: true, bufferSize: 4096, leaveOpen: true))
                        vtt = await reader.ReadToEndAsync().ConfigureAwait(false);
                }

                if(!IsValidVtt(vtt))
                    throw new InvalidOperationException("The transcription service returned invalid VTT data.");

                token.ThrowIfCancellationRequested();
                // CreateNew throws if a file of this name exists, so an existing caption file is
                // never overwritten.
                using(var output = new FileStream(captionsPath, FileMode.CreateNew, FileAccess.Write, FileShare.Read))
                using(var writer = new StreamWriter(output, new UTF8Encoding(encoderShouldEmitUTF8Identifier: false)))
                {
                    captionsCreated = true;
                    await writer.WriteAsync(vtt).ConfigureAwait(false);
                }

                // The caller's asset is never mutated. A clone carries the new
                // timing through; the lesson itself is not committed here.
                var clone = (AssetData)existingVideoAsset.Clone();
                // The clone gets MediaOptions when it has none, so CaptionsFile can be set.
                if(clone.MediaOptions == null)
                    clone.MediaOptions = new MediaOptions();

                clone.MediaOptions.CaptionsFile = captionsFilename;
                return SerializeSuccess(clone, vtt, false);
            }
            catch
            {
                // Remove only files created by this invocation. The existing
                // video and its original metadata are never a delete target.
                TryDeleteCreatedFile(captionsPath, captionsCreated);
                throw;
            }
        }

        /// <summary>
        /// Accepts only a file that exists and whose full path lies inside the media folder.
        /// Example: "..\clip.mp4" resolves one level above the folder and fails the prefix test. A
        /// rooted filename elsewhere fails too, since Path.Combine then returns it unchanged. Any
        /// exception, including an unset MediaPath, returns false.
        /// </summary>
        internal static bool TryResolveExistingVideoPath(AssetData videoAsset, out string videoPath)
        {
            videoPath = null;
            var filename = videoAsset?.Filename;
            if(string.IsNullOrWhiteSpace(filename))
                return false;

            try
            {
                var mediaDirectory = ResolveMediaDirectory();
                var root = Path.GetFullPath(mediaDirectory).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar);
                // The trailing separator keeps a sibling folder whose name merely begins with the
                // media folder's name from passing the prefix test.
                var prefix = root + Path.DirectorySeparatorChar;
                var candidate = Path.GetFullPath(Path.Combine(mediaDirectory, filename));
                if(!candidate.StartsWith(prefix, StringComparison.OrdinalIgnoreCase) || !File.Exists(candidate))
                    return false;

                videoPath = candidate;
                return true;
            }
            catch
            {
                return false;
            }
        }

        // System.Diagnostics.Process supports asynchronous redirected-stream
        // reads and Exited events. Output is WAV bytes; stderr is separately
        // drained and is deliberately never part of the returned stream.
        private static async Task<Stream> ExtractAudioToStreamAsync(string videoPath, CancellationToken token)
        {
            // ffmpeg is expected under Resources\Tools\ffmpeg in the application base directory.
            string execFilePath = Path.Combine(new string[] { AppDomain.CurrentDomain.BaseDirectory, "Resources", "Tools", "ffmpeg", "ffmpeg.exe" });
            if(!File.Exists(execFilePath))
                throw new FileNotFoundException("The video audio extraction tool was not found.", execFilePath);

            var output = new MemoryStream();
            // -vn drops video; the output is 16-bit little-endian PCM at 16000 Hz, one channel, as
            // WAV on standard output.
            string arguments = "-i \"" + videoPath + "\" -vn -acodec pcm_s16le -ar 16000 -ac 1 -f wav pipe:1";

            using(var process = new Process())
            {
                process.StartInfo = new ProcessStartInfo
                {
                    FileName = execFilePath,
                    Arguments = arguments,
                    RedirectStandardOutput = true,
                    RedirectStandardError = true,
                    UseShellExecute = false,
                    CreateNoWindow = true
                };
                // Needed for Exited to fire, and set before Start so that an early exit is still
                // reported.
                process.EnableRaisingEvents = true;

                // Continuations run asynchronously, so the awaiting code does not resume on the
                // thread that raises Exited.
                var exited = new TaskCompletionSource<int>(TaskCreationOptions.RunContinuationsAsynchronously);
                process.Exited += (sender, args) =>
                {
                    try
                    {
                        // Errors from reading ExitCode on a disposed or unusable process are
                        // swallowed; TrySetResult tolerates a second completion.
                        exited.TrySetResult(process.ExitCode);
                    }
                    catch(ObjectDisposedException) { }
                    catch(InvalidOperationException) { }
                };

                if(!process.Start())
                    throw new InvalidOperationException("The video audio extraction tool could not be started.");
                // Completes the exit task directly if the process has already ended; TrySetResult
                // ignores whichever of this and Exited comes second.
                if(process.HasExited)
                    exited.TrySetResult(process.ExitCode);

                // stdout and stderr are drained concurrently, so neither pipe can fill and stall
                // ffmpeg while the other is awaited.
                var copyOutput = process.StandardOutput.BaseStream.CopyToAsync(output, 81920, token);
                var readErrors = process.StandardError.ReadToEndAsync();

                // Cancellation kills ffmpeg, which ends the waits below.
                // ThrowIfCancellationRequested then reports it as OperationCanceledException
                // rather than an exit-code error.
                using(token.Register(() =>
                {
                    try { if(!process.HasExited) process.Kill(); }
                    catch { /* Expected when the process has already exited. */ }
                }))
                {
                    int exitCode = await exited.Task.ConfigureAwait(false);
                    await copyOutput.ConfigureAwait(false);
                    string stderr = await readErrors.ConfigureAwait(false);
                    token.ThrowIfCancellationRequested();

                    // The message carries the tail of stderr, at most 1000 characters.
                    if(exitCode != 0)
                    {
                        string detail = string.IsNullOrWhiteSpace(stderr) ? string.Empty : " " + LimitErrorText(stderr);
                        throw new InvalidOperationException("Could not extract audio from the selected video." + detail);
                    }
                }
            }

            // A zero exit code with no bytes of output still counts as failure; the stream is
            // freed before throwing.
            if(output.Length == 0)
            {
                output.Dispose();
                throw new InvalidOperationException("The selected video does not contain a usable audio track.");
            }

            // Rewound so the transcription service reads from the first byte.
            output.Position = 0;
            return output;
        }

        /// <summary>
        /// Returns the caption text only for a .vtt reference that passes the same containment
        /// check as the video and starts with WEBVTT. Null means a new file must be generated.
        /// </summary>
        private static string TryReadExistingTiming(AssetData videoAsset)
        {
            string captionsFile = videoAsset?.MediaOptions?.CaptionsFile;
            if(string.IsNullOrWhiteSpace(captionsFile) || !string.Equals(Path.GetExtension(captionsFile), ".vtt", StringComparison.OrdinalIgnoreCase))
                return null;

            try
            {
                var mediaDirectory = ResolveMediaDirectory();
                var root = Path.GetFullPath(mediaDirectory).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar);
                var prefix = root + Path.DirectorySeparatorChar;
                var candidate = Path.GetFullPath(Path.Combine(mediaDirectory, captionsFile));
                if(!candidate.StartsWith(prefix, StringComparison.OrdinalIgnoreCase) || !File.Exists(candidate))
                    return null;

                string vtt = File.ReadAllText(candidate, Encoding.UTF8);
                return IsValidVtt(vtt) ? vtt : null;
            }
            catch
            {
                // Treat an untrusted or unreadable preparation file as absent
                // and let the explicit tool generate a new artifact.
                return null;
            }
        }

        // Resolves the project's configured media path to an existing directory.
        private static string ResolveMediaDirectory()
        {
            // A blank project value throws rather than falling back to a default.
            var mediaPath = ProjectProperties.Media.GetString("MediaPath", string.Empty);
            if(string.IsNullOrWhiteSpace(mediaPath))
                throw new InvalidOperationException("The project MediaPath is not configured.");

            var detokenizer = new Detokenizer(StateData.Database);
            // The stored path goes through DetokenizePath, and the result must name an existing
            // directory.
            var resolved = detokenizer.DetokenizePath(mediaPath);
            if(string.IsNullOrWhiteSpace(resolved) || !Directory.Exists(resolved))
                throw new DirectoryNotFoundException("The resolved project media path does not exist: " + resolved);
            return resolved;
        }

        private static string CreateAvailableCaptionsFilename(string mediaDirectory, string videoBaseName)
        {
            // Example: "intro" yields "intro.vtt"; if that file exists, the name is
            // "intro_captions_" plus 32 hex digits plus ".vtt". A blank base name becomes
            // "video_captions".
            var safeBase = string.IsNullOrWhiteSpace(videoBaseName) ? "video_captions" : videoBaseName;
            var filename = safeBase + ".vtt";
            if(!File.Exists(Path.Combine(mediaDirectory, filename)))
                return filename;

            return safeBase + "_captions_" + Guid.NewGuid().ToString("N") + ".vtt";
        }

        private static bool IsValidVtt(string value)
        {
            // Only the header is checked: a leading BOM, spaces, tabs and line breaks are skipped,
            // then "WEBVTT" must follow in any case. Cue content is not validated.
            return !string.IsNullOrWhiteSpace(value) && value.TrimStart('\uFEFF', ' ', '\t', '\r', '\n').StartsWith("WEBVTT", StringComparison.OrdinalIgnoreCase);
        }

        private static string LimitErrorText(string value)
        {
            var text = (value ?? string.Empty).Trim();
            // Keeps the last 1000 characters. Example: 2500 characters of trimmed stderr keep
            // characters 1500 to 2499.
            return text.Length <= 1000 ? text : text.Substring(text.Length - 1000);
        }

        private static string SerializeSuccess(AssetData asset, string vtt, bool reusedExisting)
        {
            // Null strings become empty; captionsFile appears both at the top level and inside
            // mediaOptions.
            var options = asset.MediaOptions ?? new MediaOptions();
            return JsonSerializer.Serialize(new
            {
                success = true,
                reusedExisting = reusedExisting,
                videoFile = asset.Filename ?? string.Empty,
                captionsFile = options.CaptionsFile ?? string.Empty,
                asset = new
                {
                    filename = asset.Filename ?? string.Empty,
                    description = asset.Description ?? string.Empty,
                    source = asset.Source ?? string.Empty,
                    mediaOptions = new
                    {
                        captionsFile = options.CaptionsFile ?? string.Empty,
                        autoPlay = options.AutoPlay,
                        loop = options.Loop,
                        width = options.Width,
                        height = options.Height
                    }
                },
                vtt = vtt ?? string.Empty
            });
        }

        private static string SerializeError(string message)
        {
            return JsonSerializer.Serialize(new { success = false, message = message ?? string.Empty });
        }

        private static void TryDeleteCreatedFile(string path, bool created)
        {
            // Does nothing unless this call created the file.
            if(!created || string.IsNullOrWhiteSpace(path))
                return;
            try
            {
                if(File.Exists(path))
                    File.Delete(path);
            }
            catch
            {
                // Cleanup is best effort; the original failure is rethrown.
            }
        }
    }
}
