/*
 * Defines the closed set of navigation actions the model may propose, the JSON schema that
 * constrains its reply, and a strict parse that checks the reply against the user's own wording.
 * Parse maps each shortcut tool to a base tool and target through NamedTools, then checks that
 * pair against Targets. Lesson and storyboard names must appear as whole words in the question,
 * and read_only is accepted only for an explicit read-only lesson request. ReviewDescription turns
 * an accepted request into a plain sentence for a second check, and ScribeActionResult carries the
 * outcome text.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using System.Windows;
using Newtonsoft.Json.Linq;

namespace ImpressionScribe.AI.Help
{
    /// <summary>The only application actions Ask Scribe may request.</summary>
    internal sealed class ScribeActionRequest
    {
        /// <summary>
        /// After Parse, Tool is always a key of Targets, and Name is non-empty only for
        /// select_lesson and select_storyboard.
        /// </summary>
        internal string Tool, Target, Name; internal bool ReadOnly;
        /// <summary>
        /// Lists the allowed targets for each base tool; the two select tools accept only an empty
        /// target.
        /// </summary>
        private static readonly Dictionary<string, string[]> Targets = new Dictionary<string, string[]>
        {
            { "navigate_backstage", new[] { "new_project", "open_project", "recent", "open_lesson", "workspace" } },
            { "open_editor", new[] { "canvas", "storyboard", "lesson_map" } },
            { "open_project_settings", new[] { "general", "viewer", "storyboard_types", "media_text", "package", "classification" } },
            { "open_course_editor", new[] { "new_lesson", "course_editor" } },
            { "select_lesson", new[] { "" } }, { "select_storyboard", new[] { "" } }
        };
        /// <summary>
        /// Maps each shortcut tool to its base tool and target, e.g. show_lesson_map becomes
        /// open_editor with lesson_map.
        /// </summary>
        private static readonly Dictionary<string, string[]> NamedTools = new Dictionary<string, string[]>
        {
            { "open_new_lesson", new[] { "open_course_editor", "new_lesson" } }, { "open_course_editor", new[] { "open_course_editor", "course_editor" } },
            { "open_new_project", new[] { "navigate_backstage", "new_project" } }, { "open_existing_project", new[] { "navigate_backstage", "open_project" } },
            { "show_recent_projects", new[] { "navigate_backstage", "recent" } }, { "show_open_lesson", new[] { "navigate_backstage", "open_lesson" } },
            { "show_workspace", new[] { "navigate_backstage", "workspace" } }, { "open_canvas_editor", new[] { "open_editor", "canvas" } },
            { "show_storyboard_editor", new[] { "open_editor", "storyboard" } }, { "show_lesson_map", new[] { "open_editor", "lesson_map" } }
        };
        /// <summary>
        /// For example, select_lesson with Name "Intro" and ReadOnly set gives "select_lesson:
        /// Intro (read-only)"; an empty Target adds nothing.
        /// </summary>
        internal string Description => Tool + (string.IsNullOrEmpty(Target) ? "" : ": " + Target) + (string.IsNullOrEmpty(Name) ? "" : ": " + Name) + (ReadOnly ? " (read-only)" : "");
        /// <summary>
        /// The last branch covers select_lesson and select_storyboard, the only tools that Parse
        /// leaves without a matching earlier branch.
        /// </summary>
        internal string ReviewDescription => Tool == "navigate_backstage" && Target == "new_project" ? "Open the New Project page to start a new project."
            : Tool == "navigate_backstage" && Target == "open_project" ? "Open the Open Project page for an existing project."
            : Tool == "navigate_backstage" && Target == "recent" ? "Show the Recent Projects page."
            : Tool == "navigate_backstage" && Target == "open_lesson" ? "Open the lesson chooser to open a lesson."
            : Tool == "navigate_backstage" && Target == "workspace" ? "Show the Workspace page."
            : Tool == "open_course_editor" && Target == "new_lesson" ? "Open the New Lesson workflow in the Course Editor."
            : Tool == "open_course_editor" ? "Open the Course Editor."
            : Tool == "open_editor" ? "Show the " + (Target == "canvas" ? "Canvas Editor" : Target == "storyboard" ? "Storyboard Editor" : "Lesson Map") + "."
            : Tool == "open_project_settings" && Target == "general" ? "Open Project Settings."
            : Tool == "open_project_settings" && Target == "viewer" ? "Open viewer settings."
            : Tool == "open_project_settings" && Target == "storyboard_types" ? "Open storyboard types settings."
            : Tool == "open_project_settings" && Target == "media_text" ? "Open project settings for media paths."
            : Tool == "open_project_settings" && Target == "package" ? "Open package settings."
            : Tool == "open_project_settings" && Target == "classification" ? "Open classification settings."
            : (Tool == "select_lesson" ? "Open the lesson" : "Select the storyboard") + " named '" + Name + "'" + (ReadOnly ? " read-only." : ".");
        /// <summary>
        /// The schema's tool enum offers "none", open_project_settings, the two select tools and
        /// every shortcut, but not base tools such as open_editor. The target enum allows only ""
        /// and the project-settings sections. A new object is built on each access.
        /// </summary>
        internal static JObject Schema => new JObject { ["type"] = "object", ["additionalProperties"] = false, ["properties"] = new JObject
        {
            ["tool"] = new JObject { ["type"] = "string", ["enum"] = new JArray(new[] { "none", "open_project_settings", "select_lesson", "select_storyboard" }.Concat(NamedTools.Keys)) },
            ["target"] = new JObject { ["type"] = "string", ["enum"] = new JArray(new[] { "" }.Concat(Targets["open_project_settings"])) },
            ["name"] = new JObject { ["type"] = "string", ["maxLength"] = 200 }, ["read_only"] = new JObject { ["type"] = "boolean" }
        }, ["required"] = new JArray("tool", "target", "name", "read_only") };
        internal static ScribeActionRequest Parse(JObject json, string question)
        {
            // The reply must have exactly these four keys with exactly these JSON types; a missing
            // key reads as null, fails the type test and is rejected.
            if (json == null || json.Properties().Any(p => !new[] { "tool", "target", "name", "read_only" }.Contains(p.Name)) || json["tool"]?.Type != JTokenType.String
                || json["target"]?.Type != JTokenType.String || json["name"]?.Type != JTokenType.String || json["read_only"]?.Type != JTokenType.Boolean)
                throw new InvalidDataException("Invalid navigation request.");
            var tool = (string)json["tool"]; var target = (string)json["target"]; var name = ((string)json["name"]).Trim(); var readOnly = (bool)json["read_only"];
            // "none" must have every other field empty or false, and it returns null, meaning no
            // action.
            if (tool == "none") { if (target != "" || name != "" || readOnly) throw new InvalidDataException("Invalid empty navigation request."); return null; }
            string[] namedTarget;
            if (NamedTools.TryGetValue(tool, out namedTarget))
            {
                // A shortcut tool carries its target in the map, so any target the model supplies
                // is refused.
                if (target != "") throw new InvalidDataException("This navigation tool does not accept a section.");
                tool = namedTarget[0]; target = namedTarget[1];
            }
            else if (tool != "open_project_settings" && tool != "select_lesson" && tool != "select_storyboard") throw new InvalidDataException("Unknown navigation tool.");
            // The question is checked again here, so a model reply alone cannot create an action
            // for a non-navigation message.
            if (!ScribeActionService.IsNavigationRequest(question)) throw new InvalidDataException("The user did not request navigation.");
            // open_project_settings needs one of its six sections; an empty target is not in its
            // list and is rejected.
            if (!Targets.ContainsKey(tool) || !Targets[tool].Contains(target) || name.Length > 200) throw new InvalidDataException("Unsupported navigation tool or target.");
            // The != between two booleans acts as exclusive-or, so a name is required exactly for
            // the select tools. The name must also occur in the question and must not be a generic
            // word. For example, the question "Open the lesson Thermostat Practice" accepts the
            // name "Thermostat Practice", but the name "Thermo" fails because it is not bounded by
            // a space.
            if ((tool == "select_lesson" || tool == "select_storyboard") != name.Length > 0 || ((tool == "select_lesson" || tool == "select_storyboard") && (!PhraseInQuestion(question, name) || new[] { "all", "lesson", "lessons", "storyboard", "storyboards", "project", "current" }.Contains(Normalize(name)))))
                throw new InvalidDataException("The lesson or storyboard name must come from the user's request.");
            // Matches "read-only", "read only" and "readonly" in any case.
            var requestedReadOnly = Regex.IsMatch(question, @"\bread[ -]?only\b", RegexOptions.IgnoreCase);
            // read_only may be true only for select_lesson in a question that says read-only, and
            // such a question must set it true.
            if ((readOnly && (tool != "select_lesson" || !requestedReadOnly)) || (tool == "select_lesson" && requestedReadOnly && !readOnly))
                throw new InvalidDataException("The lesson access mode does not match the request.");
            return new ScribeActionRequest { Tool = tool, Target = target, Name = name, ReadOnly = readOnly };
        }
        /// <summary>
        /// Lowercases the text, replaces runs of characters that are neither letters nor digits
        /// with one space, and trims, e.g. "Thermostat-Practice!" becomes "thermostat practice";
        /// null becomes "".
        /// </summary>
        internal static string Normalize(string value) => Regex.Replace((value ?? "").ToLowerInvariant(), @"[^\p{L}\p{N}]+", " ").Trim();
        /// <summary>
        /// Both sides are normalized, and the phrase must sit between spaces or the ends of the
        /// text, so part of a word never matches.
        /// </summary>
        private static bool PhraseInQuestion(string question, string value) { var phrase = Normalize(value); return phrase.Length > 0 && Regex.IsMatch(Normalize(question), @"(?:^| )" + Regex.Escape(phrase) + @"(?:$| )"); }
    }

    internal sealed class ScribeActionResult
    {
        internal bool Succeeded; internal string Message;
        internal static ScribeActionResult Success(string message) => new ScribeActionResult { Succeeded = true, Message = message };
        /// <summary>
        /// Failure leaves Succeeded false.
        /// </summary>
        internal static ScribeActionResult Failure(string message) => new ScribeActionResult { Message = message };
    }
}
