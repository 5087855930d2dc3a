/*
 * Shows a language model the canvas stage as the learner sees it, as a PNG with a labelled
 * coordinate grid, and first creates the background picture when none exists. GetOrGenerateAsync
 * reads the stage size and stretch mode from project and storyboard properties through GetStage.
 * It then looks for an existing file under the persisted asset name, the planned name and the
 * scratch name. If no file is found and generation cannot run, it returns JSON with no image.
 * Otherwise it edits a basedOn picture or generates a new one, writes it to the media folder and
 * renders it through Render. WPF imaging work in Render and CropToStageAspect is sent to the UI
 * dispatcher by RunOnUiThread, and every file name passes through NormalizePngName and
 * ResolveMediaFile before it touches disk.
 */
using System;
using System.Globalization;
using System.IO;
using System.Text;
using System.Text.Json;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using System.Windows.Threading;
using Impression.Components;
using Impression.Persistence;
using ImpressionCanvas;
using OpenAI.Images;
using OpenAI.Responses;

namespace ImpressionScribe.AI.OpenAI
{
    /// <summary>
    /// Shows the model the storyboard's canvas background (the .png that canvas elements are
    /// drawn over) with a coordinate grid, so elements can be placed over what they highlight
    /// instead of guessed. Where the background does not exist yet, it can be generated first
    /// from a description through the AI session's image service.
    /// </summary>
    internal sealed class CanvasBackgroundTool
    {
        /// <summary>Grid spacing, in canvas units.</summary>
        private const int GridSpacing = 100;

        /// <summary>
        /// Null when there is no session or the session has no image service. GetOrGenerateAsync
        /// then reports generation as unavailable instead of calling GenerateAsync. EditAsync
        /// additionally needs this to be an OpenAiImageService.
        /// </summary>
        private readonly IAiImageService? _images;

        /// <summary>
        /// The stage size in canvas units and how the background is stretched onto it, built by
        /// GetStage. Render, GenerateAsync, EditAsync and the JSON results all share this one
        /// value.
        /// </summary>
        private sealed class StageInfo
        {
            public int Width;
            public int Height;
            public Stretch Stretch;
        }

        /// <summary>
        /// The Guidance text names this function literally, so both strings must change together.
        /// </summary>
        public const string ToolName = "get_canvas_background";

        /// <summary>The storyboard property holding the background asset, set by the planner.</summary>
        public const string PropertyName = "Background";

        /// <summary>
        /// A null session is accepted; the tool can then only show backgrounds that already exist.
        /// </summary>
        public CanvasBackgroundTool(IAiSession? session)
        {
            _images = session?.Images;
        }

        /// <summary>
        /// In strict mode every property must be listed as required and additionalProperties must
        /// be false. The model therefore sends empty strings, not omitted fields, to mean "only
        /// look".
        /// </summary>
        public static ResponseTool CreateTool() =>
            ResponseTool.CreateFunctionTool(
                functionName: ToolName,
                functionDescription:
                    "Shows the canvas stage with its background image, exactly as the learner sees it, with a coordinate grid. If the storyboard has no background file yet and a filename and description are given, generates the background first. Use it to place canvas elements that must line up with something in the picture.",
                functionParameters: BinaryData.FromString(
                    """
                    {
                      "type": "object",
                      "properties": {
                        "storyboardId": { "type": "string", "description": "The sbid of the canvas storyboard." },
                        "filename": { "type": "string", "description": "A unique descriptive .png filename for the background when it does not exist yet; empty to only look at an existing background." },
                        "description": { "type": "string", "description": "A specific, generation-ready description of the background picture when it does not exist yet; empty to only look at an existing background." },
                        "basedOn": { "type": "string", "description": "For a picture of the same scene in a new state (a switch moved, a door opened, a part removed): the filename of the earlier background it continues from, so the new picture keeps the same view and changes only what the description says. Empty for a new, unrelated picture." }
                      },
                      "required": ["storyboardId", "filename", "description", "basedOn"],
                      "additionalProperties": false
                    }
                    """),
                strictModeEnabled: true);

        /// <summary>
        /// Prompt text that tells the model when to call the tool and how to use its JSON. Keep the
        /// field names it mentions in step with the results built in GetOrGenerateAsync and Render.
        /// </summary>
        public static string Guidance =>
            "Canvas background rule: the storyboard property 'Background' (an asset) is the canvas background picture; canvas elements are drawn as a layer over it. When a canvas needs a picture behind its elements (equipment, a screen, a scene, a map), give it a Background rather than a full-stage graphic element. Before placing any element that must line up with something in that picture (a hotspot, a highlight shape with or without an action, an arrow, a label, a drop target), call get_canvas_background(storyboardId, filename, description). Pass the planned .png filename and a generation-ready description when the background does not exist yet; pass empty strings to look at an existing one. The returned image is the stage exactly as the learner sees it: image pixels are canvas coordinates, so set each element's Dimensions from where its target appears in the image. Choose a rectangle or a traced polygon for each target with the canvas polygon rule (a polygon when its rectangle would overlap another target or be mostly empty). Make hotspots cover the whole control or part generously. Put the returned backgroundAsset in storyboard.properties as Background, and set the returned stretchProperties there too so the editor and viewer draw the background exactly as you saw it. Reuse a background (pass the same filename) only while the scene does not change: steps that look at the same equipment in the same state share one picture. When a step changes the equipment's state (a switch moved, a door or panel opened, a part removed or installed), the step that follows must show that new state: give it a new background, with a filename that names the state and a description of the scene in that state, and pass basedOn as the previous background's filename so the new picture keeps the same view and changes only that part. Pass basedOn empty for an unrelated picture. If the tool reports that the background could not be generated, still set Background with the filename and description, and do not guess positions for elements that depend on the picture.";

        /// <summary>
        /// Every outcome sets Json. StagePng is set only when a picture was rendered, and Notice
        /// only when generation was skipped, failed or fell back. Cancellation is the only
        /// exception that leaves this method; other failures become a result.
        /// </summary>
        public async Task<CanvasBackgroundResult> GetOrGenerateAsync(Storyboard? storyboard, string? filename, string? description, string? basedOn, CancellationToken token)
        {
            // The stage is read first because every result, including the no-background one,
            // reports its width and height.
            var stage = GetStage(storyboard);
            // May be null. ResolveMediaFile then returns null for every name, so no file is found
            // and generation is skipped with the media-folder reason.
            var mediaDirectory = TryResolveMediaDirectory();

            // The storyboard's own background file wins, shown with its recorded description.
            var persistedAsset = storyboard?.Properties?.GetAsset(PropertyName);
            // This uses the name stored on the storyboard, not the filename argument. A background
            // already saved with the storyboard is shown even if the model asks for a different
            // one.
            var persistedPath = ResolveMediaFile(mediaDirectory, persistedAsset?.Filename);
            if (persistedPath != null && File.Exists(persistedPath))
                return Render(persistedPath, persistedAsset!.Filename, persistedAsset!.Description, stage, generated: false);

            // A filename argument overrides the persisted name, and either is forced to a .png
            // name. For example, "dir/Panel Open.jpg" becomes "Panel Open.png".
            var plannedName = NormalizePngName(!string.IsNullOrWhiteSpace(filename) ? filename : persistedAsset?.Filename);
            // The argument is trimmed before use; an empty argument falls back to the persisted
            // description.
            var plannedDescription = !string.IsNullOrWhiteSpace(description) ? description!.Trim() : persistedAsset?.Description?.Trim();
            // A name and a description are both needed to generate. Without either, the result
            // reports background=false with no Notice, because this is the normal "look only"
            // answer for a bare canvas.
            if (string.IsNullOrWhiteSpace(plannedName) || string.IsNullOrWhiteSpace(plannedDescription))
            {
                return new CanvasBackgroundResult
                {
                    Json = JsonSerializer.Serialize(new
                    {
                        background = false,
                        stage = new { width = stage.Width, height = stage.Height },
                        note = "This canvas has no background. If it needs a picture behind its elements, call again with a .png filename and a generation-ready description."
                    })
                };
            }

            // Scratch backgrounds carry a name prefix, so try both names.
            var scratchName = "__SCRATCH__" + Path.GetFileNameWithoutExtension(plannedName) + ".png";
            // Both candidates resolve inside the same media folder, so both are null together when
            // the folder is unknown.
            var plannedPath = ResolveMediaFile(mediaDirectory, plannedName);
            var scratchPath = ResolveMediaFile(mediaDirectory, scratchName);

            // An existing file is rendered without generating again, so steps that pass the same
            // filename share one picture.
            if (plannedPath != null && File.Exists(plannedPath))
                return Render(plannedPath, plannedName, plannedDescription, stage, generated: false);
            // A scratch file is shown under its scratch name, but with the planned description.
            if (scratchPath != null && File.Exists(scratchPath))
                return Render(scratchPath, scratchName, plannedDescription, stage, generated: false);

            // The same setting decides whether generation is skipped (None) and which name the new
            // file is written under (Scratch).
            var graphicsMode = LessonMediaSettings.GraphicsMode;
            string? skipReason = null;
            // The reasons are checked in order, so only the first that applies is reported: turned
            // off, then no image service, then no media folder.
            var turnedOff = graphicsMode == LessonGraphicsMode.None;
            if (turnedOff) skipReason = "canvas backgrounds are set to Don't generate in the Lesson assistant's advanced settings";
            else if (_images == null) skipReason = "image generation is not available in the current AI session";
            else if (plannedPath == null) skipReason = "the project media folder could not be resolved";

            // Skipping still returns the planned filename and description, so the model can set
            // Background and the picture can be made later.
            if (skipReason != null)
            {
                return new CanvasBackgroundResult
                {
                    Notice = turnedOff
                        ? "Canvas background '" + plannedName + "' was planned but not generated (canvas backgrounds are set to Don't generate). Create it in the Graphic Factory, then regenerate that storyboard to place elements on it."
                        : "The canvas background '" + plannedName + "' could not be generated (" + skipReason + "). Create it in the Graphic Factory, then regenerate that storyboard to place elements on it.",
                    Json = JsonSerializer.Serialize(new
                    {
                        ok = false,
                        generated = false,
                        unavailable = true,
                        message = (turnedOff ? "Background generation is turned off: " : "The background could not be generated: ") + skipReason + ".",
                        planned = new { filename = plannedName, description = plannedDescription, note = string.Empty },
                        stage = new { width = stage.Width, height = stage.Height },
                        nextStep = "Set storyboard.properties.Background to backgroundAsset. Do not guess positions for elements that must line up with the picture; leave them out. After the background is created in the Graphic Factory, regenerate this storyboard to place them."
                    }),
                    FileName = plannedName
                };
            }

            // In scratch mode the background is written under its scratch name.
            var scratch = graphicsMode == LessonGraphicsMode.Scratch;
            // The write target differs from the name shown to the model only in scratch mode.
            var targetName = scratch ? scratchName : plannedName;
            // The media folder resolved above, so plannedPath is not null here, and scratchPath
            // comes from the same folder.
            var targetPath = scratch ? scratchPath! : plannedPath!;
            try
            {
                // Uses the same name fallbacks as the storyboard lookup, so basedOn may name
                // either the plain or the scratch form. It is null when basedOn is empty or no
                // such file exists.
                var sourcePath = ResolveBackgroundFile(mediaDirectory, basedOn);
                byte[]? pngBytes = null;
                // An edit never uses the file it is about to overwrite as its source.
                if (sourcePath != null && !PathsEqual(sourcePath, targetPath))
                {
                    // An edit continues the earlier picture's view instead of inventing a new one.
                    // If it fails, the picture is generated from its description instead.
                    try { pngBytes = await EditAsync(sourcePath, plannedDescription!, stage, token); }
                    catch (OperationCanceledException) { throw; }
                    catch (Exception) { pngBytes = null; }
                }
                // This is recorded before the fallback below fills pngBytes, so the notice further
                // down can tell an edit from a generation.
                var edited = pngBytes != null;
                // Runs when there was no basedOn source, or when the edit threw anything other
                // than cancellation.
                pngBytes ??= await GenerateAsync(plannedDescription!, stage, token);

                // Checked after the awaits and before writing, so a cancellation that arrives
                // during generation leaves no file behind.
                token.ThrowIfCancellationRequested();
                // The read-only case is raised as cancellation, so the outer catch rethrows it
                // instead of reporting it as a failed generation.
                if (!StateData.CanEditLesson)
                    throw new OperationCanceledException("The lesson is read-only.");
                // Overwrites any file at the target path.
                File.WriteAllBytes(targetPath, pngBytes);

                // Render reads the file back from disk, so the model sees exactly the saved
                // picture.
                var result = Render(targetPath, targetName, plannedDescription!, stage, generated: true);
                // basedOn was given but no edit happened. Either the source file was not found, or
                // the edit failed or is unsupported, so the view may differ from the earlier step.
                if (!string.IsNullOrWhiteSpace(basedOn) && !edited)
                    result.Notice = "Canvas background '" + targetName + "' could not be made from '" + basedOn + "', so it was generated from its description; its view may not match the earlier step.";
                return result;
            }
            catch (OperationCanceledException)
            {
                // Cancellation goes to the caller rather than becoming a failure result.
                throw;
            }
            catch (Exception ex)
            {
                // A failed generation is reported back, so the storyboard is still planned and
                // can be regenerated.
                return new CanvasBackgroundResult
                {
                    Notice = "The canvas background '" + plannedName + "' could not be generated (" + ex.Message + "). Create it in the Graphic Factory, then regenerate that storyboard to place elements on it.",
                    Json = JsonSerializer.Serialize(new
                    {
                        ok = false,
                        generated = false,
                        unavailable = true,
                        message = "The background could not be generated: " + ex.Message + ".",
                        planned = new { filename = plannedName, description = plannedDescription, note = string.Empty },
                        stage = new { width = stage.Width, height = stage.Height },
                        nextStep = "Set storyboard.properties.Background to backgroundAsset. Do not guess positions for elements that must line up with the picture; leave them out. After the background is created in the Graphic Factory, regenerate this storyboard to place them."
                    }),
                    FileName = plannedName
                };
            }
        }

        // ------------------------------------------------------------------ stage

        private static StageInfo GetStage(Storyboard? storyboard)
        {
            // A missing collection is replaced by an empty one, so every lookup below falls back
            // to its default.
            var project = ProjectProperties.Canvas ?? new PersistedPropertiesCollection("properties");
            var local = storyboard?.Properties ?? new PersistedPropertiesCollection("properties");

            // Width and height always come from the project; a storyboard cannot change the stage
            // size.
            var width = project.GetInt("CanvasWidth", CanvasDefaults.BackgroundWidth);
            var height = project.GetInt("CanvasHeight", CanvasDefaults.BackgroundHeight);
            // Non-positive sizes fall back to the defaults. This keeps the aspect divisions and
            // the RenderTargetBitmap size valid.
            if (width <= 0) width = CanvasDefaults.BackgroundWidth;
            if (height <= 0) height = CanvasDefaults.BackgroundHeight;

            // A storyboard value is used only when the storyboard defines it; otherwise the
            // project value applies, and both default to true.
            var autoFill = local.Contains("BackgroundGraphicAutoFill")
                ? local.GetBoolean("BackgroundGraphicAutoFill", true)
                : project.GetBoolean("BackgroundGraphicAutoFill", true);
            // Uniform counts only while auto-fill is on.
            var uniform = autoFill && (local.Contains("BackgroundGraphicUniform")
                ? local.GetBoolean("BackgroundGraphicUniform", true)
                : project.GetBoolean("BackgroundGraphicUniform", true));

            // Auto-fill with uniform gives Uniform, auto-fill alone gives Fill, and no auto-fill
            // gives None. With both defaults true, the result is Uniform.
            return new StageInfo { Width = width, Height = height, Stretch = uniform ? Stretch.Uniform : autoFill ? Stretch.Fill : Stretch.None };
        }

        // ------------------------------------------------------------------ render

        private static CanvasBackgroundResult Render(string path, string fileName, string description, StageInfo stage, bool generated)
        {
            // Both locals are assigned inside the UI-thread action and read after RunOnUiThread
            // returns, which it does only once the action has run.
            byte[]? stagePng = null;
            var drawn = Rect.Empty;

            RunOnUiThread(() =>
            {
                BitmapFrame source;
                // OnLoad reads the whole image while the stream is open, so the file is closed as
                // soon as loading ends.
                using (var stream = new FileStream(path, FileMode.Open, FileAccess.Read, FileShare.Read))
                    source = BitmapFrame.Create(stream, BitmapCreateOptions.None, BitmapCacheOption.OnLoad);

                // The rectangle is in stage units. It is used both to draw the image and to report
                // drawnImage in the JSON.
                drawn = ComputeImageRect(source, stage);

                var visual = new DrawingVisual();
                RenderOptions.SetBitmapScalingMode(visual, BitmapScalingMode.HighQuality);
                using (var dc = visual.RenderOpen())
                {
                    // The white fill shows wherever the image does not cover the stage, such as
                    // the strip left by Uniform or the margin around a small image under None.
                    dc.DrawRectangle(Brushes.White, null, new Rect(0, 0, stage.Width, stage.Height));
                    // The clip stops an image larger than the stage (possible under None) from
                    // drawing past the stage edge.
                    dc.PushClip(new RectangleGeometry(new Rect(0, 0, stage.Width, stage.Height)));
                    dc.DrawImage(source, drawn);
                    dc.Pop();

                    // The grid goes over the image, so the labels read against any picture.
                    DrawGrid(dc, stage.Width, stage.Height);
                }

                // At 96 DPI one device-independent unit is one pixel. The output is therefore
                // stage.Width by stage.Height pixels, and its pixels are canvas coordinates.
                var target = new RenderTargetBitmap(stage.Width, stage.Height, 96, 96, PixelFormats.Pbgra32);
                target.Render(visual);

                var encoder = new PngBitmapEncoder();
                encoder.Frames.Add(BitmapFrame.Create(target));
                using var outStream = new MemoryStream();
                encoder.Save(outStream);
                stagePng = outStream.ToArray();
            });

            // The stage's stretch mode is reported as "uniform", "fill" or "none".
            var stretchName = stage.Stretch == Stretch.Uniform ? "uniform" : stage.Stretch == Stretch.Fill ? "fill" : "none";
            // The stretchProperties values follow from stage.Stretch. AutoFill is true for Fill
            // and Uniform, and Uniform is true only for Uniform.
            return new CanvasBackgroundResult
            {
                StagePng = stagePng,
                FileName = fileName,
                Json = JsonSerializer.Serialize(new
                {
                    ok = true,
                    generated,
                    background = new { filename = fileName, description = description ?? string.Empty, note = string.Empty },
                    stretchProperties = new
                    {
                        CanvasBackgroundGraphicAutoFill = new { type = "bool", value = stage.Stretch != Stretch.None },
                        CanvasBackgroundGraphicUniform = new { type = "bool", value = stage.Stretch == Stretch.Uniform }
                    },
                    stage = new { width = stage.Width, height = stage.Height, stretch = stretchName, drawnImage = new { left = (int)Math.Round(drawn.Left), top = (int)Math.Round(drawn.Top), width = (int)Math.Round(drawn.Width), height = (int)Math.Round(drawn.Height) } },
                    note = string.Format(CultureInfo.InvariantCulture, "The attached image is the {0}x{1} stage as the learner sees it. Image pixels are canvas coordinates (origin top-left). Grid lines are every {2} units and labelled. Set each element's Dimensions (left, top, width, height) from where its target appears in the image.", stage.Width, stage.Height, GridSpacing)
                })
            };
        }

        /// <summary>
        /// Works in WPF units (Width and Height), not pixel counts. The rectangle is always
        /// anchored at the top-left, not centred.
        /// </summary>
        private static Rect ComputeImageRect(BitmapSource source, StageInfo stage)
        {
            var iw = source.Width;
            var ih = source.Height;
            // An image with no size is treated as filling the whole stage.
            if (iw <= 0 || ih <= 0)
                return new Rect(0, 0, stage.Width, stage.Height);

            switch (stage.Stretch)
            {
                case Stretch.Fill:
                    return new Rect(0, 0, stage.Width, stage.Height);
                case Stretch.Uniform:
                {
                    // The smaller factor fits the whole image inside the stage. For example, a
                    // 1536x1024 image on a 1280x720 stage gives min(0.833, 0.703) = 0.703, so it
                    // is drawn at 1080x720 with an empty strip on the right.
                    var scale = Math.Min(stage.Width / iw, stage.Height / ih);
                    return new Rect(0, 0, iw * scale, ih * scale);
                }
                default:
                    // With None the image keeps its own size, and Render clips any part beyond the
                    // stage.
                    return new Rect(0, 0, iw, ih);
            }
        }

        /// <summary>
        /// Lines start one spacing in and stop before the edge, so none is drawn on the border. A
        /// 1280-wide stage gets vertical lines at 100 through 1200, each labelled with its
        /// coordinate.
        /// </summary>
        private static void DrawGrid(DrawingContext dc, int width, int height)
        {
            // Magenta lines and labels on a light backing, so they read against any picture
            // and cannot be mistaken for anything in it.
            var pen = new Pen(new SolidColorBrush(Color.FromArgb(110, 255, 0, 255)), 1);
            pen.Freeze();
            var typeface = new Typeface("Segoe UI");
            var labelBrush = new SolidColorBrush(Color.FromArgb(230, 255, 0, 255));
            var labelBack = new SolidColorBrush(Color.FromArgb(170, 255, 255, 255));
            // One pixel per unit matches the 96 DPI target that Render draws into.
            var pixelsPerDip = 1.0;

            for (var x = GridSpacing; x < width; x += GridSpacing)
            {
                // The half-unit offset centres the 1-unit pen on a pixel column, so each line is
                // drawn one pixel wide instead of blurring across two.
                dc.DrawLine(pen, new Point(x + 0.5, 0), new Point(x + 0.5, height));
                // X labels run along the top edge and y labels down the left edge, each 2 units
                // past its line.
                DrawLabel(dc, x.ToString(CultureInfo.InvariantCulture), new Point(x + 2, 2), typeface, labelBrush, labelBack, pixelsPerDip);
            }
            for (var y = GridSpacing; y < height; y += GridSpacing)
            {
                dc.DrawLine(pen, new Point(0, y + 0.5), new Point(width, y + 0.5));
                DrawLabel(dc, y.ToString(CultureInfo.InvariantCulture), new Point(2, y + 2), typeface, labelBrush, labelBack, pixelsPerDip);
            }
        }

        private static void DrawLabel(DrawingContext dc, string text, Point at, Typeface typeface, Brush brush, Brush back, double pixelsPerDip)
        {
            var formatted = new FormattedText(text, CultureInfo.InvariantCulture, FlowDirection.LeftToRight, typeface, 11, brush, pixelsPerDip);
            // The backing is 1 unit wider than the text on each side, so the label reads over any
            // part of the picture.
            dc.DrawRectangle(back, null, new Rect(at.X - 1, at.Y, formatted.Width + 2, formatted.Height));
            dc.DrawText(formatted, at);
        }

        // ------------------------------------------------------------------ generate

        private async Task<byte[]> GenerateAsync(string description, StageInfo stage, CancellationToken token)
        {
            // Pick a native size that matches the stage's proportions, so the picture is
            // drawn without being squashed or cropped unevenly.
            var proportion = (double)stage.Width / stage.Height;
            // Above 1.2 the landscape native size is used, below 0.83 the portrait one, and
            // otherwise the square one. A 1280x720 stage (1.78) asks for 1536x1024.
            var size = proportion > 1.2
                ? GeneratedImageSize.W1536xH1024
                : proportion < 0.83
                    ? GeneratedImageSize.W1024xH1536
                    : GeneratedImageSize.W1024xH1024;

            // The graphics quality comes from the lesson media settings, the same as in EditAsync.
            var options = new ImageGenerationOptions { Size = size, Quality = LessonMediaSettings.GraphicsQuality };

            var prompt = new StringBuilder();
            prompt.AppendLine("You are an AI image assistant for an educational authoring tool.");
            prompt.AppendLine("Create the full background picture for an interactive training screen. Learners will click on, or see highlights over, parts of this picture, so show every part named in the description clearly, unobstructed and in a realistic position.");
            prompt.AppendLine("Fill the whole frame edge to edge; no borders, frames or margins.");
            prompt.AppendLine("Do not place readable text in the image unless the description explicitly asks for text.");
            prompt.AppendLine("Return only the generated image.");
            prompt.AppendLine();
            prompt.AppendLine("Background description:");
            prompt.AppendLine(description);

            // Reference grounding for the open lesson is looked up from the description.
            var grounding = await ImageReferenceGrounding.ForOpenLessonAsync(description, token);
            if (grounding.Summary != null)
                Logger.LogText("Canvas background: " + grounding.Summary + ".");

            // _images is known to be non-null here because GetOrGenerateAsync returns before
            // generating when it is null.
            var images = await ImageReferenceGrounding.GenerateAsync(_images!, prompt.ToString(), grounding, 1, options, null, null, token);
            var pngBytes = images != null && images.Count > 0 ? images[0]?.PngBytes : null;
            if (pngBytes == null || pngBytes.Length == 0)
                throw new InvalidOperationException("no image was returned");

            // The native size rarely matches the stage exactly, so the result is cropped here.
            // EditAsync does not do this, because its output options already target the stage
            // size.
            return CropToStageAspect(pngBytes, stage);
        }

        /// <summary>
        /// Edits the source background towards the new scene, which keeps its view: the same
        /// camera, framing and position of every part, so elements placed for the source still
        /// line up, changed only where the description says.
        /// </summary>
        private async Task<byte[]> EditAsync(string sourcePath, string description, StageInfo stage, CancellationToken token)
        {
            // Only the OpenAI service offers this edit call. Any other service throws, and
            // GetOrGenerateAsync then generates from the description.
            if (_images is not OpenAiImageService openAiImages)
                throw new InvalidOperationException("image edits are not available in the current AI session");

            // Uses the same size choice as GenerateAsync, so an edit and a fresh generation for
            // one stage ask for the same native size.
            var proportion = (double)stage.Width / stage.Height;
            var size = proportion > 1.2
                ? GeneratedImageSize.W1536xH1024
                : proportion < 0.83
                    ? GeneratedImageSize.W1024xH1536
                    : GeneratedImageSize.W1024xH1024;

            // Edits keep the source's aspect ratio, so the source is padded to it first and the
            // finished picture cropped back to the stage.
            var aspect = size == GeneratedImageSize.W1536xH1024 ? 1.5
                : size == GeneratedImageSize.W1024xH1536 ? 2.0 / 3.0 : 1.0;
            // The source is padded to the native size's aspect: 1.5 for landscape, 2/3 for
            // portrait, 1 for square. A 1280x720 source is therefore padded to 3:2 before the
            // edit.
            var sourceBytes = GeneratedImageOutputProcessor.PadToAspect(File.ReadAllBytes(sourcePath), aspect);

            var prompt = new StringBuilder();
            prompt.AppendLine("Edit the supplied background picture of an interactive training screen to show the scene in a new state.");
            prompt.AppendLine("Keep the camera, viewpoint, framing, lighting and the position and size of every part exactly as in the source image: interactive elements are placed over this picture, and the learner sees it as the same scene a moment later.");
            prompt.AppendLine("Change only what the description below says is different. Fill the whole frame edge to edge; no borders or margins.");
            prompt.AppendLine("Do not place readable text in the image unless the description explicitly asks for text.");
            prompt.AppendLine("Return only the edited image.");
            prompt.AppendLine();
            prompt.AppendLine("The scene in its new state:");
            prompt.AppendLine(description);

            // Cover fill: the source keeps its composition (no letterbox bars over the background),
            // and small aspect differences crop instead of squashing.
            var images = await openAiImages.EditImageResultsWithModelAsync(
                prompt.ToString(),
                sourceBytes,
                Path.GetFileNameWithoutExtension(sourcePath) + ".png",
                1,
                new ImageGenerationOptions { Size = size, Quality = LessonMediaSettings.GraphicsQuality },
                openAiImages.DefaultModelOrDeployment,
                new GeneratedImageOutputOptions
                {
                    FitMode = GeneratedImageFitMode.Cover,
                    TargetWidth = stage.Width,
                    TargetHeight = stage.Height,
                    PreserveSourceLayout = true
                },
                token);

            // Like GenerateAsync, an empty answer is an error, so the caller falls back to
            // generation.
            var pngBytes = images != null && images.Count > 0 ? images[0]?.PngBytes : null;
            if (pngBytes == null || pngBytes.Length == 0)
                throw new InvalidOperationException("no image was returned");

            // Returned without CropToStageAspect, because the Cover output options already asked
            // for the stage width and height.
            return pngBytes;
        }

        /// <summary>
        /// The file a background name resolves to in the media folder: the name itself first,
        /// then its scratch name, then the name without the scratch prefix.
        /// </summary>
        private static string? ResolveBackgroundFile(string? mediaDirectory, string? fileName)
        {
            // The name is normalized first, so basedOn "panel" and "panel.jpg" both look for
            // "panel.png".
            var name = NormalizePngName(fileName);
            if (string.IsNullOrWhiteSpace(name)) return null;

            var inFolder = ResolveMediaFile(mediaDirectory, name);
            if (inFolder != null && File.Exists(inFolder)) return inFolder;

            // The scratch prefix is matched without regard to case. For example,
            // "__SCRATCH__panel.png" gives the bare name "panel.png".
            var bare = name!.StartsWith("__SCRATCH__", StringComparison.OrdinalIgnoreCase)
                ? name.Substring("__SCRATCH__".Length)
                : name;
            // For a name that already carried the prefix, this repeats the first lookup.
            var inScratch = ResolveMediaFile(mediaDirectory, "__SCRATCH__" + Path.GetFileNameWithoutExtension(bare) + ".png");
            if (inScratch != null && File.Exists(inScratch)) return inScratch;

            // The last try is the plain name without the scratch prefix.
            var inPool = ResolveMediaFile(mediaDirectory, bare);
            return inPool != null && File.Exists(inPool) ? inPool : null;
        }

        private static bool PathsEqual(string? a, string? b)
        {
            // Paths are compared case-insensitively after full-path expansion, and an empty path
            // never counts as equal.
            return !string.IsNullOrEmpty(a) && !string.IsNullOrEmpty(b)
                && string.Equals(Path.GetFullPath(a), Path.GetFullPath(b), StringComparison.OrdinalIgnoreCase);
        }

        // ------------------------------------------------------------------ media

        /// <summary>
        /// Generated images come in fixed native sizes, so the picture is cropped (not stretched)
        /// to the stage aspect and matches the canvas without distortion.
        /// </summary>
        private static byte[] CropToStageAspect(byte[] png, StageInfo stage)
        {
            // The input bytes are returned unchanged when no crop is needed.
            var result = png;
            RunOnUiThread(() =>
            {
                using var stream = new MemoryStream(png, writable: false);
                var source = BitmapFrame.Create(stream, BitmapCreateOptions.None, BitmapCacheOption.OnLoad);

                var targetAspect = (double)stage.Width / stage.Height;
                // Uses pixel counts, unlike ComputeImageRect, because the crop is cut in pixels.
                var sourceAspect = (double)source.PixelWidth / source.PixelHeight;
                var crop = source.PixelWidth;
                var cropH = source.PixelHeight;
                var width = crop;
                var height = cropH;
                // A wider source keeps its height and loses width; otherwise it keeps its width
                // and loses height. For example, 1536x1024 on a 1280x720 stage keeps the width and
                // crops the height to round(1536 / 1.778) = 864.
                if (sourceAspect > targetAspect)
                    width = (int)Math.Round(cropH * targetAspect);
                else
                    height = (int)Math.Round(crop / targetAspect);

                // If rounding already gives the source size, the action returns early and result
                // stays the original bytes.
                if (width == crop && height == cropH) return;

                // The crop is centred. In the example above it starts at y = (1024 - 864) / 2 =
                // 80.
                var cropped = new CroppedBitmap(source, new Int32Rect((crop - width) / 2, (cropH - height) / 2, width, height));
                var encoder = new PngBitmapEncoder();
                encoder.Frames.Add(BitmapFrame.Create(cropped));
                using var outStream = new MemoryStream();
                encoder.Save(outStream);
                result = outStream.ToArray();
            });
            return result;
        }

        private static string? TryResolveMediaDirectory()
        {
            try
            {
                // The stored media path may contain tokens. They are expanded against the open
                // database, and no database means no media folder.
                var mediaPath = ProjectProperties.Media.GetString("MediaPath", string.Empty);
                if (string.IsNullOrWhiteSpace(mediaPath) || StateData.Database == null) return null;
                var path = new Detokenizer(StateData.Database).DetokenizePath(mediaPath);
                // A folder that does not exist counts as unresolved, as does any exception on the
                // way.
                return string.IsNullOrWhiteSpace(path) || !Directory.Exists(path) ? null : path;
            }
            catch
            {
                return null;
            }
        }

        private static string? ResolveMediaFile(string? mediaDirectory, string? fileName)
        {
            if (string.IsNullOrWhiteSpace(mediaDirectory) || string.IsNullOrWhiteSpace(fileName)) return null;
            try
            {
                // Only the final name part is kept, so a filename carrying folders still resolves
                // directly inside the media folder.
                var safe = Path.GetFileName(fileName!.Trim());
                if (string.IsNullOrWhiteSpace(safe)) return null;
                // The trailing separator stops the prefix test from accepting a sibling folder
                // whose name merely starts with the same text.
                var root = Path.GetFullPath(mediaDirectory).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) + Path.DirectorySeparatorChar;
                var candidate = Path.GetFullPath(Path.Combine(mediaDirectory, safe));
                // The prefix test is case-insensitive, matching PathsEqual.
                return candidate.StartsWith(root, StringComparison.OrdinalIgnoreCase) ? candidate : null;
            }
            catch
            {
                return null;
            }
        }

        private static string? NormalizePngName(string? fileName)
        {
            if (string.IsNullOrWhiteSpace(fileName)) return null;
            // Any directory part and any extension are dropped before the name is rebuilt.
            var name = Path.GetFileNameWithoutExtension(Path.GetFileName(fileName!.Trim()));
            if (string.IsNullOrWhiteSpace(name)) return null;
            // Each invalid file-name character becomes an underscore.
            foreach (var c in Path.GetInvalidFileNameChars())
                name = name!.Replace(c, '_');
            // The extension is always .png, whatever was passed in.
            return name + ".png";
        }

        private static void RunOnUiThread(Action action)
        {
            // Without a running application there is no dispatcher, and the action runs on the
            // calling thread.
            var dispatcher = Application.Current?.Dispatcher;
            // On the UI thread the action runs directly. Elsewhere Invoke blocks until it has
            // finished, which Render and CropToStageAspect rely on when reading their captured
            // results.
            if (dispatcher == null || dispatcher.CheckAccess())
                action();
            else
                dispatcher.Invoke(action);
        }
    }
}
