/*
 * Exposes a function tool the model can call to get the rendered height of one planned canvas text
 * element. The tool definition declares a single string argument holding the element JSON.
 * ExecuteAsync validates that JSON, replaces its rect with one at the requested width, and
 * measures it on the WPF application dispatcher with a fresh CanvasEditor. Results and validation
 * failures come back as a JSON string rather than an exception; cancellation is rethrown.
 */
using Impression.Persistence;
using ImpressionCanvas;
using ImpressionScribe.AI.OpenAI;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using OpenAI.Responses;
using System;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Threading;

namespace ImpressionScribe.AI.OpenAI
{
    /// <summary>Read-only model tool that asks the real Canvas Editor renderer to measure one text element.</summary>
    internal static class CanvasTextMeasurementTool
    {
        public const string ToolName = "measure_canvas_text";
        public const string Guidance = "Before finalizing canvas text layout, call measure_canvas_text with the exact planned canvas text element JSON, including Text, IsHtml, font properties and Dimensions.width. Use requiredHeight for its Dimensions.height. Size background shapes to contain that measured text plus the intended top/bottom padding, and place following elements below text.top + requiredHeight + the desired gap. Remeasure after changing the text, font or width. The tool measures only; no final automatic resizing is performed.";

        /// <summary>
        /// The schema requires textElementJson, forbids other properties and enables strict mode,
        /// so the arguments object is declared to carry exactly that one string.
        /// </summary>
        public static ResponseTool CreateTool() => ResponseTool.CreateFunctionTool(
            functionName: ToolName,
            functionDescription: "Measures the actual Canvas Editor text rendering before layout. Returns requiredHeight in canvas units, including a small clipping allowance. Does not modify any storyboard. Use the result to size text, surrounding shapes and space for subsequent elements.",
            functionParameters: BinaryData.FromString("{\"type\":\"object\",\"properties\":{\"textElementJson\":{\"type\":\"string\",\"description\":\"The planned complete canvasElement JSON object, with props.Text, props.IsHtml and any font properties in their persisted-property format, and a Dimensions rect containing the intended width. The current height is ignored. Use exactly the same content and formatting in the final storyboard.\"}},\"required\":[\"textElementJson\"],\"additionalProperties\":false}"),
            strictModeEnabled: true);

        /// <summary>
        /// Returns JSON with success true, the width, requiredHeight and a fixed safetyAllowance of
        /// 4, or success false with the exception message.
        /// </summary>
        public static async Task<string> ExecuteAsync(string argumentsJson, CancellationToken token)
        {
            try
            {
                token.ThrowIfCancellationRequested();
                JObject args = JObject.Parse(argumentsJson);
                // A missing argument becomes an empty string, whose parse throws and is reported
                // as success false.
                JObject element = JObject.Parse((string)args["textElementJson"] ?? "");
                JObject? props = element["props"] as JObject;
                JToken? widthToken = props?["Dimensions"]?["value"]?["width"];
                // A missing width path yields 0, which fails the range check.
                double width = (double?)widthToken ?? 0;
                // The range check comes first so that a missing width token is rejected here
                // before its Type is read below.
                if (width <= 0 || width > 20000 || double.IsNaN(width) || double.IsInfinity(width))
                    throw new ArgumentException("Dimensions.width must be greater than zero and at most 20000 canvas units.");
                // A float such as 320.5 passes the range check but is rejected here.
                if (widthToken.Type != JTokenType.Integer)
                    throw new ArgumentException("Dimensions.width must be an integer, as in the final canvas Dimensions rect.");

                if (!string.Equals((string?)props?["DisplayType"]?["value"], "text", StringComparison.OrdinalIgnoreCase))
                    throw new ArgumentException("Use a canvas text element with props.DisplayType.value='text'.");
                if (props?["Text"]?["value"]?.Type != JTokenType.String)
                    throw new ArgumentException("Include props.Text with a string value containing the exact text/HTML to measure.");
                // The previous check guarantees props.Text.value is a string at this point.
                if (((string)props["Text"]["value"]!).Length > 100000)
                    throw new ArgumentException("Measure at most 100000 characters per text element.");

                // Measure rendered natural height at the requested width; do not feed the requested height back as a constraint.
                props["Dimensions"]!["value"] = new JObject { ["left"] = 0, ["top"] = 0, ["width"] = width, ["height"] = 10 };
                // Measurement runs on the current WPF application's dispatcher; without an
                // application the call returns success false.
                Dispatcher? dispatcher = Application.Current?.Dispatcher;
                if (dispatcher == null) throw new InvalidOperationException("The editor UI dispatcher is unavailable.");

                int height = await dispatcher.InvokeAsync(() =>
                {
                    token.ThrowIfCancellationRequested();
                    // Each call builds its own editor with the project's default canvas font, so
                    // no open editor's state is used or changed.
                    PersistedPropertiesCollection properties = ProjectProperties.GetCollection().GetPPC("canvas", new("properties"));
                    CanvasEditor measurementEditor = new()
                    {
                        DefaultFontStyle = properties.GetFont("DefaultFont", CanvasDefaults.FontStyle)
                    };
                    return CanvasTextFitValidator.MeasureHeight(measurementEditor, element, width);
                }, DispatcherPriority.Normal, token).Task.ConfigureAwait(false);
                // Checked again after the measurement returns, so a cancellation during it is not
                // reported as a success.
                token.ThrowIfCancellationRequested();

                return JsonConvert.SerializeObject(new { success = true, width, requiredHeight = height, safetyAllowance = 4, unit = "canvas units", guidance = "Height includes the allowance. Add container padding outside this height; remeasure if text, font or width changes." });
            }
            catch (OperationCanceledException) { throw; }
            catch (Exception exception)
            {
                return JsonConvert.SerializeObject(new { success = false, error = exception.Message });
            }
        }
    }
}
