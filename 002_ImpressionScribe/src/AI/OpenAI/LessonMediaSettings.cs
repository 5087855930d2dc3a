/*
 * Translates lesson-media preferences between three forms: the stored Settings values, the display
 * labels in the static lists, and the enums the image and speech APIs take. Setters persist
 * immediately. Getters fall back to a default when the saved value is unknown, missing or cased
 * differently. GraphicsMode feeds both GraphicsModeLabel and GraphicsQuality, and
 * PolygonPointSpacing feeds both its label and the PolygonRule text.
 */
using System.Collections.Generic;
using System.Linq;
using OpenAI.Audio;
using OpenAI.Images;
using ImpressionScribe.Properties;

namespace ImpressionScribe.AI.OpenAI
{
    public static class LessonMediaSettings
    {
        /// <summary>
        /// Order matters: GraphicsModeLabel indexes this list by the integer value of GraphicsMode,
        /// and stores a chosen label's index as that enum.
        /// </summary>
        public static readonly IReadOnlyList<string> GraphicsModes = new[] { "Don't generate", "Scratch", "Production" };
        public static readonly IReadOnlyList<string> GraphicsQualities = new[] { "Low", "Medium", "High" };
        public static readonly IReadOnlyList<string> NarrationModes = new[] { "Generate", "Don't generate" };
        /// <summary>
        /// Matched case-insensitively by VoiceLabel and mapped to GeneratedSpeechVoice by Voice.
        /// </summary>
        public static readonly IReadOnlyList<string> Voices = new[] { "Nova", "Shimmer", "Echo", "Onyx", "Fable", "Alloy", "Ash", "Sage", "Verse", "Ballad", "Coral" };
        public static readonly IReadOnlyList<string> StoryboardGraphicsScopes = new[] { "Canvas backgrounds only", "All graphics" };
        public static readonly IReadOnlyList<string> PolygonPointSpacings = new[] { "10 px", "20 px", "30 px", "50 px" };

        public static LessonGraphicsMode GraphicsMode
        {
            get
            {
                // Stored text is trimmed and lowercased, so " Scratch " and "scratch" both match;
                // null or any other text yields None.
                return (Settings.Default.LessonMedia_Graphics ?? string.Empty).Trim().ToLowerInvariant() switch
                {
                    "scratch" => LessonGraphicsMode.Scratch,
                    "production" => LessonGraphicsMode.Production,
                    _ => LessonGraphicsMode.None
                };
            }
        }

        public static string GraphicsModeLabel
        {
            get { return GraphicsModes[(int)GraphicsMode]; }
            set
            {
                // An unknown label gives IndexOf -1, clamped to 0, so the enum member with value 0
                // is stored by name. Example: "Production" is index 2 and is saved as the name of
                // (LessonGraphicsMode)2, which the getter reads back after lowercasing.
                var index = System.Math.Max(0, GraphicsModes.ToList().IndexOf(value));
                Settings.Default.LessonMedia_Graphics = ((LessonGraphicsMode)index).ToString();
                Settings.Default.Save();
            }
        }

        // The chosen image quality. Scratch storyboard graphics always use Low
        // regardless of this setting, so their generation stays cheap.
        public static string GraphicsQualityLabel
        {
            get
            {
                var saved = Settings.Default.LessonMedia_GraphicsQuality;
                // Returns the list's own casing; a saved value not in the list reads back as Low.
                return GraphicsQualities.FirstOrDefault(q => string.Equals(q, saved, System.StringComparison.OrdinalIgnoreCase)) ?? "Low";
            }
            set
            {
                // Stored unchecked; an invalid value reads back as Low.
                Settings.Default.LessonMedia_GraphicsQuality = value;
                Settings.Default.Save();
            }
        }

        // The image quality passed to the image API.
        public static GeneratedImageQuality GraphicsQuality
        {
            get
            {
                if(GraphicsMode == LessonGraphicsMode.Scratch)
                    return GeneratedImageQuality.LowQuality;
                // Example: a saved "MEDIUM" reads as the label "Medium", lowercases to "medium"
                // and maps to MediumQuality; any unmatched text maps to LowQuality.
                return GraphicsQualityLabel.ToLowerInvariant() switch
                {
                    "high" => GeneratedImageQuality.High,
                    "medium" => GeneratedImageQuality.MediumQuality,
                    _ => GeneratedImageQuality.LowQuality
                };
            }
        }

        public static bool NarrationEnabled => Settings.Default.LessonMedia_Narration;

        public static string NarrationModeLabel
        {
            get { return NarrationEnabled ? NarrationModes[0] : NarrationModes[1]; }
            set
            {
                // Only the first label, ignoring case, enables narration; null or any other text
                // disables it.
                Settings.Default.LessonMedia_Narration = string.Equals(value, NarrationModes[0], System.StringComparison.OrdinalIgnoreCase);
                Settings.Default.Save();
            }
        }

        public static bool GenerateAllStoryboardGraphics => Settings.Default.LessonMedia_StoryboardAllGraphics;

        public static string StoryboardGraphicsScopeLabel
        {
            get { return GenerateAllStoryboardGraphics ? StoryboardGraphicsScopes[1] : StoryboardGraphicsScopes[0]; }
            set
            {
                // Only the second label enables all storyboard graphics; anything else means
                // canvas backgrounds only.
                Settings.Default.LessonMedia_StoryboardAllGraphics = string.Equals(value, StoryboardGraphicsScopes[1], System.StringComparison.OrdinalIgnoreCase);
                Settings.Default.Save();
            }
        }

        public static int PolygonPointSpacing
        {
            get
            {
                var saved = Settings.Default.LessonMedia_PolygonPointSpacing;
                // Zero or negative saved values read as 20.
                return saved > 0 ? saved : 20;
            }
        }

        public static string PolygonPointSpacingLabel
        {
            get { return PolygonPointSpacing + " px"; }
            set
            {
                // Example: "30 px" strips to "30" and saves 30; "abc", "0" or null fail the check
                // and leave the setting unchanged.
                if(int.TryParse((value ?? string.Empty).Replace("px", string.Empty).Trim(), out var n) && n > 0)
                {
                    Settings.Default.LessonMedia_PolygonPointSpacing = n;
                    Settings.Default.Save();
                }
            }
        }

        /// <summary>
        /// Fixed instruction text on how line elements store their endpoints in Dimensions.
        /// </summary>
        public const string LineArrowRule = "Canvas line/arrow rule: for ShapeType=line, Dimensions is endpoint storage, not a bounding rectangle: " +
            "left=X1, top=Y1, width=X2, height=Y2. Use ArrowEnds=End for a normal arrow pointing from X1/Y1 to X2/Y2. " +
            "Example horizontal arrow from (120,360) to (860,360): Dimensions left=120 top=360 width=860 height=360. " +
            "Do not set height to Y2-Y1 for line elements.";

        // Built on every read, so the text always carries the current spacing setting.
        public static string PolygonRule => "Canvas polygon rule: for each hotspot or highlight, picture the rectangle around its target, then choose. " +
            "Use a polygon that traces the target's outline when any of these is true: the rectangle would overlap another hotspot, highlight or target on " +
            "the stage; the target fills less than about two thirds of the rectangle, as a diagonal, curved or L-shaped part does; or the target's edges " +
            "are not level and upright, as with a part seen at an angle or in perspective (a door swung open, a panel on the side of the unit): trace its " +
            "corners (four points for a door or panel). Otherwise use the rectangle. When you trace a curved or irregular outline, place its points " +
            "about " + PolygonPointSpacing + " pixels apart along the outline, with a point at every corner; a straight-edged part needs only its corners. " +
            "Set the element's Dimensions to the outline's bounding box, and give stringProp Points as \"x,y x,y ...\" relative to that box's top-left corner " +
            "(absolute canvas X minus Dimensions.left, absolute canvas Y minus Dimensions.top), for example \"60,0 120,80 0,80\" for a triangle in a 120x80 box.";

        public static string VoiceLabel
        {
            get
            {
                var saved = Settings.Default.LessonMedia_Voice;
                // Unknown or missing saved voices read as Nova.
                return Voices.FirstOrDefault(v => string.Equals(v, saved, System.StringComparison.OrdinalIgnoreCase)) ?? "Nova";
            }
            set
            {
                Settings.Default.LessonMedia_Voice = value;
                Settings.Default.Save();
            }
        }

        public static GeneratedSpeechVoice Voice
        {
            get
            {
                // Nova has no case of its own and is reached through the default arm.
                return VoiceLabel.ToLowerInvariant() switch
                {
                    "shimmer" => GeneratedSpeechVoice.Shimmer,
                    "echo" => GeneratedSpeechVoice.Echo,
                    "onyx" => GeneratedSpeechVoice.Onyx,
                    "fable" => GeneratedSpeechVoice.Fable,
                    "alloy" => GeneratedSpeechVoice.Alloy,
                    "ash" => GeneratedSpeechVoice.Ash,
                    "sage" => GeneratedSpeechVoice.Sage,
                    "verse" => GeneratedSpeechVoice.Verse,
                    "ballad" => GeneratedSpeechVoice.Ballad,
                    "coral" => GeneratedSpeechVoice.Coral,
                    _ => GeneratedSpeechVoice.Nova
                };
            }
        }
    }
}
