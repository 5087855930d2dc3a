/*
 * Checks each text element of a storyboard JSON against the height the editor's canvas renderer
 * says its text needs. When a box can grow it is enlarged in place; when it cannot, a message is
 * collected instead. TryFit runs FitOnUiThread on the application dispatcher. FitOnUiThread
 * gathers canvas elements, skips text that is unchanged from the saved lesson, and measures the
 * rest through MeasureHeight on a fresh CanvasEditor that uses the persisted default font. Heights
 * are written into the passed storyboard even when other elements produce errors.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using ImpressionCanvas;
using Impression.Persistence;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace ImpressionScribe.AI
{
    /// <summary>
    /// Measures canvas text with the editor's own renderer. A text box that is
    /// too small grows when this neither overlaps another element nor extends
    /// below the canvas; otherwise the text is reported so the layout can be reflowed.
    /// </summary>
    internal static class CanvasTextFitValidator
    {
        /// <summary>
        /// Success is an empty or null message string; the storyboard may already have been
        /// modified when this returns, whether it succeeds or fails.
        /// </summary>
        internal static bool TryFit(JObject storyboard, out string errors)
        {
            string result = null;
            // The closure writes into result so the outcome can be read after the dispatcher has
            // run it.
            Action measure = () => { result = FitOnUiThread(storyboard); };
            var dispatcher = System.Windows.Application.Current?.Dispatcher;
            if (dispatcher == null) { errors = "Canvas text fitting requires the editor UI dispatcher."; return false; }
            try
            {
                // Either path finishes the measurement before result is read, because Invoke
                // blocks until the dispatcher has executed the delegate.
                if (dispatcher.CheckAccess()) measure();
                else dispatcher.Invoke(measure);
                errors = result;
                return string.IsNullOrEmpty(result);
            }
            catch (Exception ex) { errors = "Could not measure canvas text: " + ex.Message; return false; }
        }

        /// <summary>
        /// Finds objects at any depth, the root included, whose "type" is "canvasElement" in any
        /// letter case; a null root yields an empty list.
        /// </summary>
        private static List<JObject> Elements(JObject root) =>
            root?.DescendantsAndSelf().OfType<JObject>().Where(o => string.Equals((string)o["type"], "canvasElement", StringComparison.OrdinalIgnoreCase)).ToList()
            ?? new List<JObject>();

        /// <summary>Element bounds (x1,y1,x2,y2 for lines).</summary>
        private static Rect Bounds(JObject element)
        {
            var d = element["props"]?["Dimensions"]?["value"];
            if (d == null) return Rect.Empty;
            double x = (double?)d["left"] ?? 0, y = (double?)d["top"] ?? 0;
            double w = (double?)d["width"] ?? 0, h = (double?)d["height"] ?? 0;
            // Line shapes keep their second endpoint in width/height, so the rect spans two
            // points, and Inflate gives straight lines some area; a line from (10,20) to (10,80)
            // becomes x 9, y 19, width 2, height 62.
            if (string.Equals((string)element["props"]?["DisplayType"]?["value"], "shape", StringComparison.OrdinalIgnoreCase)
                && string.Equals((string)element["props"]?["ShapeType"]?["value"], "line", StringComparison.OrdinalIgnoreCase))
            {
                var line = new Rect(new Point(x, y), new Point(w, h)); line.Inflate(1, 1); return line;
            }
            // Negative sizes clamp to zero, which FitOnUiThread then skips as unmeasurable.
            return new Rect(x, y, Math.Max(0, w), Math.Max(0, h));
        }

        /// <summary>
        /// Strict comparisons mean edges that only touch do not count; a box ending at y 100 and
        /// one starting at y 100 do not overlap.
        /// </summary>
        private static bool Overlaps(Rect a, Rect b) =>
            !a.IsEmpty && !b.IsEmpty && a.Left < b.Right && a.Right > b.Left && a.Top < b.Bottom && a.Bottom > b.Top;

        private static string FitOnUiThread(JObject storyboard)
        {
            var elements = Elements(storyboard);
            var texts = elements.Where(e => string.Equals((string)e["props"]?["DisplayType"]?["value"], "text", StringComparison.OrdinalIgnoreCase)).ToList();
            if (texts.Count == 0) return null;

            // A measurement depends only on the text properties + dimensions: skip
            // elements unchanged from the saved lesson.
            var savedElements = new List<JObject>();
            var id = (string)storyboard["sbid"];
            // The saved copy is used only when a lesson is loaded and holds this storyboard id;
            // otherwise every text element is measured.
            if (StateData.Lesson != null && !string.IsNullOrEmpty(id) && StateData.Lesson.Storyboards.Contains(id))
                savedElements = Elements(JObject.Parse(StateData.Lesson.Storyboards[id].ToJsonString(false, Formatting.None)));

            var canvas = new CanvasEditor();
            // Supply the persisted default font before constructing measurable
            // text objects.
            var savedCanvasProperties = ProjectProperties.GetCollection().GetPPC("canvas", new PersistedPropertiesCollection("properties"));
            canvas.DefaultFontStyle = savedCanvasProperties.GetFont("DefaultFont", CanvasDefaults.FontStyle);
            int canvasHeight = savedCanvasProperties.GetInt("CanvasHeight", CanvasDefaults.BackgroundHeight);
            // A zero or negative stored height falls back to the default canvas height.
            if (canvasHeight <= 0) canvasHeight = CanvasDefaults.BackgroundHeight;

            var errors = new List<string>();
            foreach (var element in texts)
            {
                var props = (JObject)element["props"];
                var old = savedElements.FirstOrDefault(e => (string)e["id"] == (string)element["id"]);
                // Skips only when all five properties deep-equal the saved ones; a property
                // missing from both sides counts as equal.
                if (old != null && new[] { "Text", "IsHtml", "UseCustomFont", "CustomFont", "Dimensions" }
                    .All(p => JToken.DeepEquals(old["props"]?[p], props[p])))
                    continue;
                var rect = Bounds(element);
                // A non-empty Bounds also guarantees that Dimensions.value exists, which the
                // height write below relies on.
                if (rect.IsEmpty || rect.Width <= 0 || rect.Height <= 0) continue;
                int needed = MeasureHeight(canvas, element, rect.Width);
                if (needed <= rect.Height) continue; // fits

                // Growth is downward only: position and width stay, and only the height becomes
                // the measured value.
                var expanded = new Rect(rect.X, rect.Y, rect.Width, needed);
                // Elements that already overlap the original box are ignored, so only a collision
                // newly created by growing blocks the resize.
                var blocker = elements.FirstOrDefault(e => !ReferenceEquals(e, element)
                    && !Overlaps(rect, Bounds(e))      // already a collision (warning path)
                    && Overlaps(expanded, Bounds(e)));  // growing the box would create one

                // When the box would both leave the canvas and hit an element, the message names
                // the canvas edge.
                if (expanded.Bottom > canvasHeight || blocker != null)
                {
                    // Report everything that the caller must reflow together.
                    errors.Add("Canvas text '" + (string)element["id"] + "' needs at least " + needed
                        + " pixels height at its current width of " + rect.Width.ToString()
                        + " (currently " + rect.Height.ToString() + "). Reflow/reposition the layout to fit the text without "
                        + (expanded.Bottom > canvasHeight ? "extending below the canvas." : "overlapping element '" + (string)blocker["id"] + "'."));
                }
                else
                {
                    // Writes the needed height back into the caller's storyboard JSON.
                    props["Dimensions"]["value"]["height"] = needed;
                }
            }
            // An empty list joins to an empty string, which TryFit reads as success.
            return string.Join("\n", errors);
        }

        internal static int MeasureHeight(CanvasEditor canvas, JObject element, double width)
        {
            // Builds from a deep clone so constructing the measurable text object works on a copy
            // rather than the caller's JSON.
            var text = new CanvasText(canvas, ChildElement.FromJson((JObject)element.DeepClone()));
            return text.MeasureRequiredTextHeight(width, 4d);
        }
    }
}
