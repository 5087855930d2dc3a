/*
 * Holds the shared vocabulary and reference text for generating storyboard templates with the
 * OpenAI chat client. It defines the player type names with their descriptions, plain data shapes
 * for a generation request, its result and the parsed template spec, and a read-only library of
 * reference text keyed by topic. StoryboardTemplateReferenceProvider turns a topic into its text.
 * It falls back to the topic index for blank or unknown topics. It also builds a startup bundle of
 * topics chosen from a player type. No state changes after static initialization, so calls can
 * come in any order.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using OpenAI.Chat;

namespace ImpressionScribe.AI.OpenAI
{
    /// <summary>
    /// Player type names used by the generator. GetTopicForPlayer compares against the same strings
    /// written as literals, so renaming a value here means editing both places.
    /// </summary>
    public static class StoryboardTemplatePlayers
    {
        /// <summary>
        /// Treated as the player type whenever DescriptionFor receives a null or blank value.
        /// </summary>
        public const string Base = "BasePlayer";
        public const string MultipleChoice = "MultipleChoicePlayer";
        public const string MultipleSelect = "MultipleSelectPlayer";
        public const string Matching = "MatchingPlayer";
        public const string Canvas = "CanvasPlayer";
        public const string Simulation = "SimulationPlayer";
        public const string Menu = "MenuPlayer";

        /// <summary>
        /// Returns a one-sentence description for a player type. The input is trimmed and then
        /// compared with each known name ordinally, ignoring case. For example, " canvasplayer "
        /// yields the canvas sentence. Base, blank input and any unrecognized name all reach the
        /// flexible-default sentence.
        /// </summary>
        public static string DescriptionFor(string playerType)
        {
            // Trimming here lets padded names from user input still match. Blank input becomes
            // Base, which then falls through every check to the final return.
            string type = string.IsNullOrWhiteSpace(playerType) ? Base : playerType.Trim();
            // Each branch returns at once, so the order of these checks doesn't matter, since the
            // names are distinct.
            if (string.Equals(type, MultipleChoice, StringComparison.OrdinalIgnoreCase))
                return "Standard single-answer question player with one correct answer and distractors.";
            if (string.Equals(type, MultipleSelect, StringComparison.OrdinalIgnoreCase))
                return "Standard multi-answer question player where each response can be marked correct or incorrect.";
            if (string.Equals(type, Matching, StringComparison.OrdinalIgnoreCase))
                return "Standard matching question player for prompt/answer pairs and optional distractors.";
            if (string.Equals(type, Canvas, StringComparison.OrdinalIgnoreCase))
                return "Canvas-based player for freeform visual placement, drawing, or object-driven interactions.";
            if (string.Equals(type, Simulation, StringComparison.OrdinalIgnoreCase))
                return "Simulation player for scenario state, steps, and richer learner decision flow.";
            if (string.Equals(type, Menu, StringComparison.OrdinalIgnoreCase))
                return "Menu player for storyboard navigation screens and structured learner choices.";
            // Shared by Base and every unmatched value. Because Base has no branch of its own, a
            // misspelled player name gets the same description as the base player.
            return "Flexible default player for custom layouts, presentations, branching, and bespoke interactions.";
        }
    }

    /// <summary>
    /// Mutable input bag for a generation request. Every property starts out null and nothing in
    /// this class validates or trims it. Consumers must handle missing values themselves.
    /// </summary>
    public sealed class StoryboardTemplateGenerationRequest
    {
        public string Title { get; set; }
        public string Category { get; set; }
        public string Subtype { get; set; }
        /// <summary>
        /// When passed to DescriptionFor or GetStartupReference, a null or blank value here is
        /// treated like the base player.
        /// </summary>
        public string PlayerType { get; set; }
        public string Prompt { get; set; }
        public string InteractionDetails { get; set; }
        public string VisualStyle { get; set; }
        public string EditorFieldsHint { get; set; }
        public string ExistingTemplateHtml { get; set; }
    }

    /// <summary>
    /// Output of a generation call. Spec is a reference type with no initializer, so it stays null
    /// unless it is assigned. Read it with a null check.
    /// </summary>
    public sealed class StoryboardTemplateGenerationResult
    {
        public string TemplateHtml { get; set; }
        public string Summary { get; set; }
        public GeneratedStoryboardTemplateSpec Spec { get; set; }
        /// <summary>
        /// Starts as an empty list, so callers can add warnings without first checking for null.
        /// </summary>
        public List<string> Warnings { get; set; } = new List<string>();
    }

    /// <summary>
    /// Structured form of a generated template. The string parts are null until they are set, while
    /// the two list properties start out empty.
    /// </summary>
    public sealed class GeneratedStoryboardTemplateSpec
    {
        public string Summary { get; set; }
        public string TemplateHtml { get; set; }
        public string Script { get; set; }
        public string Css { get; set; }
        public string ViewerHtml { get; set; }
        public string Description { get; set; }
        public string StudentDirections { get; set; }
        public string CompleteDirections { get; set; }
        public string ButtonText { get; set; }
        public string LayoutMarkup { get; set; }
        public string StylingNotes { get; set; }
        /// <summary>
        /// Starts as an empty list rather than null, so code that iterates over it or adds to it
        /// works even when no editor fields were produced.
        /// </summary>
        public List<StoryboardTemplateFieldSpec> Fields { get; set; } = new List<StoryboardTemplateFieldSpec>();
        /// <summary>
        /// A separate list from StoryboardTemplateGenerationResult.Warnings. Nothing here copies
        /// between the two, so anything that wants both must merge them itself.
        /// </summary>
        public List<string> Warnings { get; set; } = new List<string>();
    }

    /// <summary>
    /// One editor control in the storyboard definition. Required and Multiline default to false.
    /// </summary>
    public sealed class StoryboardTemplateFieldSpec
    {
        public string ControlType { get; set; }
        public string PropertyName { get; set; }
        public string Caption { get; set; }
        public string DefaultValue { get; set; }
        public string Description { get; set; }
        public bool Required { get; set; }
        public bool Multiline { get; set; }
        /// <summary>
        /// Defaults to true, unlike the other flags. A new instance asks for spell checking unless
        /// it is cleared explicitly. This matches the spellcheck="true" shown on the TextField
        /// examples in the layout-controls reference.
        /// </summary>
        public bool Spellcheck { get; set; } = true;
    }

    /// <summary>
    /// Static library of reference text for generated templates. The text describes the template
    /// file shape, editor controls, runtime APIs and player choices. It is served one topic at a
    /// time or as a startup bundle.
    /// </summary>
    public static class StoryboardTemplateReferenceProvider
    {
        /// <summary>
        /// Keys are matched ordinally, ignoring case, so "Overview" and "overview" find the same
        /// entry. The "index" entry lists the other fourteen keys and must be updated by hand when
        /// a topic is added, or the new topic won't be advertised. GetReference reads
        /// References["index"] directly, so removing that key would make any unknown-topic lookup
        /// throw KeyNotFoundException. The values use "\n" line breaks inside each entry.
        /// </summary>
        private static readonly Dictionary<string, string> References = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase)
        {
            {
                "index",
                "Available storyboard template references:\n" +
                "- overview\n" +
                "- base-viewer\n" +
                "- bcf-base-player\n" +
                "- navigation\n" +
                "- layout-controls\n" +
                "- child-collection-example\n" +
                "- sequencer-progressive-reveal-example\n" +
                "- location-navigation-example\n" +
                "- decision-branch-example\n" +
                "- question-players\n" +
                "- canvas-player\n" +
                "- menu-player\n" +
                "- simulation-player\n" +
                "- persistence\n\n" +
                "Call get_template_reference with one of those topic values when you need exact framework or markup context."
            },
            {
                "overview",
                "An importable Impression Scribe storyboard template is one HTML-like file:\n" +
                "<script> viewer class code </script>\n" +
                "<style> CSS scoped under #viewer </style>\n" +
                "<meta name=\"template-title\" content=\"Title\"/>\n" +
                "<div id=\"viewer\">initial markup</div>\n" +
                "<storyboard-definition>\n" +
                "  <Layout category=\"layout|interaction|menu|question|presentation|simulation|container|other\">\n" +
                "    editor controls...\n" +
                "  </Layout>\n" +
                "</storyboard-definition>\n\n" +
                "The viewer class normally extends BaseViewer and must be registered:\n" +
                "Shell.UI_CONTROLLER.setTemplateViewerClass(MyTemplateClass);\n\n" +
                "Use bcf.BasePlayer for custom non-question interactions. Do not force decision branching into MultipleChoicePlayer unless the requested behavior is truly a standard scored multiple-choice question.\n\n" +
                "Template container rule: containerID points at the outer content container. Render into the existing #viewer element inside it. Do not clear the outer content container and do not create a second element with id=\"viewer\"."
            },
            {
                "base-viewer",
                "Recommended viewer shell:\n" +
                "if (typeof MyTemplate === \"undefined\") {\n" +
                "  class MyTemplate extends BaseViewer {\n" +
                "    #containerID = \"\";\n" +
                "    #container;\n" +
                "    #player;\n" +
                "    constructor(containerID) {\n" +
                "      super();\n" +
                "      this.#player = new bcf.BasePlayer();\n" +
                "      this.#containerID = containerID;\n" +
                "      this.#container = document.querySelector(containerID + \" #viewer\")\n" +
                "        || document.querySelector(\"#viewer\")\n" +
                "        || document.querySelector(containerID);\n" +
                "      $(this.#player)\n" +
                "        .on(bcf.StoryboardEventArgs.LOAD_START, this.onStoryboardLoadStart.bind(this))\n" +
                "        .on(bcf.StoryboardEventArgs.LOAD_COMPLETE, this.onStoryboardLoadComplete.bind(this));\n" +
                "    }\n" +
                "    get storyboard() { return this.#player.storyboard; }\n" +
                "    set storyboard(value) { this.#player.storyboard = value; }\n" +
                "    get player() { return this.#player; }\n" +
                "    get containerID() { return this.#containerID; }\n" +
                "    resetDisplay() { if (this.storyboard) this.#render(this.storyboard); }\n" +
                "    getStudentDirections() { return \"\"; }\n" +
                "    onStoryboardLoadStart(event, args) {}\n" +
                "    onStoryboardLoadComplete(event, args) {\n" +
                "      this.#render(args.sb);\n" +
                "      triggerEvent(this, new ViewerEventArgs(ViewerEventArgs.LOAD_COMPLETE, this, args.sb));\n" +
                "    }\n" +
                "    #render(sb) {}\n" +
                "  }\n" +
                "  Shell.UI_CONTROLLER.setTemplateViewerClass(MyTemplate);\n" +
                "}"
            },
            {
                "bcf-base-player",
                "bcf.BasePlayer notes:\n" +
                "- Set this.#player.storyboard through the storyboard setter.\n" +
                "- The player raises LOAD_START and LOAD_COMPLETE when a storyboard is assigned.\n" +
                "- Mark custom completion with sb.properties.setValue(\"Complete\", true) and this.#player.checkForComplete().\n" +
                "- Then trigger directions changes when needed:\n" +
                "  triggerEvent(this, new ViewerEventArgs(ViewerEventArgs.DIRECTIONS_CHANGE, this, sb));\n" +
                "- Read author-entered values with:\n" +
                "  sb.properties.getValue(\"propertyName\", fallbackValue)\n" +
                "- Write state with:\n" +
                "  sb.properties.setValue(\"propertyName\", value)"
            },
            {
                "navigation",
                "Navigation/branching:\n" +
                "- Use <StoryboardLocation propertyName=\"BestDestination\" caption=\"Best response destination\" /> to create a storyboard location picker in the editor.\n" +
                "- At runtime, read the selected destination:\n" +
                "  const destination = sb.properties.getValue(\"BestDestination\", new bcf.LocationData());\n" +
                "- Request navigation with:\n" +
                "  const eventObject = new bcf.LocationChangeRequestEventArgs(\n" +
                "    bcf.LocationChangeRequestEventArgs.LOCATION_CHANGE_REQUEST,\n" +
                "    sb,\n" +
                "    destination,\n" +
                "    bcf.LocationChangeRequestTypes.JUMP\n" +
                "  );\n" +
                "  broadcastEvent(eventObject);\n" +
                "- If the storyboard should complete before navigation:\n" +
                "  sb.properties.setValue(\"Complete\", true);\n" +
                "  this.#player.checkForComplete();\n" +
                "- For feedback-before-navigation, show the feedback panel/modal first, then close it and broadcast the location-change request."
            },
            {
                "layout-controls",
                "Common storyboard-definition editor controls:\n" +
                "<TextField propertyName=\"Scenario\" caption=\"Scenario\" multiline=\"true\" spellcheck=\"true\" richText=\"true\"><meta name=\"description\">Scenario text shown to the learner before choices are displayed.</meta></TextField>\n" +
                "<TextField propertyName=\"BestResponse\" caption=\"Best response\" multiline=\"true\" spellcheck=\"true\"><meta name=\"description\">Learner-facing label for the best response choice.</meta></TextField>\n" +
                "<TextField propertyName=\"BestFeedback\" caption=\"Best response feedback\" multiline=\"true\" spellcheck=\"true\"><meta name=\"description\">Feedback shown after the learner selects the best response.</meta></TextField>\n" +
                "<StoryboardLocation propertyName=\"BestDestination\" caption=\"Best response destination\"><meta name=\"description\">Storyboard destination used after the best response feedback is closed.</meta></StoryboardLocation>\n" +
                "<Checkbox propertyName=\"RequireFeedbackClose\" caption=\"Require feedback close before navigation\"><meta name=\"description\">When checked, learners must close feedback before the storyboard navigates.</meta></Checkbox>\n" +
                "<List propertyName=\"DisplayMode\" caption=\"Display mode\"><meta name=\"description\">Visual layout style for the learner choices.</meta><Option>cards</Option><Option>buttons</Option></List>\n" +
                "<Asset propertyName=\"ScenarioImage\" caption=\"Scenario image\"><meta name=\"description\">Optional supporting image for the scenario.</meta></Asset>\n\n" +
                "Sequencer controls:\n" +
                "<Sequencer propertyName=\"ProcedureSteps\" caption=\"Procedure Steps\" elementType=\"ProcedureStep\">\n" +
                "  <SequencerItem propertyName=\"ProcedureStep\" description=\"Procedure Step\">\n" +
                "    <meta name=\"description\">One procedure step entered by the instructional designer.</meta>\n" +
                "    <TextField propertyName=\"StepText\" caption=\"Step text\" multiline=\"true\" spellcheck=\"true\" richText=\"false\"><meta name=\"description\">Instructional text for one procedure step.</meta></TextField>\n" +
                "  </SequencerItem>\n" +
                "</Sequencer>\n\n" +
                "Important Sequencer rules:\n" +
                "- Sequencer controls are editor collections. Their direct child elements must be the matching item-definition element, not <Item>, <Step>, <Option>, <Row>, or other generic names.\n" +
                "- <Sequencer> uses <SequencerItem>.\n" +
                "- <AudioSequencer> uses <AudioSequencerItem>.\n" +
                "- <VideoSequencer> uses <VideoSequencerItem>.\n" +
                "- <TimeSequencer> uses <TimeSequencerItem>.\n" +
                "- Each item-definition element defines the type of item the author can add to the collection.\n" +
                "- Use item-definition propertyName for the persisted child element type, and description for the item label shown in the editor. Do not use caption on item-definition elements.\n" +
                "- Always set the Sequencer elementType attribute to the matching item-definition propertyName. For example: <Sequencer propertyName=\"ProcedureSteps\" caption=\"Procedure Steps\" elementType=\"ProcedureStep\"> with <SequencerItem propertyName=\"ProcedureStep\">.\n" +
                "- The Sequencer propertyName is the collection property name. The Sequencer elementType is the child element type written to sb.children.\n" +
                "- A Sequencer may have a direct <meta name=\"description\">...</meta> child describing the collection itself.\n" +
                "- Put normal controls such as TextField, Checkbox, List, Asset, or StoryboardLocation inside the item-definition element.\n" +
                "- Every item-definition element and author-editable control should include <meta name=\"description\">...</meta> explaining the field's purpose for instructional designers and future AI edits.\n" +
                "- Do not put TextField, Checkbox, List, Asset, StoryboardLocation, or any other editable control directly inside a Sequencer, AudioSequencer, VideoSequencer, or TimeSequencer.\n" +
                "- Do not use itemCaption. The editor does not read it. Use description on the matching item-definition element.\n\n" +
                "Do not invent control element names. Valid generated controls include TextField, List, Graphic, Video, Audio, Asset, Checkbox, Number, StoryboardLocation, StoryboardRange, Sequencer, AudioSequencer, VideoSequencer, TimeSequencer, Spacer, SectionBreak, SectionTitle, Instructions."
            },
            {
                "child-collection-example",
                "Child element collection pattern, distilled from the runtime viewers:\n" +
                "- SequencerItem propertyName becomes the persisted child element type.\n" +
                "- At runtime, read sequencer rows from sb.children.\n" +
                "- Use ce.elementType to filter only the collection item type you need.\n" +
                "- Use ce.getValue(\"PropertyName\", fallback) to read fields inside that SequencerItem.\n" +
                "- Use ce.setValue(\"complete\", true) when a child item has been completed.\n\n" +
                "Example:\n" +
                "const steps = [];\n" +
                "const children = sb?.children;\n" +
                "if (children) {\n" +
                "  for (let i = 0; i < children.length; i++) {\n" +
                "    const ce = children.item(i);\n" +
                "    if ((ce.elementType || \"\").toLowerCase() !== \"procedurestep\") continue;\n" +
                "    steps.push({\n" +
                "      ce,\n" +
                "      text: ce.getValue(\"StepText\", \"\")\n" +
                "    });\n" +
                "  }\n" +
                "}\n\n" +
                "Do not read sequencer items from sb.properties. Sequencer rows are child elements."
            },
            {
                "sequencer-progressive-reveal-example",
                "Progressive reveal Sequencer template pattern:\n" +
                "Layout:\n" +
                "<Sequencer propertyName=\"ProcedureSteps\" caption=\"Procedure Steps\" elementType=\"ProcedureStep\">\n" +
                "  <SequencerItem propertyName=\"ProcedureStep\" description=\"Procedure Step\">\n" +
                "    <meta name=\"description\">One procedure step entered by the instructional designer.</meta>\n" +
                "    <TextField propertyName=\"StepText\" caption=\"Step text\" multiline=\"true\" spellcheck=\"true\" richText=\"true\"><meta name=\"description\">Instructional text for one procedure step.</meta></TextField>\n" +
                "  </SequencerItem>\n" +
                "</Sequencer>\n\n" +
                "Functional viewer pattern:\n" +
                "- Use an inline template class extending BaseViewer. Do not use import/export in generated templates.\n" +
                "- Use the selected player unless you explicitly add a warning. For simple generated templates, BasePlayer plus sb.properties Complete=true is usually sufficient. bcf.SequencedInteractionPlayer is useful when item-level completion is required and the selected player can be changed safely.\n" +
                "- Render inside the existing #viewer element.\n" +
                "- On load, collect sb.children where ce.elementType is ProcedureStep.\n" +
                "- Show only the first step initially.\n" +
                "- On each click, reveal the next step, animate a connector/arrow if desired, and mark the revealed child complete.\n" +
                "- When all steps are shown, set storyboard Complete=true and call checkForComplete().\n\n" +
                "Example logic:\n" +
                "let shown = 0;\n" +
                "const revealNext = () => {\n" +
                "  if (shown >= steps.length) return;\n" +
                "  const step = steps[shown];\n" +
                "  step.ce.setValue(\"complete\", true);\n" +
                "  renderStepCard(step.text, shown);\n" +
                "  shown++;\n" +
                "  if (shown >= steps.length) {\n" +
                "    sb.properties.setValue(\"Complete\", true);\n" +
                "  }\n" +
                "  this.#player.checkForComplete();\n" +
                "  triggerEvent(this, new ViewerEventArgs(ViewerEventArgs.STATUS_CHANGE, this, sb));\n" +
                "  triggerEvent(this, new ViewerEventArgs(ViewerEventArgs.DIRECTIONS_CHANGE, this, sb));\n" +
                "};\n\n" +
                "Avoid generating only static markup. Requests that say reveal, step through, click to show, animate, advance, or complete require event handlers and state."
            },
            {
                "location-navigation-example",
                "StoryboardLocation navigation pattern, distilled from menu/layout viewers:\n" +
                "Layout:\n" +
                "<StoryboardLocation propertyName=\"Destination\" caption=\"Destination\" />\n\n" +
                "Runtime:\n" +
                "const destination = ce.getValue(\"Destination\", new bcf.LocationData());\n" +
                "const sbid = destination?.jumpPoint || destination?.startPoint || \"\";\n" +
                "if (sbid) {\n" +
                "  const location = new bcf.LocationData(sbid);\n" +
                "  const eventObject = new bcf.LocationChangeRequestEventArgs(\n" +
                "    bcf.LocationChangeRequestEventArgs.LOCATION_CHANGE_REQUEST,\n" +
                "    sb,\n" +
                "    location,\n" +
                "    bcf.LocationChangeRequestTypes.JUMP\n" +
                "  );\n" +
                "  const ev = window[\"$\"].Event(eventObject.eventType);\n" +
                "  window[\"$\"](broadcaster).trigger(ev, eventObject);\n" +
                "}\n\n" +
                "If feedback must appear before navigation, show feedback first, then run the jump code after the learner closes the feedback."
            },
            {
                "decision-branch-example",
                "Decision-branch template pattern:\n" +
                "- Category should usually be interaction, simulation, or layout, not question, when each response navigates to a different storyboard.\n" +
                "- Use BasePlayer.\n" +
                "- Fields:\n" +
                "  Scenario, BestResponse, NeutralResponse, WorstResponse,\n" +
                "  BestFeedback, NeutralFeedback, WorstFeedback,\n" +
                "  BestDestination, NeutralDestination, WorstDestination.\n" +
                "- Render three decision buttons.\n" +
                "- On button click, store the pending destination and show feedback.\n" +
                "- On feedback close, set Complete=true, call checkForComplete(), trigger DIRECTIONS_CHANGE, then broadcast LocationChangeRequestEventArgs with JUMP.\n" +
                "- Use StoryboardLocation controls for destination fields."
            },
            {
                "question-players",
                "Question players are for standard questions:\n" +
                "- bcf.MultipleChoicePlayer: Question, Answer, Distractor1..Distractor9. Use responseValueAt(i), selectResponseAt(i), evaluate().\n" +
                "- bcf.MultipleSelectPlayer: Question, Response1..Response9, Response1Correct..Response9Correct. Use responseValueAt(i), toggleResponseSelectionAt(i), evaluate().\n" +
                "- bcf.MatchingPlayer: Directions, Question1..Question9, Answer1..Answer9, optional Distractor. Use questionValueAt(i), responseValueAt(i), selectAt(questionIndex, responseIndex), evaluate().\n" +
                "Do not use a question player for custom branching unless the request asks for a scored question."
            },
            {
                "canvas-player",
                "Canvas player templates use bcf.CanvasPlayer for canvas-oriented storyboard behavior. Use it when the authored data describes freeform placement, drawing, or object interaction. If the request is just cards, buttons, feedback, or branching, bcf.BasePlayer is usually a better fit."
            },
            {
                "menu-player",
                "Menu templates normally use bcf.MenuPlayer and navigate through menu-specific runtime behavior. If creating a custom menu-like storyboard from scratch, prefer BasePlayer plus LocationChangeRequestEventArgs unless you know the exact MenuPlayer API needed."
            },
            {
                "simulation-player",
                "Simulation templates may use bcf.SimulationPlayer for full simulation state. For lightweight scenario/decision templates, BasePlayer is usually safer and sufficient. Use StoryboardLocation fields plus LocationChangeRequestEventArgs for branching."
            },
            {
                "persistence",
                "Storyboard persistence:\n" +
                "- Author-entered editor values are read from sb.properties.\n" +
                "- Use sb.properties.getValue(\"PropertyName\", defaultValue) and sb.properties.setValue(\"PropertyName\", value).\n" +
                "- Property lookup is case-insensitive internally, but generated template code should use the exact propertyName strings declared in storyboard-definition.\n" +
                "- Use new bcf.LocationData() as the default value for StoryboardLocation properties.\n" +
                "- A storyboard destination selected by the author should be stored with a <StoryboardLocation propertyName=\"Destination\" caption=\"Destination\" /> editor control.\n" +
                "- To mark a custom activity complete, set sb.properties.setValue(\"Complete\", true), call this.#player.checkForComplete(), and trigger ViewerEventArgs.DIRECTIONS_CHANGE."
            }
        };

        /// <summary>
        /// Looks up the text for a single topic. Null or blank input returns the index itself.
        /// Other input is trimmed and looked up without regard to case, so " Navigation " returns
        /// the navigation entry.
        /// </summary>
        public static string GetReference(string topic)
        {
            // Trimming before lookup matters because the keys contain no spaces, and a padded
            // topic would otherwise always miss.
            string key = string.IsNullOrWhiteSpace(topic) ? "index" : topic.Trim();
            // An unknown topic doesn't throw. It returns a message that names the trimmed key and
            // is followed by the full index text, so the caller can retry with a listed topic. For
            // example, "nav" gives "Unknown template reference topic 'nav'. " followed by the
            // index.
            return References.TryGetValue(key, out string value)
                ? value
                : "Unknown template reference topic '" + key + "'. " + References["index"];
        }

        /// <summary>
        /// Same as asking for the startup bundle with no player type, which
        /// GetStartupReference(string) treats like the base player.
        /// </summary>
        public static string GetStartupReference()
        {
            return GetStartupReference(null);
        }

        /// <summary>
        /// Builds the default reference bundle for a player type. It starts with three fixed
        /// topics, adds the topic that GetTopicForPlayer picks for the player, and, for base,
        /// simulation or blank players, adds the decision-branch example. Each topic's text comes
        /// from GetReference. For example, null gives overview, layout-controls, persistence,
        /// bcf-base-player and decision-branch-example, while "MatchingPlayer" gives the first
        /// three plus question-players.
        /// </summary>
        public static string GetStartupReference(string playerType)
        {
            // These topics are included for every player type, and their order here sets the order
            // of sections in the returned text.
            List<string> topics = new List<string>
            {
                "overview",
                "layout-controls",
                "persistence"
            };
            // GetTopicForPlayer compares case-sensitively, while the check below ignores case. So
            // "simulationplayer" gets the bcf-base-player topic here but still gets the
            // decision-branch example.
            string playerTopic = GetTopicForPlayer(playerType);
            if (!string.IsNullOrWhiteSpace(playerTopic))
                topics.Add(playerTopic);
            // The decision-branch example is added only for the base player, the simulation player
            // or a blank type. The comparison ignores case but doesn't trim, so " BasePlayer "
            // with spaces doesn't match and gets no example.
            if (string.Equals(playerType, StoryboardTemplatePlayers.Base, StringComparison.OrdinalIgnoreCase) ||
                string.Equals(playerType, StoryboardTemplatePlayers.Simulation, StringComparison.OrdinalIgnoreCase) ||
                string.IsNullOrWhiteSpace(playerType))
            {
                topics.Add("decision-branch-example");
            }

            // Distinct keeps the first occurrence of each topic, ignoring case, so the order is
            // kept. The sections are joined with two Environment.NewLine sequences. On Windows
            // this places CRLF breaks between sections, while each section keeps its own "\n"
            // breaks.
            return string.Join(Environment.NewLine + Environment.NewLine, topics
                .Distinct(StringComparer.OrdinalIgnoreCase)
                .Select(GetReference));
        }

        /// <summary>
        /// Maps a player type to one reference topic. The result is never null or blank, since
        /// every path returns a literal topic key that exists in References.
        /// </summary>
        private static string GetTopicForPlayer(string playerType)
        {
            // A blank player type counts as the base player, which matches how DescriptionFor
            // treats it.
            if (string.IsNullOrWhiteSpace(playerType))
                return "bcf-base-player";
            string value = playerType.Trim();
            // Plain == is an ordinal comparison that respects case, after trimming. So
            // "MatchingPlayer" maps to question-players, but "matchingplayer" falls through to
            // bcf-base-player. All three question players share one topic.
            if (value == "MultipleChoicePlayer" ||
                value == "MultipleSelectPlayer" ||
                value == "MatchingPlayer")
                return "question-players";
            if (value == "CanvasPlayer")
                return "canvas-player";
            if (value == "MenuPlayer")
                return "menu-player";
            if (value == "SimulationPlayer")
                return "simulation-player";
            // Covers BasePlayer and any unrecognized name, so unknown player types get the general
            // BasePlayer notes.
            return "bcf-base-player";
        }
    }
}
