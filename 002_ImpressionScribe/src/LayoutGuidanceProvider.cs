/*
 * Describes a layout's storyboard metadata (its properties, child kinds and child collection) as
 * serializable summaries, and uses them to guide and check sequencer presentations.
 * PresentationSequencerGuidance decides from children.collectionType whether a layout is a
 * sequencer. AppendForLayout then writes workflow instructions into a StringBuilder, naming the
 * kinds found in children.items and adding graphic, audio and video sections only when the
 * layout's properties and flags call for them. TryValidateStoryboard checks a produced storyboard
 * JSON against the same layout. Both methods treat non-sequencer layouts as having nothing to add
 * or check.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Text.Json;
using System.Text.Json.Serialization;
using Newtonsoft.Json.Linq;

public class LayoutSummary
{
    public string sbType { get; set; }
    public string category { get; set; }
    public string useCanvas { get; set; }
    public string description { get; set; }
    /// <summary>
    /// System.Text.Json leaves this and childTypes out of the output when they are null, instead of
    /// writing null.
    /// </summary>
    [JsonIgnore(Condition = JsonIgnoreCondition.WhenWritingNull)]
    public string childStoryboards { get; set; }
    [JsonIgnore(Condition = JsonIgnoreCondition.WhenWritingNull)]
    public List<string> childTypes { get; set; }
    public LayoutChildrenSummary children { get; set; }
    /// <summary>
    /// Keys are matched ignoring case, so "Width" and "width" are the same entry.
    /// </summary>
    public Dictionary<string, LayoutPropertySummary> properties { get; set; } = new Dictionary<string, LayoutPropertySummary>(StringComparer.OrdinalIgnoreCase);
    public List<string> mappingRules { get; set; } = new List<string>();
}

public sealed class LayoutChildrenSummary
{
    public string cecName { get; set; } = "children";
    public string kindIs { get; set; } = "ce.name";
    /// <summary>
    /// IsPresentationSequencer compares this value, ignoring case, against AudioSequencer,
    /// TimeSequencer and VideoSequencer.
    /// </summary>
    public string collectionType { get; set; }
    /// <summary>
    /// The audio and video flags are independent, so AppendForLayout can emit both sections for one
    /// layout.
    /// </summary>
    public bool hasAudioSequencer { get; set; }
    public bool hasVideoSequencer { get; set; }
    /// <summary>
    /// Keys are the ce.name kinds. The guidance lists them, and the validation treats only these
    /// names as sequencer actions, matching them ignoring case.
    /// </summary>
    public Dictionary<string, LayoutChildKindSummary> items { get; set; } = new Dictionary<string, LayoutChildKindSummary>(StringComparer.OrdinalIgnoreCase);
    public string propertyName { get; set; }
    public string mediaFilePropertyName { get; set; }
    public string elementType { get; set; }
}

public sealed class LayoutChildKindSummary
{
    public string elementType { get; set; }
    public string meta { get; set; }
    public Dictionary<string, LayoutPropertySummary> properties { get; set; } = new Dictionary<string, LayoutPropertySummary>(StringComparer.OrdinalIgnoreCase);
}

public sealed class LayoutPropertySummary
{
    public string controlType { get; set; }
    public string propertyType { get; set; }
    [JsonIgnore(Condition = JsonIgnoreCondition.WhenWritingNull)]
    public string textFormat { get; set; }
    [JsonIgnore(Condition = JsonIgnoreCondition.WhenWritingNull)]
    public string targetElementType { get; set; }
    [JsonIgnore(Condition = JsonIgnoreCondition.WhenWritingNull)]
    public bool? supportsAssetDimensions { get; set; }
    public List<string> allowedValues { get; set; } = new List<string>();
    public string description { get; set; }
    public bool required { get; set; }
    /// <summary>
    /// Ignored by both System.Text.Json and Newtonsoft.Json, so neither serializer writes it.
    /// </summary>
    [JsonIgnore]
    [Newtonsoft.Json.JsonIgnore]
    public string declaredDefault { get; set; }
}

public static class PresentationSequencerGuidance
{
    public static bool IsPresentationSequencer(LayoutSummary layout)
    {
        // The null-conditional chain turns a null layout or null children into null, which matches
        // none of the names, so the result is false.
        string collectionType = layout?.children?.collectionType;
        return string.Equals(collectionType, "AudioSequencer", StringComparison.OrdinalIgnoreCase)
            || string.Equals(collectionType, "TimeSequencer", StringComparison.OrdinalIgnoreCase)
            || string.Equals(collectionType, "VideoSequencer", StringComparison.OrdinalIgnoreCase);
    }

    /// <summary>
    /// Adds the mandatory presentation workflow derived from projected layout metadata.  The available
    /// sequencer child kinds are read from the layout; no action names or properties are hardcoded.
    /// </summary>
    public static void AppendForLayout(
        StringBuilder output,
        LayoutSummary layout,
        bool usesCanvas,
        string audioTimingToolCall,
        string videoTimingToolCall = null)
    {
        // Passing this check also guarantees that layout and layout.children are non-null for the
        // lines below.
        if (output == null || !IsPresentationSequencer(layout))
            return;

        LayoutChildrenSummary children = layout.children;
        // Keys "Text" and "Graphic" give "Text, Graphic", in the dictionary's enumeration order.
        string kindList = string.Join(", ", children.items.Keys);

        output.AppendLine("SEQUENCER COMPOSITION WORKFLOW (required for this presentation):");
        output.AppendLine("- Inventory every exact child kind in children.items before composing. Available ce.name kinds: " + kindList + ".");
        output.AppendLine("- Every sequencer action child must include props.Position as { type: 'int', value: <nonnegative integer> }. The JSON integer property deserializes to an intProp in persistence/XML. Position is an absolute time in milliseconds, not a relative delay, and is required even though it is supplied by the sequencer control rather than repeated inside each item layout.");
        output.AppendLine("- Stage enough actions to support the full presentation from beginning through end. Do not collapse a multi-beat presentation into a token handful of actions, and do not impose an arbitrary item cap.");
        output.AppendLine("- Use the broadest meaningful variety of the available kinds. Do not limit the presentation to repeated text entries when graphics, lifecycle actions, or emphasis actions are available.");
        output.AppendLine("- Deliberately use applicable swap, replace, remove, burst, effect, highlight, and similar actions at meaningful beats. Reference actions must target compatible children that already exist at that Position.");

        // A kind counts as graphic-bearing if any of its properties has controlType "Graphic", or
        // is an assetProp whose key contains "graphic" in any case. For example, a
        // "BackgroundGraphic" assetProp qualifies.
        bool hasGraphicAction = children.items.Any(item =>
            item.Value.properties.Any(property =>
                string.Equals(property.Value.controlType, "Graphic", StringComparison.OrdinalIgnoreCase)
                || (string.Equals(property.Value.propertyType, "assetProp", StringComparison.OrdinalIgnoreCase)
                    && property.Key.IndexOf("graphic", StringComparison.OrdinalIgnoreCase) >= 0)));
        if (hasGraphicAction)
        {
            output.AppendLine("- Sequenced graphics are mandatory. Use at least two distinct, instructionally meaningful graphics in a normal multi-beat presentation, or at least one in a genuinely single-beat presentation. Give each graphic a unique descriptive .png filename and a generation-ready description, and distribute graphics across the timeline.");
        }

        if (children.hasAudioSequencer)
        {
            output.AppendLine("AUDIO SEQUENCER WORKFLOW (required):");
            output.AppendLine("- Write the complete narration script before creating sequencer actions.");
            // The tool-call line is left out when the name is null or whitespace. The remaining
            // audio lines are still written.
            if (!string.IsNullOrWhiteSpace(audioTimingToolCall))
            {
                output.AppendLine("- Call " + audioTimingToolCall + " before composing the sequence. Reuse a readable existing VTT; otherwise preserve and transcribe usable existing audio; generate new audio only when neither is usable.");
            }
            output.AppendLine("- Put the returned audioAsset in storyboard.properties using children.mediaFilePropertyName.");
            output.AppendLine("- Derive every Position from the returned VTT cues. At most the first action should normally use Position=0; reuse a Position only for intentionally simultaneous actions.");
            output.AppendLine("- Coordinate reveals, effects, removals, graphics, and text with the narration cues throughout the complete narration.");
            // This line is added only when the layout does not use a canvas and a graphic-bearing
            // kind exists.
            if (!usesCanvas && hasGraphicAction)
                output.AppendLine("- Create the exact graphic-bearing sequencer child kind exposed by children.items for each planned visual. Do not generate the image file during storyboard generation.");
        }

        if (children.hasVideoSequencer)
        {
            output.AppendLine("VIDEO SEQUENCER WORKFLOW (required):");
            output.AppendLine("- The current storyboard must already contain a usable video asset in storyboard.properties using children.mediaFilePropertyName. Never generate, replace, rename, or invent the video file.");
            if (!string.IsNullOrWhiteSpace(videoTimingToolCall))
            {
                output.AppendLine("- Call " + videoTimingToolCall + " before composing the sequence. The tool reuses a readable existing VTT or preserves the video, extracts its audio, transcribes it, and creates a VTT.");
            }
            output.AppendLine("- Put the returned videoAsset in storyboard.properties using children.mediaFilePropertyName so the existing video and its captions association are preserved.");
            output.AppendLine("- Derive every Position from the returned VTT cues. At most the first action should normally use Position=0; reuse a Position only for intentionally simultaneous actions. Never invent or estimate video timing.");
            output.AppendLine("- Coordinate reveals, effects, removals, graphics, and text with the video cues throughout the complete video.");
        }
    }

    public static bool TryValidateStoryboard(JObject storyboardObject, LayoutSummary layout, out string errors)
    {
        // Set before any early return, so callers always get an empty string on success.
        errors = string.Empty;
        if (storyboardObject == null || !IsPresentationSequencer(layout))
            return true;

        HashSet<string> knownKinds = new HashSet<string>(
            layout.children.items.Keys, StringComparer.OrdinalIgnoreCase);
        // Reads storyboardObject.children.children. If that is missing or not an array, the loop
        // is skipped, recognizedActions stays 0, and validation fails with the no-actions message.
        JArray children = storyboardObject["children"]?["children"] as JArray;
        List<string> problems = new List<string>();
        int recognizedActions = 0;

        if (children != null)
        {
            foreach (JObject child in children.OfType<JObject>())
            {
                // Children with a missing, blank or unknown name are skipped silently. They are
                // neither counted nor reported.
                string kind = ((string)child["name"])?.Trim();
                if (string.IsNullOrWhiteSpace(kind) || !knownKinds.Contains(kind))
                    continue;

                recognizedActions++;
                string id = ((string)child["id"])?.Trim();
                // Yields "Text (a1)" when an id exists, otherwise just "Text", so each problem
                // message can point to its child.
                string display = string.IsNullOrWhiteSpace(id) ? kind : kind + " (" + id + ")";
                JObject position = child["props"]?["Position"] as JObject;
                string type = ((string)position?["type"])?.Trim();
                JToken value = position?["value"];
                // The type may be "int" or "integer", and the value must be a JSON integer token
                // that is at least zero. For example, 1500 passes, while -1, "1500" and 1500.5
                // fail.
                bool validInt = position != null
                    && (string.Equals(type, "int", StringComparison.OrdinalIgnoreCase)
                        || string.Equals(type, "integer", StringComparison.OrdinalIgnoreCase))
                    && value != null
                    && value.Type == JTokenType.Integer
                    && value.Value<long>() >= 0;

                if (!validInt)
                    problems.Add(display + " requires JSON props.Position with type='int' (which becomes intProp in persistence/XML) and a nonnegative integer value in absolute milliseconds. String properties and numeric strings are invalid.");
            }
        }

        // Problems on individual children and the absence of any recognized action are collected
        // together, so a single call reports every failure.
        if (recognizedActions == 0)
            problems.Add("The presentation contains no recognized sequencer action children from children.items.");

        if (problems.Count == 0)
            return true;

        // Each problem goes on its own line under one header line.
        errors = "Presentation sequencer validation failed:\n" + string.Join("\n", problems);
        return false;
    }
}
