/*
 * Prunes a lesson's data before it is exported. A set of LessonOptimizeFlags, read from the
 * project's Export settings or taken from DefaultFlags, picks which passes OptimizeLesson runs,
 * always in the same order: drop empty maps, drop storyboards no remaining map contains, prune
 * storyboard properties and children, remove blank values, then strip audit properties. Storyboard
 * pruning splits by lower-cased SBType. Command and sequencer storyboards are checked against
 * field and command definitions stored under the project's sbTypeSpecific and general
 * sub-collections. Built-in types are checked against fixed name lists, remediation rules and
 * per-element cleanups.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Text;
using Impression.Persistence;

namespace Impression.Components {
    /// <summary>
    /// Stateless apart from DefaultFlags; every member is static, so the passes take all their
    /// context from the Lesson, the Storyboard and the project property collection given to them.
    /// </summary>
    public class Optimizer {
		/// <summary>
		/// Type codes for field definitions; getFieldType casts each definition's integer
		/// PropertyType to this enum, and doesPropertyMatchType checks a stored value's runtime
		/// type against it.
		/// </summary>
		protected enum CommandFieldTypes {
            /// <summary>
            /// Never stored in a definition by this class; getFieldType returns it when no
            /// definition names the property, and doesPropertyMatchType then rejects the property.
            /// </summary>
            NotAvailable = -1,
			/// <summary>
			/// Returned for a null field list and for a definition lacking PropertyType, which
			/// GetInt defaults to 0; doesPropertyMatchType accepts any value for it.
			/// </summary>
			Unknown = 0,
		    SingleLineTextSpellcheck = 1,
            SingleLineText = 2,
            MultilineTextSpellcheck = 3,
            MultilineText = 4,
		    ListSingleSelect = 5,
            ListMultiselect = 6,
			Graphic = 7,
			Video = 8,
			Sound = 9,
			FlashFile = 10,
			GenericAsset = 11,
			BooleanValue = 12,
			Number = 13,
			OffsetXY = 14,
			Position = 15,
			Size = 16,
			Dimensions = 17,
			CoordinatePair = 18,
			Color = 19,
			Font = 20,
			StoryboardLocation = 21,
			StoryboardRange = 22,
			Spacing = 23,
            SectionBreak = 24,
			ElementInstructions = 25,
			Instructions = 26,
			SectionTitle = 27,
			LargeMultilineText = 28,
			LargeMultilineTextSpellcheck = 29,
		}

        /// <summary>
        /// Fallback flag set shared by all callers; GetLessonOptimizeFlags uses it whenever the
        /// project has no stored LessonOptimizeFlags value.
        /// </summary>
        public static LessonOptimizeFlags DefaultFlags {
            get;
            set;
        }

        /// <summary>
        /// A null project collection is swapped for an empty one, so the lookup below falls through
        /// to DefaultFlags rather than throwing.
        /// </summary>
        public static LessonOptimizeFlags GetLessonOptimizeFlags(PersistedPropertiesCollection projectProps) {
            if (projectProps == null) {
                projectProps = new PersistedPropertiesCollection("properties");
            }
            // Reads Export/LessonOptimizeFlags as an int and casts it to the flags enum. If Export
            // or the key is missing, the empty default collection yields
            // Convert.ToInt32(DefaultFlags); for example, no Export entry and DefaultFlags of None
            // makes OptimizeLesson return at once.
            return (LessonOptimizeFlags)projectProps.GetPPC("Export", new PersistedPropertiesCollection("properties")).GetInt("LessonOptimizeFlags", Convert.ToInt32(DefaultFlags));
        }

        public static void OptimizeLesson(Lesson lesson, PersistedPropertiesCollection projectProps) {
            // Resolves the flags from the project settings and then runs the full pass with the
            // same project collection, which the storyboard passes need for their definitions.
            OptimizeLesson(lesson, GetLessonOptimizeFlags(projectProps), projectProps);
        }

        public static void OptimizeLesson(Lesson lesson, LessonOptimizeFlags flags, PersistedPropertiesCollection projectProps) {
            // A null lesson or an empty flag set leaves the lesson untouched; otherwise each flag
            // bit is tested on its own, so any combination is valid.
            if (lesson == null || flags == LessonOptimizeFlags.None) {
                return;
            }
            if ((flags & LessonOptimizeFlags.RemoveEmptyMaps) != LessonOptimizeFlags.None) {
                // Iterates over Clone(false) rather than lesson.Maps itself, so removing a map by
                // Name inside the loop does not alter the sequence being walked.
                foreach (LessonMap map in lesson.Maps.Clone(false)) {
                    if (map.Length == 0) {
                        lesson.Maps.Remove(map.Name);
                    }
                }
            }
            // Runs after empty maps are removed, so isMappedStoryboard only consults the maps
            // still in the lesson; storyboards are removed by SBID from a cloned sequence for the
            // same reason as above.
            if ((flags & LessonOptimizeFlags.RemoveOrphanedStoryboards) != LessonOptimizeFlags.None) {
                foreach (Storyboard sb in lesson.Storyboards.Clone(false)) {
                    if (!isMappedStoryboard(lesson, sb)) {
                        lesson.Storyboards.Remove(sb.SBID);
                    }
                }
            }
            if ((flags & LessonOptimizeFlags.OptimizeStoryboards) != LessonOptimizeFlags.None) {
                // Command lists stored under each storyboard's Commands property are pruned first,
                // using the project's general storyboardcommands definitions, before each
                // storyboard is pruned by its type.
                optimizeStoryboardCommands(lesson, projectProps);
                foreach (Storyboard sb in lesson.Storyboards) {
                    OptimizeStoryboard(sb, projectProps);
                }
            }
            if ((flags & LessonOptimizeFlags.RemoveBlankProps) != LessonOptimizeFlags.None) {
                foreach (Storyboard sb in lesson.Storyboards) {
                    // The storyboard's own properties and each child element are cleaned
                    // separately; children are passed where a PersistedPropertiesCollection is
                    // expected, and nested collections inside them are handled by the recursion.
                    removeBlankProperties(sb.Properties);
                    // Walks forward by index; removeBlankProperties only removes properties inside
                    // a child, never the child itself, so the count does not change during the
                    // loop.
                    for (int i = 0; i <= sb.Children.Count - 1; i++) {
                        removeBlankProperties(sb.Children[i]);
                    }
                }
            }
            if ((flags & LessonOptimizeFlags.RemoveLastModified) != LessonOptimizeFlags.None) {
                // Audit properties are removed by exact name at lesson level; missing names are
                // simply not there to remove, and only LastModified is stripped from each
                // storyboard.
                lesson.Properties.Remove("ModifiedDate");
                lesson.Properties.Remove("ModifiedBy");
                lesson.Properties.Remove("ExportedDate");
                lesson.Properties.Remove("ExportedBy");
                lesson.Properties.Remove("PackagedDate");
                lesson.Properties.Remove("PackagedBy");
                lesson.Properties.Remove("ImportedDate");
                lesson.Properties.Remove("ImportedBy");
                foreach (Storyboard sb in lesson.Storyboards) {
                    sb.Properties.Remove("LastModified");
                }
            }
        }

        public static void OptimizeStoryboard(Storyboard sb, PersistedPropertiesCollection projectProps) {
            // SBType must be non-null, as ToLower is called on it. Command and the six sequencer
            // spellings go to definition-driven pruning and return; every other type reaches the
            // built-in handling below.
            switch (sb.SBType.ToLower()) {
                case "command":
                    optimizeCommandStoryboard(sb, projectProps);
                    return;
                case "audiosequencer":
                case "time sequencer":
                case "audio sequencer":
                case "timesequencer":
                case "commandsequencer":
                case "command sequencer":
                    optimizeSequencerStoryboard(sb, projectProps);
                    return;
                default:
                    // Types outside the built-in list, including an empty SBType, are left
                    // entirely unchanged from here on.
                    if (!canOptimizeStoryboard(sb)) { return; }

                    // Property names are copied first so the collection can be changed while the
                    // copy is walked.
                    List<string> props = new List<string>();
                    foreach (string propertyName in sb.Properties.PropertyNames) {
                        props.Add(propertyName);
                    }

                    bool removeProp;
                    foreach (string propertyName in props) {
                        removeProp = true;
                        // A property survives when either test passes. For example, on a "Title"
                        // storyboard "NarrationText" is kept as a general property, "TitleText" as
                        // type-specific, and "Background" is removed.
                        if (isGeneralSBProperty(propertyName)) { removeProp = false; }
                        if (isSBTypeSpecificProperty(sb.SBType, propertyName)) { removeProp = false; }
                        if (removeProp) {
                            sb.Properties.Remove(propertyName);
                        }
                    }
                    // Runs after the name filter, because general properties such as
                    // RemediationType and RemedMessageCorrect pass that filter and are then
                    // narrowed by the remediation rules for the type.
                    cleanupRemediation(sb);

                    // The same lower-cased type now decides what happens to child elements.
                    switch (sb.SBType.ToLower()) {
                        case "canvas":
                            // Walks backward because each cleanup may remove the child at index i;
                            // going down keeps the indices of the children not yet visited valid.
                            for (int i = sb.Children.Count - 1; i >= 0; i--) {
                                cleanupCanvasElement(sb, sb.Children[i]);
                            }
                            return;
                        case "flashvideo":
                            for (int i = sb.Children.Count - 1; i >= 0; i--) {
                                cleanupVideoStep(sb, sb.Children[i]);
                            }
                            return;
                        case "menu":
                            for (int i = sb.Children.Count - 1; i >= 0; i--) {
                                cleanupMenuItem(sb, sb.Children[i]);
                            }
                            return;
                        // These types keep no child elements at all.
                        case "title":
                        case "container":
                        case "summary":
                        case "flashobject":
                        case "placeholder":
                        case "richtext":
                        case "simulation":
                        case "multiple-choice text":
                        case "multiple-choice graphics":
                        case "matching text to text":
                        case "matching text to graphics":
                            sb.Children.Clear();
                            return;
                        case "":
                            sb.Children.Clear();
                            return;
                    }
                    // Built-in types not matched above keep their children unchanged.
                    return;
            }
        }

        /// <summary>
        /// Linear scan over all maps; the first map that contains the storyboard ends the search,
        /// and a lesson with no maps makes every storyboard count as orphaned.
        /// </summary>
        protected static bool isMappedStoryboard(Lesson lesson, Storyboard sb) {
            foreach (LessonMap map in lesson.Maps) {
                if (map.Contains(sb)) {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Recursively removes empty values: assets with an empty Filename, locations whose start
        /// and end are both empty, and empty strings. Other value types such as numbers and
        /// booleans are kept even when zero or false.
        /// </summary>
        protected static void removeBlankProperties(PersistedPropertiesCollection props) {
            if (props == null) { return; }
            // Names are copied so Remove can run while the copy is iterated.
            List<string> propertyNames = new List<string>();
            foreach (string name in props.PropertyNames) {
                propertyNames.Add(name);
            }
            foreach (string name in propertyNames) {
                // The runtime type of the stored value picks the rule; the default objects passed
                // to the typed getters only matter when the name is missing.
                if (props.GetValue(name, null) is AssetData) {
                    if (props.GetAsset(name, new AssetData("", "", "", null)).Filename == "") {
                        props.Remove(name);
                    }
                }
                else if (props.GetValue(name, null) is LocationData) {
                    // A location is removed only when both ends are empty; one set end, for
                    // example StartPoint "A" with an empty EndPoint, keeps it.
                    if (props.GetLocation(name, new LocationData("", "", "")).StartPoint == "" && props.GetLocation(name, new LocationData("", "", "")).EndPoint == "") {
                        props.Remove(name);
                    }
                }
                else if (props.GetValue(name, null) is string) {
                    if (props.GetString(name, "") == "") {
                        props.Remove(name);
                    }
                }
                else if (props.GetValue(name, null) is PersistedPropertiesCollection) {
                    // Nested collections are cleaned recursively but never removed themselves,
                    // even if they end up with no properties.
                    removeBlankProperties(props.GetPPC(name, new PersistedPropertiesCollection("properties")));
                }
                else if (props.GetValue(name, null) is ChildElementCollection) {
                    // Each child element of a nested child collection is cleaned by the same
                    // recursion.
                    foreach (ChildElement ce in props.GetCEC(name, new ChildElementCollection("children"))) {
                        removeBlankProperties(ce);
                    }
                }
            }
        }

        /// <summary>
        /// Whitelist of built-in storyboard types the name-based pruning knows; a null storyboard,
        /// the command and sequencer types and any unknown type all return false.
        /// </summary>
        protected static bool canOptimizeStoryboard(Storyboard sb) {
            if (sb == null) { return false; }
            switch (sb.SBType.ToLower()) {
                case "title":
                case "container":
                case "summary":
                case "canvas":
                case "flashvideo":
                case "simulation":
                case "richtext":
                case "flashobject":
                case "placeholder":
                case "menu":
                case "multiple-choice text":
                case "multiple-choice graphics":
                case "matching text to text":
                case "matching text to graphics":
                    return true;

                case "command":
                case "audiosequencer":
                case "time sequencer":
                case "audio sequencer":
                case "timesequencer":
                case "commandsequencer":
                case "command sequencer":
                    return false;

                default:
                    return false;
            }
        }

        /// <summary>
        /// Names, compared lower-cased, that any built-in storyboard type keeps whatever its
        /// SBType; the result starts true and only the default branch clears it.
        /// </summary>
        protected static bool isGeneralSBProperty(string propertyName) {
            bool returnValue = true;

            switch (propertyName.ToLower()) {
                case "lastmodified":
                case "completewhen":
                case "configuration":
                case "secondarytext":
                case "narrationtext":
                case "narrationfile":
                case "objectiveid":
                case "studenttext":
                case "references":
                case "user1":
                case "productionnotes":
                case "autoadvancewhen":
                case "remediationtype":
                case "additionalaudio":
                case "studentdirections":
                case "backbuttonenabled":
                case "nextbuttonenabled":
                case "alternatedirections":
                case "remedmessagecorrect":
                case "ispracticequestion":
                case "remediationrange":
                case "remedmessagecorrectincomplete":
                case "remedmessagesomecorrect":
                case "remednarrationincorrect":
                case "remedmessageincorrect":
                case "remednarrationcorrect":
                case "commands":
                case "remednarrationcorrectincomplete":
                case "remednarrationsomecorrect":
                    break;

                default:
                    returnValue = false;
                    break;
            }
            return returnValue;
        }

        /// <summary>
        /// True when the property belongs to the given type. Container and an empty type keep
        /// nothing here, while command, sequencer and any unlisted non-empty type accept every
        /// name. For example, ("Canvas", "Background") is true and ("Canvas", "RtfText") is false.
        /// </summary>
        protected static bool isSBTypeSpecificProperty(string sbType, string propertyName) {
            bool returnValue = true;

            switch (sbType.ToLower()) {
                case "title":
                    switch (propertyName.ToLower()) {
                        case "titletext":
                        case "additionaltext":
                            break;

                        default:
                            returnValue = false;
                            break;
                    }
                    break;

                case "summary":
                    switch (propertyName.ToLower()) {
                        case "summarytext":
                            break;

                        default:
                            returnValue = false;
                            break;
                    }
                    break;

                case "richtext":
                    switch (propertyName.ToLower()) {
                        case "background":
                        case "backgroundalpha":
                        case "rtftext":
                            break;
                        default:
                            returnValue = false;
                            break;
                    }
                    break;

                case "canvas":
                    switch (propertyName.ToLower()) {
                        case "background":
                            break;
                        default:
                            returnValue = false;
                            break;
                    }
                    break;

                case "flashvideo":
                    switch (propertyName.ToLower()) {
                        case "alternatecontroller":
                        case "autoplay":
                        case "loop":
                        case "stepped":
                        case "video":
                            break;
                        default:
                            returnValue = false;
                            break;
                    }
                    break;

                case "flashobject":
                    switch (propertyName.ToLower()) {
                        case "flashobject":
                        case "background":
                        case "configurationfile":
                        case "initialcommand":
                        case "objectdata":
                            break;
                        default:
                            returnValue = false;
                            break;
                    }
                    break;

                case "placeholder":
                    switch (propertyName.ToLower()) {
                        case "placeholdertype":
                        case "placeholderdata":
                        case "asset":
                            break;
                        default:
                            returnValue = false;
                            break;
                    }
                    break;

                case "menu":
                    switch (propertyName.ToLower()) {
                        case "background":
                        case "backgroundalpha":
                            break;
                        default:
                            returnValue = false;
                            break;
                    }
                    break;
                case "container":
                    // Containers keep only the general properties, since every name fails this
                    // test.
                    returnValue = false;
                    break;

                case "simulation":
                    switch (propertyName.ToLower()) {
                        case "simulationfile":
                        case "simulationtype":
                        case "isquestion":
                        case "ispracticequestion":
                        case "snapshot":
                        case "initialsequence":
                        case "rules":
                        case "asset":
                        case "finalsequence":
                        case "graphic":
                            break;
                        default:
                            returnValue = false;
                            break;
                    }
                    break;

                case "command":
                case "audiosequencer":
                case "time sequencer":
                case "audio sequencer":
                case "timesequencer":
                case "commandsequencer":
                case "command sequencer":
                    // Accepts any name for these types; OptimizeStoryboard sends them to
                    // definition-driven pruning instead, so they do not reach this branch from
                    // there.
                    returnValue = true;
                    break;

                case "multiple-choice text":
                case "multiple-choice graphics":
                    switch (propertyName.ToLower()) {
                        case "question":
                        case "graphic":
                        case "asset":
                        case "answer":
                        case "distractor1":
                        case "distractor2":
                        case "distractor3":
                        case "remedmessagecorrect":
                        case "remedmessageincorrect1":
                        case "remedmessageincorrect2":
                        case "remedmessageincorrect3":
                        case "remednarrationcorrect":
                        case "remednarrationincorrect1":
                        case "remednarrationincorrect2":
                        case "remednarrationincorrect3":
                            break;
                        default:
                            returnValue = false;
                            break;
                    }
                    break;

                case "matching text to text":
                case "matching text to graphics":
                    switch (propertyName.ToLower()) {
                        case "directions":
                        case "distractor":
                        case "graphic":
                        case "answer1":
                        case "answer2":
                        case "answer3":
                        case "answer4":
                        case "answer5":
                        case "asset":
                        case "question1":
                        case "question2":
                        case "question3":
                        case "question4":
                        case "question5":
                            break;
                        default:
                            returnValue = false;
                            break;
                    }
                    break;

                case "":
                    returnValue = false;
                    break;

                default:
                    // Unknown non-empty types accept every property, so nothing would be dropped
                    // by name for them.
                    returnValue = true;
                    break;
            }
            return returnValue;
        }

        /// <summary>
        /// Narrows remediation properties to those the storyboard type and its RemediationType can
        /// use. Non-question types lose all of them; simulation keeps IsPracticeQuestion;
        /// multiple-choice and matching types keep only the messages their RemediationType tokens
        /// call for.
        /// </summary>
        protected static void cleanupRemediation(Storyboard sb) {
            switch (sb.SBType.ToLower()) {
                case "title":
                case "canvas":
                case "flashvideo":
                case "menu":
                case "container":
                case "summary":
                case "flashobject":
                case "placeholder":
                case "richtext":
                case "":
                    // Removal is by exact name and is harmless when the property is absent.
                    sb.Properties.Remove("IsPracticeQuestion");
                    sb.Properties.Remove("RemediationType");
                    sb.Properties.Remove("RemediationRange");
                    sb.Properties.Remove("RemedMessageCorrect");
                    sb.Properties.Remove("RemedMessageCorrectIncomplete");
                    sb.Properties.Remove("RemedMessageSomeCorrect");
                    sb.Properties.Remove("RemedMessageIncorrect");
                    sb.Properties.Remove("RemedMessageIncorrect1");
                    sb.Properties.Remove("RemedMessageIncorrect2");
                    sb.Properties.Remove("RemedMessageIncorrect3");
                    sb.Properties.Remove("RemedNarrationCorrect");
                    sb.Properties.Remove("RemedNarrationCorrectIncomplete");
                    sb.Properties.Remove("RemedNarrationSomeCorrect");
                    sb.Properties.Remove("RemedNarrationIncorrect");
                    sb.Properties.Remove("RemedNarrationIncorrect1");
                    sb.Properties.Remove("RemedNarrationIncorrect2");
                    sb.Properties.Remove("RemedNarrationIncorrect3");
                    break;

                case "simulation":
                    sb.Properties.Remove("RemediationType");
                    sb.Properties.Remove("RemediationRange");
                    sb.Properties.Remove("RemedMessageCorrect");
                    sb.Properties.Remove("RemedMessageCorrectIncomplete");
                    sb.Properties.Remove("RemedMessageSomeCorrect");
                    sb.Properties.Remove("RemedMessageIncorrect");
                    sb.Properties.Remove("RemedMessageIncorrect1");
                    sb.Properties.Remove("RemedMessageIncorrect2");
                    sb.Properties.Remove("RemedMessageIncorrect3");
                    sb.Properties.Remove("RemedNarrationCorrect");
                    sb.Properties.Remove("RemedNarrationCorrectIncomplete");
                    sb.Properties.Remove("RemedNarrationSomeCorrect");
                    sb.Properties.Remove("RemedNarrationIncorrect");
                    sb.Properties.Remove("RemedNarrationIncorrect1");
                    sb.Properties.Remove("RemedNarrationIncorrect2");
                    sb.Properties.Remove("RemedNarrationIncorrect3");
                    break;

                case "multiple-choice text":
                case "multiple-choice graphics":
                case "matching text to text":
                case "matching text to graphics":
                    // RemediationType is read lower-cased and treated as a list of tokens each
                    // ending in ";", such as "custom messages;storyboard range;".
                    string remediationType = sb.Properties.GetString("RemediationType", "").ToLower();
                    switch (sb.SBType.ToLower()) {
                        case "multiple-choice text":
                        case "multiple-choice graphics":
                            // Multiple-choice types turn the extended-messages token into custom
                            // messages and drop the messages used only by extended mode; for
                            // example, "extended messages;storyboard range;" is stored back as
                            // "custom messages;storyboard range;".
                            if (remediationType.ToLower().Contains("extended messages;")) {
                                remediationType = remediationType.Replace("extended messages;", "custom messages;");
                                // The rewritten value is stored lower-cased; when no replacement
                                // happens the stored text keeps its original case.
                                sb.Properties.SetString("RemediationType", remediationType, EncodingTypes.None);
                                sb.Properties.Remove("RemedMessageCorrectIncomplete");
                                sb.Properties.Remove("RemedMessageSomeCorrect");
                                sb.Properties.Remove("RemedNarrationCorrectIncomplete");
                                sb.Properties.Remove("RemedNarrationSomeCorrect");
                            }
                            break;
                        case "matching text to text":
                        case "matching text to graphics":
                            // Matching types drop the per-response token entirely, along with the
                            // numbered incorrect messages and narrations that belong to it.
                            if (remediationType.ToLower().Contains("per-response messages;")) {
                                remediationType = remediationType.Replace("per-response messages;", "");
                                sb.Properties.SetString("RemediationType", remediationType, EncodingTypes.None);
                                sb.Properties.Remove("RemedMessageIncorrect1");
                                sb.Properties.Remove("RemedMessageIncorrect2");
                                sb.Properties.Remove("RemedMessageIncorrect3");
                                sb.Properties.Remove("RemedNarrationIncorrect1");
                                sb.Properties.Remove("RemedNarrationIncorrect2");
                                sb.Properties.Remove("RemedNarrationIncorrect3");
                            }
                            break;
                    }
                    // Nested checks keep a message only when some token uses it. For example,
                    // "custom messages;" keeps RemedMessageCorrect and RemedMessageIncorrect but
                    // drops CorrectIncomplete and SomeCorrect; a type with no token at all loses
                    // even the correct message.
                    if (!remediationType.ToLower().Contains("extended messages;")) {
                        sb.Properties.Remove("RemedMessageCorrectIncomplete");
                        sb.Properties.Remove("RemedMessageSomeCorrect");
                        sb.Properties.Remove("RemedNarrationCorrectIncomplete");
                        sb.Properties.Remove("RemedNarrationSomeCorrect");
                        if (!remediationType.Contains("custom messages;")) {
                            sb.Properties.Remove("RemedMessageIncorrect");
                            sb.Properties.Remove("RemedNarrationIncorrect");
                            if (!remediationType.Contains("per-response messages;")) {
                                sb.Properties.Remove("RemedMessageCorrect");
                                sb.Properties.Remove("RemedNarrationCorrect");
                            }
                        }
                    }
                    // Numbered incorrect messages stay only with the per-response token. For
                    // matching types that token was already removed above, so they always go
                    // there.
                    if (!remediationType.ToLower().Contains("per-response messages;")) {
                        sb.Properties.Remove("RemedMessageIncorrect1");
                        sb.Properties.Remove("RemedMessageIncorrect2");
                        sb.Properties.Remove("RemedMessageIncorrect3");
                        sb.Properties.Remove("RemedNarrationIncorrect1");
                        sb.Properties.Remove("RemedNarrationIncorrect2");
                        sb.Properties.Remove("RemedNarrationIncorrect3");
                    }
                    // RemediationRange is kept only when the storyboard range token is present.
                    if (!remediationType.Contains("storyboard range;")) {
                        sb.Properties.Remove("RemediationRange");
                    }
                    break;
            }
        }

        /// <summary>
        /// A video step keeps only its five step fields. If nothing is left the step is removed
        /// from the storyboard; otherwise it is retyped as "videoStep". It is called from a
        /// backward loop, so that removal does not skip steps.
        /// </summary>
        protected static void cleanupVideoStep(Storyboard sb, ChildElement ce) {
            List<string> props = new List<string>();
            foreach (string propertyName in ce.PropertyNames) {
                props.Add(propertyName);
            }
            foreach (string propertyName in props) {
                switch (propertyName.ToLower()) {
                    case "steptext":
                    case "stepdirections":
                    case "stepnotes":
                    case "stepnarration":
                    case "tags":
                        break;
                    default:
                        ce.Remove(propertyName);
                        break;
                }
            }
            // An element with no surviving properties is dropped rather than left as an empty
            // child.
            if (ce.Length == 0) {
                sb.Children.Remove(ce);
                return;
            }
            ce.ElementType = "videoStep";
        }

        /// <summary>
        /// A menu item keeps only ItemTitle and Destination, then is removed or retyped as
        /// "menuItem" on the same rule as video steps.
        /// </summary>
        protected static void cleanupMenuItem(Storyboard sb, ChildElement ce) {
            List<string> props = new List<string>();
            foreach (string propertyName in ce.PropertyNames) {
                props.Add(propertyName);
            }
            foreach (string propertyName in props) {
                switch (propertyName.ToLower()) {
                    case "itemtitle":
                    case "destination":
                        break;
                    default:
                        ce.Remove(propertyName);
                        break;
                }
            }
            if (ce.Length == 0) {
                sb.Children.Remove(ce);
                return;
            }
            ce.ElementType = "menuItem";
        }

        /// <summary>
        /// Removes properties a canvas element's DisplayType and actionType cannot use. The element
        /// is then removed if nothing remains, or retyped as "canvasElement".
        /// </summary>
        protected static void cleanupCanvasElement(Storyboard sb, ChildElement ce) {
            // Step and menu fields never apply to canvas elements, so they go whatever the display
            // type.
            ce.Remove("StepText");
            ce.Remove("StepDirections");
            ce.Remove("StepNotes");
            ce.Remove("StepNarration");
            ce.Remove("ItemTitle");
            // A DisplayType other than shape, text, graphic or empty matches no case, and all
            // display properties are kept.
            switch (ce.GetString("DisplayType", "").ToLower()) {
                case "shape":
                    // Custom color and width values survive only while their Use flag is true, so
                    // a false or missing flag removes both the flag and its value.
                    if (!ce.GetBoolean("UseCustomColor", false)) {
                        ce.Remove("UseCustomColor");
                        ce.Remove("CustomColor");
                    }
                    if (!ce.GetBoolean("UseCustomWidth", false)) {
                        ce.Remove("UseCustomWidth");
                        ce.Remove("CustomWidth");
                    }
                    ce.Remove("UseCustomFont");
                    ce.Remove("CustomFont");
                    ce.Remove("Text");
                    ce.Remove("AutosizeGraphic");
                    ce.Remove("Graphic");
                    break;
                case "text":
                    if (!ce.GetBoolean("UseCustomColor", false)) {
                        ce.Remove("UseCustomColor");
                        ce.Remove("CustomColor");
                    }
                    if (!ce.GetBoolean("UseCustomFont", false)) {
                        ce.Remove("UseCustomFont");
                        ce.Remove("CustomFont");
                    }
                    // Empty text is removed, while a custom font is kept only when UseCustomFont
                    // is true.
                    if (ce.GetString("Text", "") == "") {
                        ce.Remove("Text");
                    }
                    ce.Remove("UseCustomWidth");
                    ce.Remove("CustomWidth");
                    ce.Remove("ShapeType");
                    ce.Remove("AutosizeGraphic");
                    ce.Remove("Graphic");
                    break;
                case "graphic":
                    // A graphic without a file name is dropped, and AutosizeGraphic is kept only
                    // when true.
                    if (ce.GetAsset("Graphic", new AssetData("", "", "", null)).Filename == "") {
                        ce.Remove("Graphic");
                    }
                    if (!ce.GetBoolean("AutosizeGraphic", false)) {
                        ce.Remove("AutosizeGraphic");
                    }
                    ce.Remove("UseCustomColor");
                    ce.Remove("CustomColor");
                    ce.Remove("UseCustomFont");
                    ce.Remove("CustomFont");
                    ce.Remove("UseCustomWidth");
                    ce.Remove("CustomWidth");
                    ce.Remove("ShapeType");
                    ce.Remove("Text");
                    break;
                // With no DisplayType every display-specific property is removed.
                case "":
                    ce.Remove("UseCustomColor");
                    ce.Remove("CustomColor");
                    ce.Remove("UseCustomFont");
                    ce.Remove("CustomFont");
                    ce.Remove("UseCustomWidth");
                    ce.Remove("CustomWidth");
                    ce.Remove("ShapeType");
                    ce.Remove("Text");
                    ce.Remove("AutosizeGraphic");
                    ce.Remove("Graphic");
                    break;
            }
            // Each action property survives only when actionType names its action, compared
            // lower-cased; a missing actionType removes all seven. For example, actionType "Jump"
            // keeps Destination and removes PopupText, PopupGraphic, Sound, Hyperlink, Command and
            // Range.
            if (ce.GetString("actionType", "").ToLower() != "jump") { ce.Remove("Destination"); }
            if (ce.GetString("actionType", "").ToLower() != "popuptext") { ce.Remove("PopupText"); }
            if (ce.GetString("actionType", "").ToLower() != "popupgraphic") { ce.Remove("PopupGraphic"); }
            if (ce.GetString("actionType", "").ToLower() != "playsound") { ce.Remove("Sound"); }
            if (ce.GetString("actionType", "").ToLower() != "hyperlink") { ce.Remove("Hyperlink"); }
            if (ce.GetString("actionType", "").ToLower() != "command") { ce.Remove("Command"); }
            if (ce.GetString("actionType", "").ToLower() != "displayrange") { ce.Remove("Range"); }

            // Runs after all removals, so an element whose properties were all pruned is taken out
            // of the storyboard.
            if (ce.Length == 0) {
                sb.Children.Remove(ce);
                return;
            }
            ce.ElementType = "canvasElement";
        }

        /// <summary>
        /// Finds the command definition whose CommandName matches the storyboard's CommandType
        /// under sbTypeSpecific/command/commands. Properties neither general nor declared with a
        /// matching type are then removed. A missing definition or a definition without Fields
        /// leaves the storyboard as it is.
        /// </summary>
        protected static void optimizeCommandStoryboard(Storyboard sb, PersistedPropertiesCollection projectProps) {
            if (sb == null || projectProps == null) { return; }
            ChildElementCollection commands = getSBTypeSpecificProperties(projectProps, "command").GetCEC("commands", new ChildElementCollection("children"));
            string commandType = sb.Properties.GetString("CommandType", "");
            ChildElement commandDefinition = getCommandDefinition(commands, commandType);
            if (commandDefinition != null) {
                ChildElementCollection fields = commandDefinition.GetCEC("Fields", null);
                if (fields != null) {
                    // Reserved fields add CommandType, and IsQuestion when the definition allows
                    // it, so those properties survive even though the definition's Fields do not
                    // list them.
                    removeUndefinedProperties(sb.Properties, fields, getReservedPropertyFields(sb, commandDefinition), true);
                }
            }

        }

        /// <summary>
        /// Sequencer storyboards are pruned in two layers from the same settings collection:
        /// storyboard properties against its "fields" list, and child elements of type Command
        /// against its "commands" list.
        /// </summary>
        protected static void optimizeSequencerStoryboard(Storyboard sb, PersistedPropertiesCollection projectProps) {
            if (sb == null || projectProps == null) { return; }
            string commandType = "";
            // Folds the spaced and unspaced SBType spellings into the key used under
            // sbTypeSpecific; for example, "Audio Sequencer" becomes "audioSequencer".
            switch (sb.SBType.ToLower()) {
                case "audiosequencer":
                case "audio sequencer":
                    commandType = "audioSequencer";
                    break;
                case "time sequencer":
                case "timesequencer":
                    commandType = "timeSequencer";
                    break;
                case "commandsequencer":
                case "command sequencer":
                    commandType = "commandSequencer";
                    break;
            }
            PersistedPropertiesCollection sbPpc = getSBTypeSpecificProperties(projectProps, commandType);
            ChildElementCollection fields = sbPpc.GetCEC("fields", new ChildElementCollection("children"));
            // Passes the sequencer settings collection as the definition, so IsQuestion is read
            // from it and AudioFile is reserved for audio sequencers.
            removeUndefinedProperties(sb.Properties, fields, getReservedPropertyFields(sb, sbPpc), true);
            ChildElementCollection commands = sbPpc.GetCEC("commands", new ChildElementCollection("children"));
            // Only children whose type is Command and whose Name matches a definition are pruned;
            // Position is reserved for audio and time sequencer children.
            removeUndefinedPropertiesFromCEC(sb.Children, commands, getReservedChildrenFields(sb, sbPpc));
        }

        /// <summary>
        /// Prunes the Commands child list of every storyboard against the project's general
        /// storyboardcommands definitions. A null project yields an empty definition list, so no
        /// command matches and nothing is removed.
        /// </summary>
        protected static void optimizeStoryboardCommands(Lesson lesson, PersistedPropertiesCollection projectProps) {
            if (lesson == null) { return; }
            ChildElementCollection commands = getGeneralProperties(projectProps).GetCEC("storyboardcommands", new ChildElementCollection("children"));
            // An empty reserved list, shared by all storyboards, so commands keep only properties
            // their own definitions declare.
            ChildElementCollection commandCEC = new ChildElementCollection("children");
            foreach (Storyboard sb in lesson.Storyboards) {
                // Storyboards without a Commands property pass null and are skipped by
                // removeUndefinedPropertiesFromCEC.
                removeUndefinedPropertiesFromCEC(sb.Properties.GetCEC("Commands", null), commands, commandCEC);

            }
        }

        /// <summary>
        /// Removes every property of ppc that no definition accounts for. removeProp set to true
        /// means the property is removed. It is cleared when the property is a
        /// general storyboard property (only if checkGeneralProps is set), or when its value fits
        /// the type declared for it in fields or in reservedFields. Names are copied to a list
        /// first so the collection can be changed inside the loop.
        /// </summary>
        protected static void removeUndefinedProperties(PersistedPropertiesCollection ppc, ChildElementCollection fields, ChildElementCollection reservedFields, bool checkGeneralProps) {
            List<string> propNames = new List<string>();
            foreach (string propertyName in ppc.PropertyNames) {
                propNames.Add(propertyName);
            }
            bool removeProp = true;
            CommandFieldTypes cft = CommandFieldTypes.NotAvailable;
            foreach (string propertyName in propNames) {
                removeProp = true;
                // General storyboard names are only kept when checkGeneralProps is true, as for
                // storyboard properties; command child elements pass false.
                if (checkGeneralProps && isGeneralSBProperty(propertyName)) { removeProp = false; }
                // The property is looked up in both lists. For example, an int "Speed" declared
                // with PropertyType 13 is Number and kept; declared as 2 with no reserved entry it
                // is removed; and a null field list gives Unknown, which keeps every property.
                cft = getFieldType(fields, propertyName);
                if (doesPropertyMatchType(ppc, propertyName, cft)) { removeProp = false; }
                cft = getFieldType(reservedFields, propertyName);
                if (doesPropertyMatchType(ppc, propertyName, cft)) { removeProp = false; }

                if (removeProp) {
                    ppc.Remove(propertyName);
                }
            }
        }

        /// <summary>
        /// Visits each element whose type is "command", compared lower-cased, and prunes it against
        /// the definition named by the element's Name. Other elements, and commands with no
        /// matching definition, stay as they are; a null collection or definition list ends at
        /// once.
        /// </summary>
        protected static void removeUndefinedPropertiesFromCEC(ChildElementCollection cec, ChildElementCollection commands, ChildElementCollection reservedFields) {
            if (cec == null || commands == null) { return; }
            ChildElement commandDefinition;
            foreach (ChildElement ce in cec) {
                if (ce.ElementType.ToLower() == "Command".ToLower()) {
                    commandDefinition = getCommandDefinition(commands, ce.Name);
                    if (commandDefinition != null) {
                        // A definition without Fields gives null here, which getFieldType turns
                        // into Unknown, so that command keeps every property.
                        removeUndefinedProperties(ce, commandDefinition.GetCEC("Fields", null), reservedFields, false);
                    }
                }
            }
        }

        /// <summary>
        /// Decides whether a stored value fits a declared field type. Unknown always fits,
        /// NotAvailable and a missing value never do, and otherwise the value's runtime type must
        /// belong to the field type's family.
        /// </summary>
        protected static bool doesPropertyMatchType(PersistedPropertiesCollection ppc, string propertyName, CommandFieldTypes fieldType) {
            if (fieldType == CommandFieldTypes.Unknown) { return true; }
            if (fieldType == CommandFieldTypes.NotAvailable) { return false; }
            object propValue = ppc.GetValue(propertyName, null);
            if (propValue == null) { return false; }
            // Nested collections and dates pass against any declared type, so they are never
            // removed for a type mismatch.
            if (propValue is PersistedPropertiesCollection || propValue is ChildElementCollection || propValue is DateTime) { return true; }

            if (propValue is AssetData) {
                switch (fieldType) {
                    case CommandFieldTypes.Graphic:
                    case CommandFieldTypes.Video:
                    case CommandFieldTypes.Sound:
                    case CommandFieldTypes.FlashFile:
                    case CommandFieldTypes.GenericAsset:
                        return true;
                    default:
                        return false;
                }
            }
            else if (propValue is bool) {
                return fieldType == CommandFieldTypes.BooleanValue;
            }
            else if (propValue is ColorData) {
                return fieldType == CommandFieldTypes.Color;
            }
            else if (propValue is int || propValue is double || propValue is float || propValue is uint) {
                return fieldType == CommandFieldTypes.Number;
            }
            else if (propValue is FontData) {
                return fieldType == CommandFieldTypes.Font;
            }
            else if (propValue is LocationData) {
                switch (fieldType) {
                    case CommandFieldTypes.StoryboardLocation:
                    case CommandFieldTypes.StoryboardRange:
                        return true;                        
                    default:
                        return false;                        
                }
            }
            else if (propValue is Rectangle) {
                // Rectangle values cover every offset, position, size, dimension and coordinate
                // field type.
                switch (fieldType) {
                    case CommandFieldTypes.OffsetXY:
                    case CommandFieldTypes.Position:
                    case CommandFieldTypes.Size:
                    case CommandFieldTypes.Dimensions:
                    case CommandFieldTypes.CoordinatePair:
                        return true;
                    default:
                        return false;
                }
            }
            else if (propValue is string) {
                // Strings fit every text and list field type but not, for example, Color or
                // Number.
                switch (fieldType) {
                    case CommandFieldTypes.SingleLineText:
                    case CommandFieldTypes.SingleLineTextSpellcheck:
                    case CommandFieldTypes.MultilineText:
                    case CommandFieldTypes.MultilineTextSpellcheck:
                    case CommandFieldTypes.ListSingleSelect:
                    case CommandFieldTypes.ListMultiselect:
                    case CommandFieldTypes.LargeMultilineText:
                    case CommandFieldTypes.LargeMultilineTextSpellcheck:
                        return true;
                    default:
                        return false;
                }
            }
            return true;
		}

        /// <summary>
        /// Returns the type of the first FieldDefinition whose PropertyName matches
        /// case-insensitively. The stored integer is cast without a range check, and a missing
        /// PropertyType reads as 0, which is Unknown.
        /// </summary>
        protected static CommandFieldTypes getFieldType(ChildElementCollection fields, string propertyName) {
            if (fields == null) { return CommandFieldTypes.Unknown; }

            foreach (ChildElement ce in fields) {
                if (ce.ElementType == "FieldDefinition" && ce.GetString("PropertyName", "").ToLower() == propertyName.ToLower()) {
                    return (CommandFieldTypes)ce.GetInt("PropertyType", 0);
                }
            }

            return CommandFieldTypes.NotAvailable;
        }

        /// <summary>
        /// Returns the project's "general" sub-collection, or an empty collection when the project
        /// or the entry is missing, so callers can chain lookups without null checks.
        /// </summary>
        protected static PersistedPropertiesCollection getGeneralProperties(PersistedPropertiesCollection projectProperties) {
            if (projectProperties == null) { return new PersistedPropertiesCollection("properties"); }
            return projectProperties.GetPPC("general", new PersistedPropertiesCollection("properties"));
        }

        /// <summary>
        /// Same pattern for the "sbGeneral" sub-collection.
        /// </summary>
        protected static PersistedPropertiesCollection getGeneralSBProperties(PersistedPropertiesCollection projectProperties) {
            if (projectProperties == null) { return new PersistedPropertiesCollection("properties"); }
            return projectProperties.GetPPC("sbGeneral", new PersistedPropertiesCollection("properties"));
        }

        /// <summary>
        /// Two-level lookup, sbTypeSpecific and then the storyboard type key; a missing level at
        /// either step yields an empty collection, whose lists then come back as the callers' empty
        /// defaults.
        /// </summary>
        protected static PersistedPropertiesCollection getSBTypeSpecificProperties(PersistedPropertiesCollection projectProperties, string storyboardType) {
            if (projectProperties == null) { return new PersistedPropertiesCollection("properties"); }
            return projectProperties.GetPPC("sbTypeSpecific", new PersistedPropertiesCollection("properties")).GetPPC(storyboardType, new PersistedPropertiesCollection("properties"));
        }

        /// <summary>
        /// Returns the first element of type "commanddefinition" whose CommandName matches
        /// case-insensitively, or null for a null list or no match; commandName must be non-null.
        /// </summary>
        protected static ChildElement getCommandDefinition(ChildElementCollection commands, string commandName) {
            if (commands == null) { return null; }
            foreach (ChildElement ce in commands) {
                if (ce.ElementType.ToLower() == "commanddefinition" && ce.GetString("CommandName", "").ToLower() == commandName.ToLower()) {
                    return ce;
                }
            }
            return null;
        }

        /// <summary>
        /// Builds synthetic field definitions for properties the storyboard relies on but the
        /// definitions do not list, in the same shape getFieldType reads.
        /// </summary>
        protected static ChildElementCollection getReservedPropertyFields(Storyboard sb, PersistedPropertiesCollection commandDefinition) {
            ChildElementCollection cec = new ChildElementCollection("children");
            ChildElement ce;
            // Only "yes" or "ask", in any case, reserve IsQuestion as a boolean; any other value
            // lets the definition's own fields decide.
            string ask = commandDefinition.GetString("IsQuestion", "").ToLower();
            if (ask == "yes" || ask == "ask") {
                ce = new ChildElement("element", "");
                ce.ElementType = "FieldDefinition";
                ce.SetString("PropertyName", "IsQuestion", EncodingTypes.None);
                ce.SetInt("PropertyType", (int)CommandFieldTypes.BooleanValue, EncodingTypes.None);
                cec.Add(ce);
            }

            // Command storyboards keep CommandType as text and audio sequencers keep AudioFile as
            // a sound asset.
            switch (sb.SBType.ToLower()) {
                case "command":
                    ce = new ChildElement("element", "");
                    ce.ElementType = "FieldDefinition";
                    ce.SetString("PropertyName", "CommandType", EncodingTypes.None);
                    ce.SetInt("PropertyType", (int)CommandFieldTypes.SingleLineText, EncodingTypes.None);
                    cec.Add(ce);
                    break;
                case "audiosequencer":
                case "audio sequencer":
                    ce = new ChildElement("element", "");
                    ce.ElementType = "FieldDefinition";
                    ce.SetString("PropertyName", "AudioFile", EncodingTypes.None);
                    ce.SetInt("PropertyType", (int)CommandFieldTypes.Sound, EncodingTypes.None);
                    cec.Add(ce);
                    break;
            }

            return cec;
        }

        /// <summary>
        /// Reserved fields for sequencer child elements: audio and time sequencer children keep
        /// Position as a number, and other types get an empty list.
        /// </summary>
        protected static ChildElementCollection getReservedChildrenFields(Storyboard sb, PersistedPropertiesCollection commandDefinition) {
            ChildElementCollection cec = new ChildElementCollection("children");
            ChildElement ce;

            switch (sb.SBType.ToLower()) {
                case "audiosequencer":
                case "audio sequencer":
                case "timesequencer":
                case "time sequencer":                    
                    ce = new ChildElement("element", "");
                    ce.ElementType = "FieldDefinition";
                    ce.SetString("PropertyName", "Position", EncodingTypes.None);
                    ce.SetInt("PropertyType", (int)CommandFieldTypes.Number, EncodingTypes.None);
                    cec.Add(ce);
                    break;                
            }

            return cec;
        }

    }

}
