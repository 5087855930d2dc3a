/*
 * Converts a project's stored storyboard settings into XML layout strings that describe editor
 * forms, one per storyboard type. BeginConversion runs _beginConversion on a BackgroundWorker.
 * That method assigns the shared property fields, folds the general storyboard flags into a
 * CommonLayout, then walks the StoryboardTypes list and passes each type's settings to Convert.
 * Convert dispatches by collection name to a Create method, which assembles a Layout from seed
 * snippets returned by GetMarkUpForPropertyType, and reports the string through the completion
 * callback. Canvas settings go into project collections instead, and the builders read fields that
 * are assigned only inside _beginConversion.
 */
using Impression.Persistence;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.ComponentModel;
using System.Reflection;
using System.IO;
using System.Xml.Linq;
using System.Drawing;
using System.Text.RegularExpressions;

namespace ImpressionScribe
{
    /// <summary>
    /// One instance wraps one project's settings. Each BeginConversion call runs a full pass over
    /// them and writes fresh templates and Canvas collections back into that project. The pass
    /// reports through three delegate fields rather than through return values.
    /// </summary>
    public class TemplateLayoutConverter
    {
        /// <summary>
        /// Seed elements for the sequencer and selector controls. Each builder parses one of them
        /// afresh before use, so the attributes set on one layout's copy never reach another's.
        /// propertyName and caption start empty and are filled in after parsing.
        /// </summary>
        private const string MARKUP_SEQUENCER = "<Sequencer propertyName=\"\" caption=\"\"></Sequencer>";
        private const string MARKUP_TIME_SEQUENCER = "<TimeSequencer propertyName=\"\" caption=\"\"></TimeSequencer>";
        private const string MARKUP_AUDIO_SEQUENCER = "<AudioSequencer propertyName=\"\" caption=\"\"></AudioSequencer>";
        private const string MARKUP_VIDEO_SEQUENCER = "<VideoSequencer propertyName=\"\" caption=\"\"></VideoSequencer>";
        private const string MARKUP_SELECTOR = "<Selector propertyName=\"\" caption=\"\"></Selector>";

        /// <summary>
        /// Namespace-qualified names of embedded resources inside this assembly, in the form that
        /// GetTemplate passes to GetManifestResourceStream.
        /// </summary>
        private const string TEMPLATE_BASE = "ImpressionScribe.Templates.base.template";
        private const string TEMPLATE_MULTIPLE_CHOICE = "ImpressionScribe.Templates.multiple-choice.template";
        private const string TEMPLATE_MATCHING = "ImpressionScribe.Templates.matching.template";
        private const string TEMPLATE_CANVAS = "ImpressionScribe.Templates.canvas.template";
        private const string TEMPLATE_MENU = "ImpressionScribe.Templates.menu.template";
        private const string TEMPLATE_SIMULATION = "ImpressionScribe.Templates.simulation.template";

        /// <summary>
        /// Raw XML form of the project settings, kept alongside the parsed collection. It starts as
        /// an empty placeholder element, so the field holds an element even before a constructor
        /// replaces it.
        /// </summary>
        private XElement _propertiesXML = new XElement("empty");
        public readonly string Status = "";
        /// <summary>
        /// Parsed project settings that _beginConversion reads from and writes to. Both
        /// constructors set it, and the sub-collections below are pulled from it only when a
        /// conversion pass starts.
        /// </summary>
        private PersistedPropertiesCollection _projectProps;
        /// <summary>
        /// General storyboard flags, assigned in _beginConversion. ConvertGeneralProps fills it,
        /// and both multiple-choice builders read their remediation and narration switches from it.
        /// </summary>
        private PersistedPropertiesCollection _sbGeneralProps;
        /// <summary>
        /// Media options. SupportsDescription and SupportsSourceFiles in here decide the
        /// showDescription and showNotes attributes on graphic and asset fields across the builders
        /// and in AddChildItem.
        /// </summary>
        private PersistedPropertiesCollection _mediaProps;
        /// <summary>
        /// Target for canvas editor defaults and actions. It is fetched right after a new Canvas
        /// collection is stored, and CreateCanvas writes its settings here instead of putting them
        /// in the layout string it returns.
        /// </summary>
        private PersistedPropertiesCollection _canvasProps;

        /// <summary>
        /// These are plain delegate fields, not events. Assigning one with = replaces any handler
        /// already attached, and outside code can invoke them too. The two storyboard callbacks are
        /// invoked on the worker thread that runs _beginConversion, so a handler that touches UI
        /// has to marshal the call itself.
        /// </summary>
        public StoryboardLayoutConversionStartEventHandler StoryboardLayoutConversionStart;
        public StoryboardLayoutConversionCompleteEventHandler StoryboardLayoutConversionComplete;
        /// <summary>
        /// Invoked from RunWorkerCompleted once per BeginConversion, carrying the overall true or
        /// false outcome of the pass.
        /// </summary>
        public DatabaseConversionCompleteEventHandler DatabaseConversionComplete;

        /// <summary>
        /// Outcome reported for each storyboard in the completion callback. Unknown is pinned to
        /// -1, so the rest count up from zero: Failed 0, Unsupported 1, Partial 2, Success 3.
        /// Convert starts at Unknown and replaces it in every path that reports.
        /// </summary>
        public enum StoryboardConversionStatus
        {
            Unknown = -1,
            Failed,
            Unsupported,
            Partial,
            Success
        }

        // #path implies file path
        public TemplateLayoutConverter(string projectPropertiesPath)
        {
            // XElement.Load reads and parses the whole file at once, so a missing or malformed
            // file throws here, before any conversion can begin. The working collection is then
            // rebuilt from the element's own markup text.
            XElement projectSettings = XElement.Load(projectPropertiesPath);
            if (projectSettings != null)
            {
                _propertiesXML = projectSettings;
                _projectProps = PersistedPropertiesCollection.FromXml(projectSettings.ToString());
            }
        }

        /// <summary>
        /// Keeps the caller's collection as the working settings. It also serialises the collection
        /// and parses the text into a separate XML tree, so both forms are available, as with the
        /// file-based constructor.
        /// </summary>
        public TemplateLayoutConverter(PersistedPropertiesCollection projectProps)
        {
            _propertiesXML = XElement.Parse(projectProps.ToXmlString(true));
            _projectProps = projectProps;
        }

        /// <summary>
        /// Returns as soon as the work is queued, and the pass then runs on a thread-pool thread.
        /// Per-storyboard progress arrives through the storyboard callbacks while it runs, and the
        /// overall result comes through DatabaseConversionComplete afterwards.
        /// </summary>
        public void BeginConversion()
        {
            using (BackgroundWorker bw = new BackgroundWorker())
            {
                // Both handlers are attached before RunWorkerAsync, because that call starts the
                // work immediately.
                bw.DoWork += _beginConversion;
                bw.RunWorkerCompleted += OnConverterProcessingWorkerComplete;
                bw.RunWorkerAsync();
            }
        }

        private void OnConverterProcessingWorkerComplete(object sender, RunWorkerCompletedEventArgs e)
        {
            // The cast relies on _beginConversion catching every exception and storing a bool on
            // each path. If an exception ever escaped DoWork, reading Result would throw here
            // instead.
            if (DatabaseConversionComplete != null)
                DatabaseConversionComplete(this, new DatabaseConversionCompleteEventArgs((bool)e.Result));
        }

        /// <summary>
        /// The whole conversion pass, run on the worker thread. Order matters. First the shared
        /// fields are assigned, then the general properties are converted, then the summary and
        /// per-type layouts are built. Only after every type has been processed is sbTypeSpecific
        /// removed and FlashVideo stripped from the type list. Any exception jumps to the catch,
        /// skips whatever edits had not yet run, and reports false.
        /// </summary>
        private void _beginConversion(object sender, DoWorkEventArgs e)
        {
            try
            {
                // Each GetPPC call gets a fallback collection named "properties", so a project
                // that lacks one of these sections still yields an empty collection to read from.
                PersistedPropertiesCollection sbTypeSpecific = _projectProps.GetPPC("sbTypeSpecific", new PersistedPropertiesCollection("properties"));
                PersistedPropertiesCollection generalProps = _projectProps.GetPPC("General", new PersistedPropertiesCollection("properties"));
                _sbGeneralProps = _projectProps.GetPPC("sbGeneral", new PersistedPropertiesCollection("properties"));
                _mediaProps = _projectProps.GetPPC("Media", new PersistedPropertiesCollection("properties"));
                // New templates and Canvas collections are stored before _canvasProps is fetched,
                // so the fetch a few lines down returns the Canvas entry set here. CreateCanvas
                // therefore writes into this new section.
                _projectProps.SetPPC("templates", new PersistedPropertiesCollection("templates"), EncodingTypes.Plain);
                _projectProps.SetPPC("Canvas", new PersistedPropertiesCollection("Canvas"), EncodingTypes.Plain);
                // After this line every shared field is set. ConvertGeneralProps runs next and
                // needs _mediaProps when command fields include graphics. The per-type builders in
                // the loop read _sbGeneralProps, _mediaProps and _canvasProps.
                _canvasProps = _projectProps.GetPPC("Canvas", new PersistedPropertiesCollection("properties"));

                // convert general project props
                ConvertGeneralProps(generalProps, _sbGeneralProps);

                // get the storyboard types
                string[] storyboardTypes = generalProps.GetString("StoryboardTypes", "").Trim(';').Split(';');
                // StoryboardTypes is trimmed of outer semicolons and then split, e.g.
                // ";Menu;summary;" gives "Menu" and "summary". This Contains test is
                // case-sensitive, so only the exact entry "summary" gets the parameterless summary
                // layout here. That same entry also reaches the loop below, which sends a second
                // Summary result through Convert and the CreateSummary overload that takes a
                // collection.
                if (storyboardTypes.Contains(@"summary"))
                {
                    // The start callback is invoked before the layout is built, so a handler sees
                    // "Converting" first.
                    if (StoryboardLayoutConversionStart != null)
                        StoryboardLayoutConversionStart(this, new StoryboardLayoutConversionStartEventArgs("Summary", "Converting"));
                    // The parameterless CreateSummary reads no project settings and yields the
                    // same layout every time. Success is therefore reported without checking what
                    // came back.
                    string newTemplate = CreateSummary();
                    if (StoryboardLayoutConversionComplete != null)
                        StoryboardLayoutConversionComplete(this, new StoryboardLayoutConversionCompleteEventArgs("Summary", newTemplate, StoryboardConversionStatus.Success));
                }
                // get any custom storyboard types, their layout is described in the project properties
                foreach (string storyboardType in storyboardTypes)
                {
                    // Maps display names from the type list to keys in sbTypeSpecific. Matching
                    // ignores case through ToLower. Any name not listed is used verbatim as its
                    // own key, e.g. "Canvas" or "Menu".
                    string propsPath = "";
                    switch (storyboardType.ToLower())
                    {
                        case "multiple-choice text":
                            propsPath = "mcText";
                            break;
                        case "multiple-choice graphics":
                            propsPath = "mcGraphics";
                            break;
                        case "matching text to text":
                            propsPath = "matchText";
                            break;
                        // "matching text to graphics" maps to matchGraphics, which Convert
                        // lowercases to "matchgraphics" and routes to
                        // CreateMatchingTextToGraphics, not to the graphics-to-text builder.
                        case "matching text to graphics":
                            propsPath = "matchGraphics";
                            break;
                        case "matching graphics to text":
                            propsPath = "matchGraphicsToText";
                            break;
                        case "matching graphics to graphics":
                            propsPath = "matchGraphicsToGraphics";
                            break;
                        case "audio sequencer":
                            propsPath = "audioSequencer";
                            break;
                        case "time sequencer":
                            propsPath = "timeSequencer";
                            break;
                        case "command sequencer":
                            propsPath = "commandSequencer";
                            break;
                        // Unknown names pass through unchanged. Convert returns without reporting
                        // for any name it has no case for, so such an entry gets a start callback
                        // but no completion callback.
                        default:
                            propsPath = storyboardType;
                            break;
                    }
                    // Convert dispatches on ppc.Name, not on the key used here, so the name of the
                    // returned collection decides which builder runs.
                    PersistedPropertiesCollection ppc = sbTypeSpecific.GetPPC(propsPath, new PersistedPropertiesCollection(propsPath));
                    // A collection named "properties" is swapped for an empty one named after the
                    // key. Convert can then still dispatch by type, though none of the stored
                    // options come with it, so every Supports flag reads as its default.
                    if (ppc.Name == "properties")
                        // not found, the GetPPC returned a default collection
                        ppc = new PersistedPropertiesCollection(propsPath);
                    // The start callback carries the collection name, such as "mcText". The
                    // completion callback later carries the display name that Convert chooses.
                    if (StoryboardLayoutConversionStart != null)
                        StoryboardLayoutConversionStart(this, new StoryboardLayoutConversionStartEventArgs(ppc.Name, "Converting"));
                    Convert(ppc);
                }
                // Removed only after the loop, since every iteration reads from sbTypeSpecific.
                _projectProps.Remove("sbTypeSpecific");
                var sbTypes = generalProps.GetString("StoryboardTypes", "");
                // The unsplit list is read again and "flashvideo;" is deleted without regard to
                // case, because that type converts to an empty Unsupported layout. For example,
                // "Menu;FlashVideo;Title" becomes "Menu;Title". Only an occurrence followed by a
                // semicolon matches the pattern.
                sbTypes = Regex.Replace(sbTypes, "flashvideo;", "", RegexOptions.IgnoreCase);
                generalProps.SetString("StoryboardTypes", sbTypes, EncodingTypes.Plain);
                // Reached only when no step above threw. The completed handler forwards this flag
                // as the overall result.
                e.Result = true;
            }
            catch
            {
                // A failure in any single builder ends the whole pass here. Callbacks already
                // invoked for earlier storyboards stand, and sbTypeSpecific stays in place unless
                // the failure came after its removal.
                e.Result = false;

            }
        }

        /// <summary>
        /// Turns the project-wide storyboard flags into one shared layout, stored as CommonLayout
        /// in sbGeneralProps. Each true Supports flag appends one field in a fixed sequence: an
        /// optional command sequencer first, then objective ID, references, secondary text, user
        /// field, narration text, narration file, configuration, additional audio and alternate
        /// directions.
        /// </summary>
        private void ConvertGeneralProps(PersistedPropertiesCollection generalProps, PersistedPropertiesCollection sbGeneralProps)
        {
            // new support navigation
            bool supportsNavigation = sbGeneralProps.GetBoolean("SupportsAutoAdvance", false) ||
                                      sbGeneralProps.GetBoolean("SupportsBackButton", false) ||
                                      sbGeneralProps.GetBoolean("SupportsCompleteWhen", false);
            // The three old flags are read before SupportsBackButton is removed below. Reordering
            // these steps would lose the back-button contribution. For example, with only
            // SupportsBackButton true, supportsNavigation is true.
            sbGeneralProps.SetBoolean("supportsNavigation", supportsNavigation, EncodingTypes.Plain);
            // objective ID
            // references
            // secondary text
            // user 1
            // narration
            // narration file
            // configuration
            // additional audio file

            XElement commonLayout = new XElement("Layout");
            // This shared layout is tagged "other", while the per-type builders tag theirs
            // "question", "layout", "presentation" and similar.
            commonLayout.SetAttributeValue("category", "other");
            // support back button will be converted to commands. no need for it anymore..
            if (sbGeneralProps.GetBoolean("SupportsBackButton", false))
                sbGeneralProps.Remove("SupportsBackButton");

            // work with storyboard commands if any.
            if (generalProps.GetCEC("StoryboardCommands", null) != null)
            {
                // Presence is first tested with a null fallback, then the collection is fetched
                // again with an empty fallback for the builder. CreateStoryboardCommands returns a
                // whole Layout, and FirstNode is its Sequencer because that is the first thing the
                // builder adds. Only that element moves into commonLayout, so the wrapper and its
                // category are dropped.
                var commandSequencer = CreateStoryboardCommands(generalProps.GetCEC("StoryboardCommands", new ChildElementCollection("children")));
                if (!String.IsNullOrEmpty(commandSequencer))
                {
                    var xCommandSequencer = XElement.Parse(commandSequencer);
                    commonLayout.Add(xCommandSequencer.FirstNode);
                }
            }

            if (sbGeneralProps.GetBoolean("SupportsObjectiveID", false))
            {
                // Type 2 is the short single-line text field. Among the common fields, only
                // Objective ID gets an explicit width attribute.
                var xObjectiveID = XElement.Parse(GetMarkUpForPropertyType(2));
                xObjectiveID.SetAttributeValue("propertyName", "ObjectiveID");
                xObjectiveID.SetAttributeValue("caption", "Objective ID:");
                xObjectiveID.SetAttributeValue("width", "180");
                commonLayout.Add(xObjectiveID);
            }
            if (sbGeneralProps.GetBoolean("SupportsReferences", false))
            {
                var xReferences = XElement.Parse(GetMarkUpForPropertyType(2));
                xReferences.SetAttributeValue("propertyName", "References");
                xReferences.SetAttributeValue("caption", "References:");
                commonLayout.Add(xReferences);
            }
            if (sbGeneralProps.GetBoolean("SupportsSecondaryText", false))
            {
                // Type 3 is the multiline, spellchecked text field, used here for longer prose
                // such as secondary text and narration text.
                var xSecondaryTxt = XElement.Parse(GetMarkUpForPropertyType(3));
                xSecondaryTxt.SetAttributeValue("propertyName", "SecondaryText");
                xSecondaryTxt.SetAttributeValue("caption", "Secondary text:");
                commonLayout.Add(xSecondaryTxt);
            }
            if (sbGeneralProps.GetBoolean("SupportsUser1", false))
            {
                var xUser1 = XElement.Parse(GetMarkUpForPropertyType(2));
                xUser1.SetAttributeValue("propertyName", "User1");
                // The caption comes from User1Caption when the project defines one, so the project
                // can rename this field. Otherwise it reads "User 1:".
                xUser1.SetAttributeValue("caption", sbGeneralProps.GetString("User1Caption", "User 1:"));
                commonLayout.Add(xUser1);
            }
            if (sbGeneralProps.GetBoolean("SupportsNarrationText", false))
            {
                var xNarrationText = XElement.Parse(GetMarkUpForPropertyType(3));
                xNarrationText.SetAttributeValue("propertyName", "NarrationText");
                xNarrationText.SetAttributeValue("caption", "Narration text:");
                commonLayout.Add(xNarrationText);
            }
            if (sbGeneralProps.GetBoolean("SupportsNarrationFile", false))
            {
                // Type 9 yields an Audio picker. The additional audio file further down uses the
                // same type.
                var xNarration = XElement.Parse(GetMarkUpForPropertyType(9));
                xNarration.SetAttributeValue("propertyName", "NarrationFile");
                xNarration.SetAttributeValue("caption", "Narration file:");
                commonLayout.Add(xNarration);
            }
            if (sbGeneralProps.GetBoolean("SupportsConfiguration", false))
            {
                XElement xConfiguration;
                // Configurations is trimmed of outer semicolons and split, so "Low;High;" gives
                // two choices. An empty string gives a single empty choice.
                var configurations = sbGeneralProps.GetString("Configurations", "").Trim(';').Split(';');
                // The type string is lowercased, so "SingleSelect" and "singleselect" both match
                // the cases below.
                string configurationType = sbGeneralProps.GetString("ConfigurationType","").ToLower();
                switch (configurationType)
                {
                    // singleselect uses the plain List (type 5), while multiselect uses the List
                    // with multiselect set (type 6). Each configuration becomes a listItem child,
                    // in stored order.
                    case "singleselect":
                        xConfiguration = XElement.Parse(GetMarkUpForPropertyType(5));
                        for(int i = 0; i < configurations.Length; i++)
                            xConfiguration.Add(new XElement("listItem", configurations[i]));
                        break;
                    case "multiselect":
                        xConfiguration = XElement.Parse(GetMarkUpForPropertyType(6));
                        for (int i = 0; i < configurations.Length; i++)
                            xConfiguration.Add(new XElement("listItem", configurations[i]));
                        break;
                    // Any other type, including a missing one, falls back to a free-text field and
                    // ignores the configuration values.
                    default:
                        xConfiguration = XElement.Parse(GetMarkUpForPropertyType(2));
                        break;
                }
                // Name and caption are applied after the switch, so all three branches share them.
                xConfiguration.SetAttributeValue("propertyName", "Configuration");
                xConfiguration.SetAttributeValue("caption", "Configuration:");
                commonLayout.Add(xConfiguration);
            }
            if (sbGeneralProps.GetBoolean("SupportsAdditionalAudioFile", false))
            {
                var xNarration2 = XElement.Parse(GetMarkUpForPropertyType(9));
                xNarration2.SetAttributeValue("propertyName", "additionalAudioFile");
                xNarration2.SetAttributeValue("caption", "Additional audio file:");
                commonLayout.Add(xNarration2);
            }
            if (sbGeneralProps.GetBoolean("SupportsAlternateDirections", false))
            {
                var xAltDirections = XElement.Parse(GetMarkUpForPropertyType(2));
                xAltDirections.SetAttributeValue("propertyName", "AlternateDirections");
                xAltDirections.SetAttributeValue("caption", "Alternate directions");
                commonLayout.Add(xAltDirections);
            }
            // The layout is stored as XML text. This stored value is the method's only output,
            // since it returns nothing.
            sbGeneralProps.SetString("CommonLayout", commonLayout.ToString(), EncodingTypes.Plain);
        }

        /// <summary>
        /// Dispatches one type-specific collection to its builder by the lowercased collection
        /// name, then reports the result. Sequencer and command types with no Commands children
        /// return early, and so do unknown names; none of these invokes the completion callback.
        /// Several names share a builder: matchtext and matchtexttotext, matchgraphics and
        /// matchtexttographics, and rtftext and richtext.
        /// </summary>
        private void Convert(PersistedPropertiesCollection ppc)
        {
            // Starts at Unknown. Only the flashvideo case presets it, to Unsupported, and the
            // checks after the switch keep that preset.
            StoryboardConversionStatus ssStatus = StoryboardConversionStatus.Unknown;
            string convertedLayout = string.Empty;
            string storyboardName = string.Empty;

            switch (ppc.Name.ToLower())
            {
                case "commandsequencer":
                    // With zero Commands children no layout is built and nothing is reported. The
                    // same guard repeats for each sequencer type and for command.
                    if (ppc.GetCEC("Commands", new ChildElementCollection("children")).Length == 0)
                        return;
                    convertedLayout = CreateCommandSequencer(ppc);
                    storyboardName = "Command Sequencer";
                    break;
                case "audiosequencer":
                     if (ppc.GetCEC("Commands", new ChildElementCollection("children")).Length == 0)
                        return;
                    convertedLayout = CreateAudioSequencer(ppc);
                    storyboardName = "Audio Sequencer";
                    break;
                case "videosequencer":
                    if (ppc.GetCEC("Commands", new ChildElementCollection("children")).Length == 0)
                        return;
                    convertedLayout = CreateVideoSequencer(ppc);
                    storyboardName = "Video Sequencer";
                    break;
                case "timesequencer":
                    if (ppc.GetCEC("Commands", new ChildElementCollection("children")).Length == 0)
                        return;
                    convertedLayout = CreateTimeSequencer(ppc);
                    storyboardName = "Time Sequencer";
                    break;
                case "command":
                    if (ppc.GetCEC("Commands", new ChildElementCollection("children")).Length == 0)
                        return;
                    convertedLayout = CreateCommmand(ppc);
                    storyboardName = "Command";
                    break;
                // CreateCanvas also writes editor defaults and actions into _canvasProps. The
                // layout it returns holds only an instruction line.
                case "canvas":
                    convertedLayout = CreateCanvas(ppc);
                    storyboardName = "Canvas";
                    break;
                case "flashobject":
                    convertedLayout = CreateFlashObject(ppc);
                    storyboardName = "FlashObject";
                    break;
                // Unsupported with an empty layout. The preset survives the empty-layout check
                // below instead of becoming Failed, and _beginConversion later strips this type
                // from StoryboardTypes.
                case "flashvideo":
                    ssStatus = StoryboardConversionStatus.Unsupported;
                    convertedLayout = "";
                    storyboardName = "Flash Video";
                    break;
                case "mctext":
                    convertedLayout = CreateMCText(ppc);
                    storyboardName = "Multiple-Choice Text";
                    break;
                case "mcgraphics":
                    convertedLayout = CreateMCGraphics(ppc);
                    storyboardName = "Multiple-Choice Graphics";
                    break;
                case "matchtext":
                case "matchtexttotext":
                    convertedLayout = CreateMatchingTextToText(ppc);
                    storyboardName = "Matching Text to Text";
                    break;
                case "matchgraphicstographics":
                    convertedLayout = CreateMatchingGraphicsToGraphics(ppc);
                    storyboardName = "Matching Graphics to Graphics";
                    break;
                case "matchgraphics":
                case "matchtexttographics":
                    convertedLayout = CreateMatchingTextToGraphics(ppc);
                    storyboardName = "Matching Text to Graphics";
                    break;
                case "matchgraphicstotext":
                    convertedLayout = CreateMatchingGraphicsToText(ppc);
                    storyboardName = "Matching Graphics to Text";
                    break;
                case "menu":
                    convertedLayout = CreateMenu(ppc);
                    storyboardName = "Menu";
                    break;
                case "title":
                    convertedLayout = CreateTitle(ppc);
                    storyboardName = "Title";
                    break;
                case "summary":
                    convertedLayout = CreateSummary(ppc);
                    storyboardName = "Summary";
                    break;
                case "placeholder":
                    convertedLayout = CreatePlaceholder(ppc);
                    storyboardName = "Placeholder";
                    break;
                case "rtftext":
                case "richtext":
                    convertedLayout = CreateRichText(ppc);
                    storyboardName = "RichText";
                    break;
                case "simulation":
                    convertedLayout = CreateSimulation(ppc);
                    storyboardName = "Simulation";
                    break;
                default:
                    return;
            }
            // Status rule: an Unsupported preset is kept either way. Otherwise an empty or null
            // layout string is Failed and any other string is Success. For example, canvas
            // returning its instruction layout gives Success, and flashvideo gives Unsupported.
            if (String.IsNullOrEmpty(convertedLayout))
            {
                ssStatus = (ssStatus == StoryboardConversionStatus.Unsupported) ? StoryboardConversionStatus.Unsupported : StoryboardConversionStatus.Failed;
            }
            else
            {
                ssStatus = (ssStatus == StoryboardConversionStatus.Unsupported) ? StoryboardConversionStatus.Unsupported : StoryboardConversionStatus.Success;
            }

            // The name passed here is the display name, such as "Multiple-Choice Text", whereas
            // the start callback in _beginConversion used the collection name, such as "mcText".
            if (StoryboardLayoutConversionComplete != null)
                StoryboardLayoutConversionComplete(this, new StoryboardLayoutConversionCompleteEventArgs(storyboardName, convertedLayout, ssStatus));
        }

        /// <summary>
        /// Builds a Layout holding one Sequencer of Command elements from the project-wide
        /// StoryboardCommands children. Only children whose ElementType is "commanddefinition", in
        /// any casing, become SequencerItem entries; all others are skipped. Each item takes
        /// CommandName and Description, with placeholder text as fallback. Its nested fields become
        /// child controls through AddChildItem. The caller keeps only the Sequencer element.
        /// </summary>
        private string CreateStoryboardCommands(ChildElementCollection cec)
        {
            XElement newLayout = new XElement("Layout");
            newLayout.SetAttributeValue("category", "layout");
            XElement sequencer = XElement.Parse(MARKUP_SEQUENCER);
            sequencer.SetAttributeValue("propertyName", "commands");
            sequencer.SetAttributeValue("caption", "Commands:");
            sequencer.SetAttributeValue("elementType", "Command");
            newLayout.Add(sequencer);
            foreach (ChildElement child in cec)
            {
                if (child.ElementType.ToLower() == "commanddefinition")
                {
                    XElement seqItem = new XElement("SequencerItem");
                    seqItem.Add(
                        new XAttribute("propertyName", child.GetString("CommandName", "empty property")),
                        new XAttribute("description", child.GetString("Description", "empty description")));
                    sequencer.Add(seqItem);
                    // Nested fields are read under the key "fields". The sequencer builders below
                    // read their top-level fields under "Fields".
                    ChildElementCollection fields = child.GetCEC("fields", new ChildElementCollection("children"));
                    AddChildItem(seqItem, fields);
                }
            }
            return newLayout.ToString();
        }

        /// <summary>
        /// Builds items the same way as CreateStoryboardCommands, but first adds the type's own
        /// top-level Fields, so they appear above the command list, and tags the layout
        /// "interaction". Convert calls this only when Commands has at least one child. The
        /// sequencer can still end up without items if none of those children is a command
        /// definition.
        /// </summary>
        private string CreateCommandSequencer(PersistedPropertiesCollection ppc)
        {
            XElement newLayout = new XElement("Layout");
            newLayout.SetAttributeValue("category", "interaction");
            ChildElementCollection cec = ppc.GetCEC("Fields", new ChildElementCollection("children"));
            // AddChildItem runs before the sequencer is added. Swapping these steps would move the
            // fields below the command list in the form.
            AddChildItem(newLayout, cec);
            XElement sequencer = XElement.Parse(MARKUP_SEQUENCER);
            sequencer.SetAttributeValue("propertyName", "commands");
            sequencer.SetAttributeValue("caption", "Commands:");
            sequencer.SetAttributeValue("elementType", "Command");
            newLayout.Add(sequencer);
            foreach (ChildElement child in ppc.GetCEC("Commands", new ChildElementCollection("children")))
            {
                if (child.ElementType.ToLower() == "commanddefinition")
                {
                    XElement seqItem = new XElement("SequencerItem");
                    seqItem.Add(
                        new XAttribute("propertyName", child.GetString("CommandName", "empty property")),
                        new XAttribute("description", child.GetString("Description", "empty description")));
                    sequencer.Add(seqItem);
                    ChildElementCollection fields = child.GetCEC("fields", new ChildElementCollection("children"));
                    AddChildItem(seqItem, fields);
                }
            }
            return newLayout.ToString();
        }

        /// <summary>
        /// Differs from the command sequencer only in the TimeSequencer seed, the TimeSequencerItem
        /// element name and the "presentation" category. Field handling, filtering and fallback
        /// texts are the same.
        /// </summary>
        private string CreateTimeSequencer(PersistedPropertiesCollection ppc)
        {
            XElement newLayout = new XElement("Layout");
            newLayout.SetAttributeValue("category", "presentation");
            ChildElementCollection cec = ppc.GetCEC("Fields", new ChildElementCollection("children"));
            AddChildItem(newLayout, cec);
            XElement sequencer = XElement.Parse(MARKUP_TIME_SEQUENCER);
            sequencer.SetAttributeValue("propertyName", "commands");
            sequencer.SetAttributeValue("caption", "Commands:");
            sequencer.SetAttributeValue("elementType", "Command");
            newLayout.Add(sequencer);
            foreach (ChildElement child in ppc.GetCEC("Commands", new ChildElementCollection("children")))
            {
                if (child.ElementType.ToLower() == "commanddefinition")
                {
                    XElement seqItem = new XElement("TimeSequencerItem");
                    seqItem.Add(
                        new XAttribute("propertyName", child.GetString("CommandName", "empty property")),
                        new XAttribute("description", child.GetString("Description", "empty description")));
                    sequencer.Add(seqItem);
                    ChildElementCollection fields = child.GetCEC("fields", new ChildElementCollection("children"));
                    AddChildItem(seqItem, fields);
                }
            }
            return newLayout.ToString();
        }

        /// <summary>
        /// Audio variant of the same pattern: an AudioSequencer container with AudioSequencerItem
        /// entries under the "presentation" category, with the type's Fields placed above it.
        /// </summary>
        private string CreateAudioSequencer(PersistedPropertiesCollection ppc)
        {
            XElement newLayout = new XElement("Layout");
            newLayout.SetAttributeValue("category", "presentation");
            ChildElementCollection cec = ppc.GetCEC("Fields", new ChildElementCollection("children"));
            AddChildItem(newLayout, cec);
            XElement sequencer = XElement.Parse(MARKUP_AUDIO_SEQUENCER);
            sequencer.SetAttributeValue("propertyName", "commands");
            sequencer.SetAttributeValue("caption", "Commands:");
            sequencer.SetAttributeValue("elementType", "Command");
            newLayout.Add(sequencer);
            foreach (ChildElement child in ppc.GetCEC("Commands", new ChildElementCollection("children")))
            {
                if (child.ElementType.ToLower() == "commanddefinition")
                {
                    XElement seqItem = new XElement("AudioSequencerItem");
                    seqItem.Add(
                        new XAttribute("propertyName", child.GetString("CommandName", "empty property")),
                        new XAttribute("description", child.GetString("Description", "empty description")));
                    sequencer.Add(seqItem);
                    ChildElementCollection fields = child.GetCEC("fields", new ChildElementCollection("children"));
                    AddChildItem(seqItem, fields);
                }
            }
            return newLayout.ToString();
        }

        /// <summary>
        /// Video variant: a VideoSequencer container with VideoSequencerItem entries. No display
        /// name in _beginConversion maps here, so this runs only when the type list names
        /// "videoSequencer", in any casing, directly.
        /// </summary>
        private string CreateVideoSequencer(PersistedPropertiesCollection ppc)
        {
            XElement newLayout = new XElement("Layout");
            newLayout.SetAttributeValue("category", "presentation");
            ChildElementCollection cec = ppc.GetCEC("Fields", new ChildElementCollection("children"));
            AddChildItem(newLayout, cec);
            XElement sequencer = XElement.Parse(MARKUP_VIDEO_SEQUENCER);
            sequencer.SetAttributeValue("propertyName", "commands");
            sequencer.SetAttributeValue("caption", "Commands:");
            sequencer.SetAttributeValue("elementType", "Command");
            newLayout.Add(sequencer);
            foreach (ChildElement child in ppc.GetCEC("Commands", new ChildElementCollection("children")))
            {
                if (child.ElementType.ToLower() == "commanddefinition")
                {
                    XElement seqItem = new XElement("VideoSequencerItem");
                    seqItem.Add(
                        new XAttribute("propertyName", child.GetString("CommandName", "empty property")),
                        new XAttribute("description", child.GetString("Description", "empty description")));
                    sequencer.Add(seqItem);
                    ChildElementCollection fields = child.GetCEC("fields", new ChildElementCollection("children"));
                    AddChildItem(seqItem, fields);
                }
            }
            return newLayout.ToString();
        }

        /// <summary>
        /// Builds a Selector rather than a sequencer, with one SelectorItem per command definition
        /// under the property commandType. Each item carries its own nested fields. The fallback
        /// name for an item without CommandName is "FieldProp" here, where the sequencer builders
        /// use "empty property".
        /// </summary>
        private string CreateCommmand(PersistedPropertiesCollection ppc)
        {
            XElement newLayout = new XElement("Layout");
            newLayout.SetAttributeValue("category", "other");

            XElement selector = XElement.Parse(MARKUP_SELECTOR);
            selector.SetAttributeValue("propertyName", "commandType");
            selector.SetAttributeValue("caption", "Commands:");
            newLayout.Add(selector);
            foreach (ChildElement child in ppc.GetCEC("Commands", new ChildElementCollection("children")))
            {
                if (child.ElementType.ToLower() == "commanddefinition")
                {
                    XElement selItem = new XElement("SelectorItem");
                    selItem.Add(
                        new XAttribute("propertyName", child.GetString("CommandName", "FieldProp")),
                        new XAttribute("description", child.GetString("Description", "empty description")));
                    selector.Add(selItem);
                    ChildElementCollection fields = child.GetCEC("fields", new ChildElementCollection("children"));
                    AddChildItem(selItem, fields);
                }
            }
            return newLayout.ToString();
        }

        /// <summary>
        /// Returns a layout holding only an instruction line. The actual canvas settings are
        /// written into _canvasProps: editor size, colours, stroke widths, background fill, default
        /// font, and one action collection per supported action. Flag defaults differ.
        /// AutosizeBackground, SupportsPopupText and SupportsJump default to true and the other
        /// Supports flags to false, so a type with no stored options still gets Popup Text and Jump
        /// actions.
        /// </summary>
        private string CreateCanvas(PersistedPropertiesCollection ppc)
        {
            XElement newLayout = new XElement("Layout");
            newLayout.SetAttributeValue("category", "other");
            // Type 25 is the Instructions element. Its text content is the message, not a caption
            // attribute.
            XElement instructions = XElement.Parse(GetMarkUpForPropertyType(25));
            instructions.Value = "Open Canvas to modify";
            newLayout.Add(instructions);

            //support command
            PersistedPropertiesCollection ppcActions = _canvasProps.GetPPC("Actions", null);
            // The null fallback makes a missing Actions entry detectable. The new collection is
            // stored and then fetched back through GetPPC, so the action collections below go into
            // whatever that lookup returns.
            if (ppcActions == null)
            {
                _canvasProps.SetPPC("Actions", new PersistedPropertiesCollection("Actions"), EncodingTypes.Plain);
                ppcActions = _canvasProps.GetPPC("Actions", new PersistedPropertiesCollection("Actions"));
            }

            // Read into locals first so each flag and value is looked up once. The values are used
            // after the editor defaults are written.
            bool autoSizeBackgrounds = ppc.GetBoolean("AutosizeBackground", true);
            bool supportsCommands = ppc.GetBoolean("SupportsCommand", false);
            bool supportsDisplayRange = ppc.GetBoolean("SupportsDisplayRange", false);
            bool supportsHyperlink = ppc.GetBoolean("SupportsHyperLink", false);
            bool supportPlaySound = ppc.GetBoolean("SupportsPlaySound", false);
            bool supportPopupGraphic = ppc.GetBoolean("SupportsPopupGraphic", false);
            bool supportPopupText = ppc.GetBoolean("SupportsPopupText", true);
            bool supportJump = ppc.GetBoolean("SupportsJump", true);
            // The font falls back to Arial 14. The three colours fall back to null, which the
            // writes below treat as "leave unset".
            FontData defaultFont = ppc.GetFont("DefaultFont", new FontData("Arial", 14));
            ColorData defaultShapeColor = ppc.GetColor("DefaultShapeColor", null);
            ColorData defaultTextColor = ppc.GetColor("DefaultTextColor", null);
            ColorData editorBackgroundColor = ppc.GetColor("EditorBackgroundColor", null);
            // Missing sizes come back as -1. Width and height are written regardless, so a canvas
            // without EditorWidth stores -1 as CanvasWidth.
            int defaultLineStrokeSize = ppc.GetInt("DefaultWidth", -1);
            int editorWidth = ppc.GetInt("EditorWidth", -1);
            int editorHeight = ppc.GetInt("EditorHeight", -1);

            _canvasProps.SetInt("CanvasWidth", editorWidth, EncodingTypes.Plain);
            _canvasProps.SetInt("CanvasHeight", editorHeight, EncodingTypes.Plain);
            if (editorBackgroundColor != null)
                _canvasProps.SetColor("CanvasBackgroundColor", editorBackgroundColor, EncodingTypes.Plain);
            // The single DefaultShapeColor feeds both ShapeStrokeColor and LineColor.
            if (defaultShapeColor != null)
                _canvasProps.SetColor("ShapeStrokeColor", defaultShapeColor, EncodingTypes.Plain);
            if (defaultShapeColor != null)
                _canvasProps.SetColor("LineColor", defaultShapeColor, EncodingTypes.Plain);
            if (defaultTextColor != null)
                _canvasProps.SetColor("TextColor", defaultTextColor, EncodingTypes.Plain);
            // DefaultWidth drives both stroke widths. A negative value, including the -1 for a
            // missing key, selects the ImpressionCanvas default for shape and for line separately.
            // Zero or more is used as given, e.g. 3 gives ShapeStrokeWidth 3 and LineWidth 3.
            _canvasProps.SetInt("ShapeStrokeWidth", defaultLineStrokeSize >= 0 ? defaultLineStrokeSize : ImpressionCanvas.CanvasDefaults.ShapeStroke, EncodingTypes.Plain);
            _canvasProps.SetInt("LineWidth", defaultLineStrokeSize >= 0 ? defaultLineStrokeSize : ImpressionCanvas.CanvasDefaults.LineStroke, EncodingTypes.Plain);
            _canvasProps.SetBoolean("BackgroundGraphicAutoFill", autoSizeBackgrounds, EncodingTypes.Plain);
            _canvasProps.SetFont("DefaultFont", defaultFont, EncodingTypes.Plain);

            // Each enabled action gets its own collection, holding CanvasElements 127 and a layout
            // string made of an Action element that wraps one field. The collection's own name is
            // a readable label, while its key under Actions is a compact form, e.g. "Display
            // Range" stored as DisplayRange.
            if (supportsCommands)
            {
                PersistedPropertiesCollection commandAction = new PersistedPropertiesCollection("Command");

                commandAction.SetInt("CanvasElements", 127, EncodingTypes.Plain);
                XElement actions = new XElement("Action");
                // The command action uses the multiline spellchecked text field (type 3).
                XElement commands = XElement.Parse(GetMarkUpForPropertyType(3));
                commands.SetAttributeValue("propertyName", "Command");
                commands.SetAttributeValue("caption", "Command");
                actions.Add(commands);

                commandAction.SetString("layout", actions.ToString(), EncodingTypes.Plain);
                ppcActions.SetPPC("Command", commandAction, EncodingTypes.Plain);
            }

            if (supportsDisplayRange)
            {
                PersistedPropertiesCollection displayRangeAction = new PersistedPropertiesCollection("Display Range");

                displayRangeAction.SetInt("CanvasElements", 127, EncodingTypes.Plain);
                XElement actions = new XElement("Action");
                // Type 22 is the StoryboardRange picker, so a display range is chosen as a span of
                // storyboards.
                XElement displayRange = XElement.Parse(GetMarkUpForPropertyType(22));
                displayRange.SetAttributeValue("propertyName", "Range");
                displayRange.SetAttributeValue("caption", "Display Range");
                actions.Add(displayRange);

                displayRangeAction.SetString("layout", actions.ToString(), EncodingTypes.Plain);
                ppcActions.SetPPC("DisplayRange", displayRangeAction, EncodingTypes.Plain);
            }

            if (supportsHyperlink)
            {
                PersistedPropertiesCollection hyperLink = new PersistedPropertiesCollection("HyperLink");

                hyperLink.SetInt("CanvasElements", 127, EncodingTypes.Plain);
                XElement actions = new XElement("Action");
                // A hyperlink is entered as plain short text (type 2).
                XElement hyperLinks = XElement.Parse(GetMarkUpForPropertyType(2));
                hyperLinks.SetAttributeValue("propertyName", "HyperLink");
                hyperLinks.SetAttributeValue("caption", "HyperLink");
                actions.Add(hyperLinks);

                hyperLink.SetString("layout", actions.ToString(), EncodingTypes.Plain);
                ppcActions.SetPPC("HyperLink", hyperLink, EncodingTypes.Plain);
            }

            if (supportPlaySound)
            {
                PersistedPropertiesCollection playSound = new PersistedPropertiesCollection("Play Sound");

                playSound.SetInt("CanvasElements", 127, EncodingTypes.Plain);
                XElement actions = new XElement("Action");
                // Type 9 gives the Audio picker for the sound to play.
                XElement playSounds = XElement.Parse(GetMarkUpForPropertyType(9));
                playSounds.SetAttributeValue("propertyName", "Sound");
                playSounds.SetAttributeValue("caption", "Play Sound");
                actions.Add(playSounds);

                playSound.SetString("layout", actions.ToString(), EncodingTypes.Plain);
                ppcActions.SetPPC("PlaySound", playSound, EncodingTypes.Plain);
            }

            if (supportPopupGraphic)
            {
                PersistedPropertiesCollection popupGraphic = new PersistedPropertiesCollection("Popup Graphic");

                popupGraphic.SetInt("CanvasElements", 127, EncodingTypes.Plain);
                XElement actions = new XElement("Action");
                // Type 7 gives the Graphic picker for the popup image.
                XElement popupGraphics = XElement.Parse(GetMarkUpForPropertyType(7));
                popupGraphics.SetAttributeValue("propertyName", "PopupGraphic");
                popupGraphics.SetAttributeValue("caption", "Popup Graphic");
                actions.Add(popupGraphics);

                popupGraphic.SetString("layout", actions.ToString(), EncodingTypes.Plain);
                ppcActions.SetPPC("PopupGraphic", popupGraphic, EncodingTypes.Plain);
            }

            if (supportPopupText)
            {
                PersistedPropertiesCollection popupText = new PersistedPropertiesCollection("Popup Text");

                popupText.SetInt("CanvasElements", 127, EncodingTypes.Plain);
                XElement actions = new XElement("Action");
                // Popup text uses the multiline spellchecked field, the same as the command
                // action.
                XElement popupTexts = XElement.Parse(GetMarkUpForPropertyType(3));
                popupTexts.SetAttributeValue("propertyName", "Popuptext");
                popupTexts.SetAttributeValue("caption", "Popup Text");
                actions.Add(popupTexts);

                popupText.SetString("layout", actions.ToString(), EncodingTypes.Plain);
                ppcActions.SetPPC("PopupText", popupText, EncodingTypes.Plain);
            }

            if (supportJump)
            {
                // This collection is named "Destination" and stored under "Jump". Its field is a
                // StoryboardLocation picker (type 21).
                PersistedPropertiesCollection jump = new PersistedPropertiesCollection("Destination");

                jump.SetInt("CanvasElements", 127, EncodingTypes.Plain);
                XElement actions = new XElement("Action");
                XElement jumps = XElement.Parse(GetMarkUpForPropertyType(21));
                jumps.SetAttributeValue("propertyName", "Destination");
                jumps.SetAttributeValue("caption", "Jump to storyboard");
                actions.Add(jumps);

                jump.SetString("layout", actions.ToString(), EncodingTypes.Plain);
                ppcActions.SetPPC("Jump", jump, EncodingTypes.Plain);
            }
            // Only the instruction layout is returned. Convert reports it as Success because it is
            // not empty.
            return newLayout.ToString();
        }

        /// <summary>
        /// Builds the text multiple-choice form: the question, then the answer and three
        /// distractors, separated by spacers. After the answer and after each distractor, a
        /// remediation text field and then a narration audio field follow when the project-wide
        /// flags allow them. Property names follow a fixed pattern: RemedMessageCorrect,
        /// RemedMessageIncorrect1 to 3, RemedNarrationCorrect and RemedNarrationIncorrect1 to 3.
        /// </summary>
        private string CreateMCText(PersistedPropertiesCollection ppc)
        {
            XElement newLayout = new XElement("Layout");
            newLayout.SetAttributeValue("category", "question");
            // These flags come from _sbGeneralProps, not from ppc, so they apply alike to both
            // multiple-choice types.
            bool hasRemediation = _sbGeneralProps.GetBoolean("SupportsRemedPerResponseMessages", false);
            bool hasNarration = _sbGeneralProps.GetBoolean("SupportsRemedMessageNarration", false);

            XElement question = XElement.Parse(GetMarkUpForPropertyType(3));
            question.SetAttributeValue("propertyName", "question");
            question.SetAttributeValue("caption", "Question");
            newLayout.Add(question);
            // Type 23 inserts a bare Spacer. One spacer sits between each pair of answer blocks.
            newLayout.Add(XElement.Parse(GetMarkUpForPropertyType(23)));

            XElement answer = XElement.Parse(GetMarkUpForPropertyType(3));
            answer.SetAttributeValue("propertyName", "answer");
            answer.SetAttributeValue("caption", "Answer");
            newLayout.Add(answer);
            if (hasRemediation)
            {
                XElement feedback = XElement.Parse(GetMarkUpForPropertyType(3));
                feedback.SetAttributeValue("propertyName", "RemedMessageCorrect");
                feedback.SetAttributeValue("caption", "Answer Feedback");
                newLayout.Add(feedback);
            }
            if (hasNarration)
            {
                XElement narration = XElement.Parse(GetMarkUpForPropertyType(9));
                narration.SetAttributeValue("propertyName", "RemedNarrationCorrect");
                narration.SetAttributeValue("caption", "Answer Narration");
                newLayout.Add(narration);
            }
            newLayout.Add(XElement.Parse(GetMarkUpForPropertyType(23)));

            XElement distractor1 = XElement.Parse(GetMarkUpForPropertyType(3));
            distractor1.SetAttributeValue("propertyName", "Distractor1");
            distractor1.SetAttributeValue("caption", "Distractor 1");
            newLayout.Add(distractor1);
            if (hasRemediation)
            {
                XElement feedback = XElement.Parse(GetMarkUpForPropertyType(3));
                feedback.SetAttributeValue("propertyName", "RemedMessageIncorrect1");
                feedback.SetAttributeValue("caption", "Distractor 1 Remediation");
                newLayout.Add(feedback);
            }
            if (hasNarration)
            {
                XElement narration = XElement.Parse(GetMarkUpForPropertyType(9));
                narration.SetAttributeValue("propertyName", "RemedNarrationIncorrect1");
                narration.SetAttributeValue("caption", "Distractor 1 Narration");
                newLayout.Add(narration);
            }
            newLayout.Add(XElement.Parse(GetMarkUpForPropertyType(23)));

            XElement distractor2 = XElement.Parse(GetMarkUpForPropertyType(3));
            distractor2.SetAttributeValue("propertyName", "Distractor2");
            distractor2.SetAttributeValue("caption", "Distractor 2");
            newLayout.Add(distractor2);
            if (hasRemediation)
            {
                XElement feedback = XElement.Parse(GetMarkUpForPropertyType(3));
                feedback.SetAttributeValue("propertyName", "RemedMessageIncorrect2");
                feedback.SetAttributeValue("caption", "Distractor 2 Remediation");
                newLayout.Add(feedback);
            }
            if (hasNarration)
            {
                XElement narration = XElement.Parse(GetMarkUpForPropertyType(9));
                narration.SetAttributeValue("propertyName", "RemedNarrationIncorrect2");
                narration.SetAttributeValue("caption", "Distractor 2 Narration");
                newLayout.Add(narration);
            }
            newLayout.Add(XElement.Parse(GetMarkUpForPropertyType(23)));

            XElement distractor3 = XElement.Parse(GetMarkUpForPropertyType(3));
            distractor3.SetAttributeValue("propertyName", "Distractor3");
            distractor3.SetAttributeValue("caption", "Distractor 3");
            newLayout.Add(distractor3);
            if (hasRemediation)
            {
                XElement feedback = XElement.Parse(GetMarkUpForPropertyType(3));
                feedback.SetAttributeValue("propertyName", "RemedMessageIncorrect3");
                feedback.SetAttributeValue("caption", "Distractor 3 Remediation");
                newLayout.Add(feedback);
            }
            if (hasNarration)
            {
                XElement narration = XElement.Parse(GetMarkUpForPropertyType(9));
                narration.SetAttributeValue("propertyName", "RemedNarrationIncorrect3");
                narration.SetAttributeValue("caption", "Distractor 3 Narration");
                newLayout.Add(narration);
            }
            // The optional support graphic brings its own leading spacer. Its preview uses this
            // type's GraphicWidth and GraphicHeight, 50 by 50 when missing, on a transparent
            // background unless GraphicBackgroundColor is set.
            if (ppc.GetBoolean("SupportsGraphic", false))
            {
                newLayout.Add(XElement.Parse(GetMarkUpForPropertyType(23)));
                XElement graphic = XElement.Parse(GetMarkUpForPropertyType(7));
                graphic.SetAttributeValue("propertyName", "graphic");
                graphic.SetAttributeValue("caption", "Support graphic");

                // LINQ to XML writes boolean and integer attribute values in their text forms,
                // e.g. true becomes "true".
                graphic.SetAttributeValue("showPreview", true);
                graphic.SetAttributeValue("previewBackground", ppc.GetColor("GraphicBackgroundColor", new ColorData(Color.Transparent)).HTMLString);
                graphic.SetAttributeValue("previewWidth", ppc.GetInt("GraphicWidth", 50).ToString());
                graphic.SetAttributeValue("previewHeight", ppc.GetInt("GraphicHeight", 50).ToString());
                // showDescription and showNotes mirror the media options SupportsDescription and
                // SupportsSourceFiles.
                graphic.SetAttributeValue("showDescription", _mediaProps.GetBoolean("SupportsDescription", false));
                graphic.SetAttributeValue("showNotes", _mediaProps.GetBoolean("SupportsSourceFiles", false));
                newLayout.Add(graphic);
            }
            // This spacer is added whether or not an asset follows, so a form without a question
            // asset ends with a spacer.
            newLayout.Add(XElement.Parse(GetMarkUpForPropertyType(23)));
            if (ppc.GetBoolean("SupportsQuestionAsset", false))
            {
                // Type 11 is the generic Asset picker for any other file.
                XElement asset = XElement.Parse(GetMarkUpForPropertyType(11));
                asset.SetAttributeValue("propertyName", "asset");
                asset.SetAttributeValue("caption", "Asset");
                asset.SetAttributeValue("showDescription", _mediaProps.GetBoolean("SupportsDescription", false));
                asset.SetAttributeValue("showNotes", _mediaProps.GetBoolean("SupportsSourceFiles", false));
                newLayout.Add(asset);
            }
            return newLayout.ToString();
        }

        /// <summary>
        /// Same structure as CreateMCText, but the answer and the distractors are Graphic pickers
        /// with previews. Answer and distractor previews default to 100 by 100. The optional
        /// question graphic uses its own QuestionGraphic keys, defaulting to 50 by 50. Unlike the
        /// text variant, the question asset's spacer sits inside its condition, and the asset gets
        /// showDescription but no showNotes attribute.
        /// </summary>
        private string CreateMCGraphics(PersistedPropertiesCollection ppc)
        {

            bool hasRemediation = _sbGeneralProps.GetBoolean("SupportsRemedPerResponseMessages", false);
            bool hasNarration = _sbGeneralProps.GetBoolean("SupportsRemedMessageNarration", false);
            // Preview size and background are computed once and shared by the answer and all three
            // distractors, so their previews always match.
            string graphicWidth = ppc.GetInt("GraphicWidth", 100).ToString();
            string graphicHeight = ppc.GetInt("GraphicHeight", 100).ToString();
            // The colour is stored as its HTMLString form. Without GraphicBackgroundColor the
            // transparent fallback is used.
            string backgroundColor = ppc.GetColor("GraphicBackgroundColor", new ColorData(Color.Transparent)).HTMLString;
            bool hasDescription = _mediaProps.GetBoolean("SupportsDescription", false);
            bool hasSource = _mediaProps.GetBoolean("SupportsSourceFiles", false);

            XElement newLayout = new XElement("Layout");
            newLayout.SetAttributeValue("category", "question");
            XElement question = XElement.Parse(GetMarkUpForPropertyType(3));
            question.SetAttributeValue("propertyName", "question");
            question.SetAttributeValue("caption", "Question");
            newLayout.Add(question);
            newLayout.Add(XElement.Parse(GetMarkUpForPropertyType(23)));

            XElement answer = XElement.Parse(GetMarkUpForPropertyType(7));
            answer.SetAttributeValue("propertyName", "answer");
            answer.SetAttributeValue("caption", "Answer");
            answer.SetAttributeValue("showPreview", true);
            answer.SetAttributeValue("previewBackground", backgroundColor);
            answer.SetAttributeValue("previewWidth", graphicWidth);
            answer.SetAttributeValue("previewHeight", graphicHeight);
            answer.SetAttributeValue("showDescription", hasDescription);
            answer.SetAttributeValue("showNotes", hasSource);
            newLayout.Add(answer);

            if (hasRemediation)
            {
                XElement feedback = XElement.Parse(GetMarkUpForPropertyType(3));
                feedback.SetAttributeValue("propertyName", "RemedMessageCorrect");
                feedback.SetAttributeValue("caption", "Answer Feedback");
                newLayout.Add(feedback);
            }
            if (hasNarration)
            {
                XElement narration = XElement.Parse(GetMarkUpForPropertyType(9));
                narration.SetAttributeValue("propertyName", "RemedNarrationCorrect");
                narration.SetAttributeValue("caption", "Answer Narration");
                newLayout.Add(narration);
            }
            newLayout.Add(XElement.Parse(GetMarkUpForPropertyType(23)));

            XElement distractor1 = XElement.Parse(GetMarkUpForPropertyType(7));
            distractor1.SetAttributeValue("propertyName", "Distractor1");
            distractor1.SetAttributeValue("caption", "Distractor 1");
            distractor1.SetAttributeValue("showPreview", true);
            distractor1.SetAttributeValue("previewBackground", backgroundColor);
            distractor1.SetAttributeValue("previewWidth", graphicWidth);
            distractor1.SetAttributeValue("previewHeight", graphicHeight);
            distractor1.SetAttributeValue("showDescription", hasDescription);
            distractor1.SetAttributeValue("showNotes", hasSource);
            newLayout.Add(distractor1);
            if (hasRemediation)
            {
                XElement feedback = XElement.Parse(GetMarkUpForPropertyType(3));
                feedback.SetAttributeValue("propertyName", "RemedMessageIncorrect1");
                feedback.SetAttributeValue("caption", "Distractor 1 Remediation");
                newLayout.Add(feedback);
            }
            if (hasNarration)
            {
                XElement narration = XElement.Parse(GetMarkUpForPropertyType(9));
                narration.SetAttributeValue("propertyName", "RemedNarrationIncorrect1");
                narration.SetAttributeValue("caption", "Distractor 1 Narration");
                newLayout.Add(narration);
            }
            newLayout.Add(XElement.Parse(GetMarkUpForPropertyType(23)));

            XElement distractor2 = XElement.Parse(GetMarkUpForPropertyType(7));
            distractor2.SetAttributeValue("propertyName", "Distractor2");
            distractor2.SetAttributeValue("caption", "Distractor 2");
            distractor2.SetAttributeValue("showPreview", true);
            distractor2.SetAttributeValue("previewBackground", backgroundColor);
            distractor2.SetAttributeValue("previewWidth", graphicWidth);
            distractor2.SetAttributeValue("previewHeight", graphicHeight);
            distractor2.SetAttributeValue("showDescription", hasDescription);
            distractor2.SetAttributeValue("showNotes", hasSource);
            newLayout.Add(distractor2);
            if (hasRemediation)
            {
                XElement feedback = XElement.Parse(GetMarkUpForPropertyType(3));
                feedback.SetAttributeValue("propertyName", "RemedMessageIncorrect2");
                feedback.SetAttributeValue("caption", "Distractor 2 Remediation");
                newLayout.Add(feedback);
            }
            if (hasNarration)
            {
                XElement narration = XElement.Parse(GetMarkUpForPropertyType(9));
                narration.SetAttributeValue("propertyName", "RemedNarrationIncorrect2");
                narration.SetAttributeValue("caption", "Distractor 2 Narration");
                newLayout.Add(narration);
            }
            newLayout.Add(XElement.Parse(GetMarkUpForPropertyType(23)));

            XElement distractor3 = XElement.Parse(GetMarkUpForPropertyType(7));
            distractor3.SetAttributeValue("propertyName", "Distractor3");
            distractor3.SetAttributeValue("caption", "Distractor 3");
            distractor3.SetAttributeValue("showPreview", true);
            distractor3.SetAttributeValue("previewBackground", backgroundColor);
            distractor3.SetAttributeValue("previewWidth", graphicWidth);
            distractor3.SetAttributeValue("previewHeight", graphicHeight);
            distractor3.SetAttributeValue("showDescription", hasDescription);
            distractor3.SetAttributeValue("showNotes", hasSource);
            newLayout.Add(distractor3);
            if (hasRemediation)
            {
                XElement feedback = XElement.Parse(GetMarkUpForPropertyType(3));
                feedback.SetAttributeValue("propertyName", "RemedMessageIncorrect3");
                feedback.SetAttributeValue("caption", "Distractor 3 Remediation");
                newLayout.Add(feedback);
            }
            if (hasNarration)
            {
                XElement narration = XElement.Parse(GetMarkUpForPropertyType(9));
                narration.SetAttributeValue("propertyName", "RemedNarrationIncorrect3");
                narration.SetAttributeValue("caption", "Distractor 3 Narration");
                newLayout.Add(narration);
            }
            if (ppc.GetBoolean("SupportsQuestionGraphic", false))
            {
                newLayout.Add(XElement.Parse(GetMarkUpForPropertyType(23)));
                XElement graphic = XElement.Parse(GetMarkUpForPropertyType(7));
                graphic.SetAttributeValue("propertyName", "graphic");
                graphic.SetAttributeValue("caption", "Support graphic");
                graphic.SetAttributeValue("showPreview", true);
                graphic.SetAttributeValue("previewBackground", ppc.GetColor("QuestionGraphicBackgroundColor", new ColorData(Color.Transparent)).HTMLString);
                graphic.SetAttributeValue("previewWidth", ppc.GetInt("QuestionGraphicWidth", 50).ToString());
                graphic.SetAttributeValue("previewHeight", ppc.GetInt("QuestionGraphicHeight", 50).ToString());
                graphic.SetAttributeValue("showDescription", hasDescription);
                graphic.SetAttributeValue("showNotes", hasSource);
                newLayout.Add(graphic);
            }
            // The spacer is added only with the asset, so a form without one ends on the last
            // distractor or on the question graphic.
            if (ppc.GetBoolean("SupportsQuestionAsset", false))
            {
                newLayout.Add(XElement.Parse(GetMarkUpForPropertyType(23)));
                XElement asset = XElement.Parse(GetMarkUpForPropertyType(11));
                asset.SetAttributeValue("propertyName", "asset");
                asset.SetAttributeValue("caption", "Asset");
                asset.SetAttributeValue("showDescription", hasDescription);
                newLayout.Add(asset);
            }
            return newLayout.ToString();
        }

        /// <summary>
        /// Builds a matching form of text pairs: directions, then four Question and Answer pairs,
        /// then an optional fifth pair when SupportsFifthQuestion is set, then one Distractor. The
        /// optional directions graphic and asset come last. A spacer separates each block. The
        /// spacer before the fifth pair sits inside its condition, while the spacer before the
        /// distractor is always added.
        /// </summary>
        private string CreateMatchingTextToText(PersistedPropertiesCollection ppc)
        {
            XElement newLayout = new XElement("Layout");
            newLayout.SetAttributeValue("category", "question");

            XElement directions = XElement.Parse(GetMarkUpForPropertyType(3));
            directions.SetAttributeValue("propertyName", "directions");
            directions.SetAttributeValue("caption", "Directions");
            newLayout.Add(directions);
            newLayout.Add(XElement.Parse(GetMarkUpForPropertyType(23)));

            XElement question1 = XElement.Parse(GetMarkUpForPropertyType(3));
            question1.SetAttributeValue("propertyName", "Question1");
            question1.SetAttributeValue("caption", "Question 1");
            newLayout.Add(question1);
            XElement answer1 = XElement.Parse(GetMarkUpForPropertyType(3));
            answer1.SetAttributeValue("propertyName", "Answer1");
            answer1.SetAttributeValue("caption", "Answer 1");
            newLayout.Add(answer1);
            newLayout.Add(XElement.Parse(GetMarkUpForPropertyType(23)));

            XElement question2 = XElement.Parse(GetMarkUpForPropertyType(3));
            question2.SetAttributeValue("propertyName", "Question2");
            question2.SetAttributeValue("caption", "Question 2");
            newLayout.Add(question2);
            XElement answer2 = XElement.Parse(GetMarkUpForPropertyType(3));
            answer2.SetAttributeValue("propertyName", "Answer2");
            answer2.SetAttributeValue("caption", "Answer 2");
            newLayout.Add(answer2);
            newLayout.Add(XElement.Parse(GetMarkUpForPropertyType(23)));

            XElement question3 = XElement.Parse(GetMarkUpForPropertyType(3));
            question3.SetAttributeValue("propertyName", "Question3");
            question3.SetAttributeValue("caption", "Question 3");
            newLayout.Add(question3);
            XElement answer3 = XElement.Parse(GetMarkUpForPropertyType(3));
            answer3.SetAttributeValue("propertyName", "Answer3");
            answer3.SetAttributeValue("caption", "Answer 3");
            newLayout.Add(answer3);
            newLayout.Add(XElement.Parse(GetMarkUpForPropertyType(23)));

            XElement question4 = XElement.Parse(GetMarkUpForPropertyType(3));
            question4.SetAttributeValue("propertyName", "Question4");
            question4.SetAttributeValue("caption", "Question 4");
            newLayout.Add(question4);
            XElement answer4 = XElement.Parse(GetMarkUpForPropertyType(3));
            answer4.SetAttributeValue("propertyName", "Answer4");
            answer4.SetAttributeValue("caption", "Answer 4");
            newLayout.Add(answer4);

            // The fifth pair uses the same field types and naming pattern as the first four,
            // giving Question5 and Answer5.
            if (ppc.GetBoolean("SupportsFifthQuestion", false))
            {
                newLayout.Add(XElement.Parse(GetMarkUpForPropertyType(23)));

                XElement question5 = XElement.Parse(GetMarkUpForPropertyType(3));
                question5.SetAttributeValue("propertyName", "Question5");
                question5.SetAttributeValue("caption", "Question 5");
                newLayout.Add(question5);
                XElement answer5 = XElement.Parse(GetMarkUpForPropertyType(3));
                answer5.SetAttributeValue("propertyName", "Answer5");
                answer5.SetAttributeValue("caption", "Answer 5");
                newLayout.Add(answer5);
            }
            // Added whether or not a fifth pair exists, so exactly one spacer precedes the
            // distractor in both cases.
            newLayout.Add(XElement.Parse(GetMarkUpForPropertyType(23)));

            XElement distractor = XElement.Parse(GetMarkUpForPropertyType(3));
            distractor.SetAttributeValue("propertyName", "Distractor");
            distractor.SetAttributeValue("caption", "Distractor");
            newLayout.Add(distractor);

            // The directions graphic preview uses the DirectionsGraphic keys, 50 by 50 and
            // transparent by default, independent of the pair fields.
            if (ppc.GetBoolean("SupportsDirectionsGraphic", false))
            {
                newLayout.Add(XElement.Parse(GetMarkUpForPropertyType(23)));
                XElement graphic = XElement.Parse(GetMarkUpForPropertyType(7));
                graphic.SetAttributeValue("propertyName", "graphic");
                graphic.SetAttributeValue("caption", "Support graphic");
                graphic.SetAttributeValue("showPreview", true);
                graphic.SetAttributeValue("previewBackground", ppc.GetColor("DirectionsGraphicBackgroundColor", new ColorData(Color.Transparent)).HTMLString);
                graphic.SetAttributeValue("previewWidth", ppc.GetInt("DirectionsGraphicWidth", 50).ToString());
                graphic.SetAttributeValue("previewHeight", ppc.GetInt("DirectionsGraphicHeight", 50).ToString());
                graphic.SetAttributeValue("showDescription", _mediaProps.GetBoolean("SupportsDescription", false));
                graphic.SetAttributeValue("showNotes", _mediaProps.GetBoolean("SupportsSourceFiles", false));
                newLayout.Add(graphic);
            }
            if (ppc.GetBoolean("SupportsDirectionsAsset", false))
            {
                newLayout.Add(XElement.Parse(GetMarkUpForPropertyType(23)));
                XElement asset = XElement.Parse(GetMarkUpForPropertyType(11));
                asset.SetAttributeValue("propertyName", "asset");
                asset.SetAttributeValue("caption", "Asset");
                asset.SetAttributeValue("showDescription", _mediaProps.GetBoolean("SupportsDescription", false));
                newLayout.Add(asset);
            }
            return newLayout.ToString();
        }

        /// <summary>
        /// Matching form with Graphic pickers on both sides. Question graphics use the
        /// QuestionGraphic size and colour, while answers and the distractor use the
        /// ResponseGraphic ones, all 50 by 50 and transparent by default. Here the distractor
        /// follows the fourth pair and the optional fifth pair comes after it, so in the form a
        /// fifth pair appears below the distractor.
        /// </summary>
        private string CreateMatchingGraphicsToGraphics(PersistedPropertiesCollection ppc)
        {
            // All preview values are read once up front and reused, so every question graphic
            // shares one size and every response graphic shares another.
            string questionGraphicWidth = ppc.GetInt("QuestionGraphicWidth", 50).ToString();
            string questionGraphicHeight = ppc.GetInt("QuestionGraphicHeight", 50).ToString();
            string questionBackgroundColor = ppc.GetColor("QuestionGraphicBackgroundColor", new ColorData(Color.Transparent)).HTMLString;
            string responseGraphicWidth = ppc.GetInt("ResponseGraphicWidth", 50).ToString();
            string responseGraphicHeight = ppc.GetInt("ResponseGraphicHeight", 50).ToString();
            string responseBackgroundColor = ppc.GetColor("ResponseGraphicBackgroundColor", new ColorData(Color.Transparent)).HTMLString;
            bool hasDescription = _mediaProps.GetBoolean("SupportsDescription", false);
            bool hasSource = _mediaProps.GetBoolean("SupportsSourceFiles", false);

            XElement newLayout = new XElement("Layout");
            newLayout.SetAttributeValue("category", "question");

            XElement directions = XElement.Parse(GetMarkUpForPropertyType(3));
            directions.SetAttributeValue("propertyName", "directions");
            directions.SetAttributeValue("caption", "Directions");
            newLayout.Add(directions);
            newLayout.Add(XElement.Parse(GetMarkUpForPropertyType(23)));

            XElement question1 = XElement.Parse(GetMarkUpForPropertyType(7));
            question1.SetAttributeValue("propertyName", "Question1");
            question1.SetAttributeValue("caption", "Question 1");
            question1.SetAttributeValue("showPreview", true);
            question1.SetAttributeValue("previewBackground", questionBackgroundColor);
            question1.SetAttributeValue("previewWidth", questionGraphicWidth);
            question1.SetAttributeValue("previewHeight", questionGraphicHeight);
            question1.SetAttributeValue("showDescription", hasDescription);
            question1.SetAttributeValue("showNotes", hasSource);
            newLayout.Add(question1);
            XElement answer1 = XElement.Parse(GetMarkUpForPropertyType(7));
            answer1.SetAttributeValue("propertyName", "Answer1");
            answer1.SetAttributeValue("caption", "Answer 1");
            answer1.SetAttributeValue("showPreview", true);
            answer1.SetAttributeValue("previewBackground", responseBackgroundColor);
            answer1.SetAttributeValue("previewWidth", responseGraphicWidth);
            answer1.SetAttributeValue("previewHeight", responseGraphicHeight);
            answer1.SetAttributeValue("showDescription", hasDescription);
            answer1.SetAttributeValue("showNotes", hasSource);
            newLayout.Add(answer1);
            newLayout.Add(XElement.Parse(GetMarkUpForPropertyType(23)));

            XElement question2 = XElement.Parse(GetMarkUpForPropertyType(7));
            question2.SetAttributeValue("propertyName", "Question2");
            question2.SetAttributeValue("caption", "Question 2");
            question2.SetAttributeValue("showPreview", true);
            question2.SetAttributeValue("previewBackground", questionBackgroundColor);
            question2.SetAttributeValue("previewWidth", questionGraphicWidth);
            question2.SetAttributeValue("previewHeight", questionGraphicHeight);
            question2.SetAttributeValue("showDescription", hasDescription);
            question2.SetAttributeValue("showNotes", hasSource);
            newLayout.Add(question2);
            XElement answer2 = XElement.Parse(GetMarkUpForPropertyType(7));
            answer2.SetAttributeValue("propertyName", "Answer2");
            answer2.SetAttributeValue("caption", "Answer 2");
            answer2.SetAttributeValue("showPreview", true);
            answer2.SetAttributeValue("previewBackground", responseBackgroundColor);
            answer2.SetAttributeValue("previewWidth", responseGraphicWidth);
            answer2.SetAttributeValue("previewHeight", responseGraphicHeight);
            answer2.SetAttributeValue("showDescription", hasDescription);
            answer2.SetAttributeValue("showNotes", hasSource);
            newLayout.Add(answer2);
            newLayout.Add(XElement.Parse(GetMarkUpForPropertyType(23)));

            XElement question3 = XElement.Parse(GetMarkUpForPropertyType(7));
            question3.SetAttributeValue("propertyName", "Question3");
            question3.SetAttributeValue("caption", "Question 3");
            question3.SetAttributeValue("showPreview", true);
            question3.SetAttributeValue("previewBackground", questionBackgroundColor);
            question3.SetAttributeValue("previewWidth", questionGraphicWidth);
            question3.SetAttributeValue("previewHeight", questionGraphicHeight);
            question3.SetAttributeValue("showDescription", hasDescription);
            question3.SetAttributeValue("showNotes", hasSource);
            newLayout.Add(question3);
            XElement answer3 = XElement.Parse(GetMarkUpForPropertyType(7));
            answer3.SetAttributeValue("propertyName", "Answer3");
            answer3.SetAttributeValue("caption", "Answer 3");
            answer3.SetAttributeValue("showPreview", true);
            answer3.SetAttributeValue("previewBackground", responseBackgroundColor);
            answer3.SetAttributeValue("previewWidth", responseGraphicWidth);
            answer3.SetAttributeValue("previewHeight", responseGraphicHeight);
            answer3.SetAttributeValue("showDescription", hasDescription);
            answer3.SetAttributeValue("showNotes", hasSource);
            newLayout.Add(answer3);
            newLayout.Add(XElement.Parse(GetMarkUpForPropertyType(23)));

            XElement question4 = XElement.Parse(GetMarkUpForPropertyType(7));
            question4.SetAttributeValue("propertyName", "Question4");
            question4.SetAttributeValue("caption", "Question 4");
            question4.SetAttributeValue("showPreview", true);
            question4.SetAttributeValue("previewBackground", questionBackgroundColor);
            question4.SetAttributeValue("previewWidth", questionGraphicWidth);
            question4.SetAttributeValue("previewHeight", questionGraphicHeight);
            question4.SetAttributeValue("showDescription", hasDescription);
            question4.SetAttributeValue("showNotes", hasSource);
            newLayout.Add(question4);
            XElement answer4 = XElement.Parse(GetMarkUpForPropertyType(7));
            answer4.SetAttributeValue("propertyName", "Answer4");
            answer4.SetAttributeValue("caption", "Answer 4");
            answer4.SetAttributeValue("showPreview", true);
            answer4.SetAttributeValue("previewBackground", responseBackgroundColor);
            answer4.SetAttributeValue("previewWidth", responseGraphicWidth);
            answer4.SetAttributeValue("previewHeight", responseGraphicHeight);
            answer4.SetAttributeValue("showDescription", hasDescription);
            answer4.SetAttributeValue("showNotes", hasSource);
            newLayout.Add(answer4);
            newLayout.Add(XElement.Parse(GetMarkUpForPropertyType(23)));

            // The distractor is styled as a response, sharing the answer previews rather than the
            // question previews.
            XElement distractor = XElement.Parse(GetMarkUpForPropertyType(7));
            distractor.SetAttributeValue("propertyName", "Distractor");
            distractor.SetAttributeValue("caption", "Distractor");
            distractor.SetAttributeValue("showPreview", true);
            distractor.SetAttributeValue("previewBackground", responseBackgroundColor);
            distractor.SetAttributeValue("previewWidth", responseGraphicWidth);
            distractor.SetAttributeValue("previewHeight", responseGraphicHeight);
            distractor.SetAttributeValue("showDescription", hasDescription);
            distractor.SetAttributeValue("showNotes", hasSource);
            newLayout.Add(distractor);

            // In this builder the fifth pair comes after the distractor, with its own leading
            // spacer.
            if (ppc.GetBoolean("SupportsFifthQuestion", false))
            {
                newLayout.Add(XElement.Parse(GetMarkUpForPropertyType(23)));
                XElement question5 = XElement.Parse(GetMarkUpForPropertyType(7));
                question5.SetAttributeValue("propertyName", "Question5");
                question5.SetAttributeValue("caption", "Question 5");
                question5.SetAttributeValue("showPreview", true);
                question5.SetAttributeValue("previewBackground", questionBackgroundColor);
                question5.SetAttributeValue("previewWidth", questionGraphicWidth);
                question5.SetAttributeValue("previewHeight", questionGraphicHeight);
                question5.SetAttributeValue("showDescription", hasDescription);
                question5.SetAttributeValue("showNotes", hasSource);
                newLayout.Add(question5);
                XElement answer5 = XElement.Parse(GetMarkUpForPropertyType(7));
                answer5.SetAttributeValue("propertyName", "Answer5");
                answer5.SetAttributeValue("caption", "Answer 5");
                answer5.SetAttributeValue("showPreview", true);
                answer5.SetAttributeValue("previewBackground", responseBackgroundColor);
                answer5.SetAttributeValue("previewWidth", responseGraphicWidth);
                answer5.SetAttributeValue("previewHeight", responseGraphicHeight);
                answer5.SetAttributeValue("showDescription", hasDescription);
                answer5.SetAttributeValue("showNotes", hasSource);
                newLayout.Add(answer5);
            }
            if (ppc.GetBoolean("SupportsDirectionsGraphic", false))
            {
                newLayout.Add(XElement.Parse(GetMarkUpForPropertyType(23)));
                XElement graphic = XElement.Parse(GetMarkUpForPropertyType(7));
                graphic.SetAttributeValue("propertyName", "graphic");
                graphic.SetAttributeValue("caption", "Support graphic");
                graphic.SetAttributeValue("showPreview", true);
                graphic.SetAttributeValue("previewBackground", ppc.GetColor("DirectionsGraphicBackgroundColor", new ColorData(Color.Transparent)).HTMLString);
                graphic.SetAttributeValue("previewWidth", ppc.GetInt("DirectionsGraphicWidth", 50).ToString());
                graphic.SetAttributeValue("previewHeight", ppc.GetInt("DirectionsGraphicHeight", 50).ToString());
                graphic.SetAttributeValue("showDescription", hasDescription);
                graphic.SetAttributeValue("showNotes", hasSource);
                newLayout.Add(graphic);
            }
            if (ppc.GetBoolean("SupportsDirectionsAsset", false))
            {
                newLayout.Add(XElement.Parse(GetMarkUpForPropertyType(23)));
                XElement asset = XElement.Parse(GetMarkUpForPropertyType(11));
                asset.SetAttributeValue("propertyName", "asset");
                asset.SetAttributeValue("caption", "Asset");
                asset.SetAttributeValue("showDescription", hasDescription);
                newLayout.Add(asset);
            }
            return newLayout.ToString();
        }

        /// <summary>
        /// Text questions matched to graphic answers. A single GraphicWidth, GraphicHeight and
        /// GraphicBackgroundColor set, 50 by 50 and transparent by default, styles every answer and
        /// the graphic distractor. As in the graphics-to-graphics builder, the distractor comes
        /// right after the fourth pair and the optional fifth pair follows it. Convert reaches this
        /// builder for both matchgraphics and matchtexttographics.
        /// </summary>
        private string CreateMatchingTextToGraphics(PersistedPropertiesCollection ppc)
        {
            string graphicWidth = ppc.GetInt("GraphicWidth", 50).ToString();
            string graphicHeight = ppc.GetInt("GraphicHeight", 50).ToString();
            string backgroundColor = ppc.GetColor("GraphicBackgroundColor", new ColorData(Color.Transparent)).HTMLString;
            bool hasDescription = _mediaProps.GetBoolean("SupportsDescription", false);
            bool hasSource = _mediaProps.GetBoolean("SupportsSourceFiles", false);

            XElement newLayout = new XElement("Layout");
            newLayout.SetAttributeValue("category", "question");

            XElement directions = XElement.Parse(GetMarkUpForPropertyType(3));
            directions.SetAttributeValue("propertyName", "directions");
            directions.SetAttributeValue("caption", "Directions");
            newLayout.Add(directions);
            newLayout.Add(XElement.Parse(GetMarkUpForPropertyType(23)));

            XElement question1 = XElement.Parse(GetMarkUpForPropertyType(3));
            question1.SetAttributeValue("propertyName", "Question1");
            question1.SetAttributeValue("caption", "Question 1");
            newLayout.Add(question1);
            XElement answer1 = XElement.Parse(GetMarkUpForPropertyType(7));
            answer1.SetAttributeValue("propertyName", "Answer1");
            answer1.SetAttributeValue("caption", "Answer 1");
            answer1.SetAttributeValue("showPreview", true);
            answer1.SetAttributeValue("previewBackground", backgroundColor);
            answer1.SetAttributeValue("previewWidth", graphicWidth);
            answer1.SetAttributeValue("previewHeight", graphicHeight);
            answer1.SetAttributeValue("showDescription", hasDescription);
            answer1.SetAttributeValue("showNotes", hasSource);
            newLayout.Add(answer1);
            newLayout.Add(XElement.Parse(GetMarkUpForPropertyType(23)));

            XElement question2 = XElement.Parse(GetMarkUpForPropertyType(3));
            question2.SetAttributeValue("propertyName", "Question2");
            question2.SetAttributeValue("caption", "Question 2");
            newLayout.Add(question2);
            XElement answer2 = XElement.Parse(GetMarkUpForPropertyType(7));
            answer2.SetAttributeValue("propertyName", "Answer2");
            answer2.SetAttributeValue("caption", "Answer 2");
            answer2.SetAttributeValue("showPreview", true);
            answer2.SetAttributeValue("previewBackground", backgroundColor);
            answer2.SetAttributeValue("previewWidth", graphicWidth);
            answer2.SetAttributeValue("previewHeight", graphicHeight);
            answer2.SetAttributeValue("showDescription", hasDescription);
            answer2.SetAttributeValue("showNotes", hasSource);
            newLayout.Add(answer2);
            newLayout.Add(XElement.Parse(GetMarkUpForPropertyType(23)));

            XElement question3 = XElement.Parse(GetMarkUpForPropertyType(3));
            question3.SetAttributeValue("propertyName", "Question3");
            question3.SetAttributeValue("caption", "Question 3");
            newLayout.Add(question3);
            XElement answer3 = XElement.Parse(GetMarkUpForPropertyType(7));
            answer3.SetAttributeValue("propertyName", "Answer3");
            answer3.SetAttributeValue("caption", "Answer 3");
            answer3.SetAttributeValue("showPreview", true);
            answer3.SetAttributeValue("previewBackground", backgroundColor);
            answer3.SetAttributeValue("previewWidth", graphicWidth);
            answer3.SetAttributeValue("previewHeight", graphicHeight);
            answer3.SetAttributeValue("showDescription", hasDescription);
            answer3.SetAttributeValue("showNotes", hasSource);
            newLayout.Add(answer3);
            newLayout.Add(XElement.Parse(GetMarkUpForPropertyType(23)));

            XElement question4 = XElement.Parse(GetMarkUpForPropertyType(3));
            question4.SetAttributeValue("propertyName", "Question4");
            question4.SetAttributeValue("caption", "Question 4");
            newLayout.Add(question4);
            XElement answer4 = XElement.Parse(GetMarkUpForPropertyType(7));
            answer4.SetAttributeValue("propertyName", "Answer4");
            answer4.SetAttributeValue("caption", "Answer 4");
            answer4.SetAttributeValue("showPreview", true);
            answer4.SetAttributeValue("previewBackground", backgroundColor);
            answer4.SetAttributeValue("previewWidth", graphicWidth);
            answer4.SetAttributeValue("previewHeight", graphicHeight);
            answer4.SetAttributeValue("showDescription", hasDescription);
            answer4.SetAttributeValue("showNotes", hasSource);
            newLayout.Add(answer4);
            newLayout.Add(XElement.Parse(GetMarkUpForPropertyType(23)));

            XElement distractor = XElement.Parse(GetMarkUpForPropertyType(7));
            distractor.SetAttributeValue("propertyName", "Distractor");
            distractor.SetAttributeValue("caption", "Distractor");
            distractor.SetAttributeValue("showPreview", true);
            distractor.SetAttributeValue("previewBackground", backgroundColor);
            distractor.SetAttributeValue("previewWidth", graphicWidth);
            distractor.SetAttributeValue("previewHeight", graphicHeight);
            distractor.SetAttributeValue("showDescription", hasDescription);
            distractor.SetAttributeValue("showNotes", hasSource);
            newLayout.Add(distractor);

            // The fifth pair keeps the same text-question and graphic-answer split as the others
            // and is placed after the distractor.
            if (ppc.GetBoolean("SupportsFifthQuestion", false))
            {
                newLayout.Add(XElement.Parse(GetMarkUpForPropertyType(23)));
                XElement question5 = XElement.Parse(GetMarkUpForPropertyType(3));
                question5.SetAttributeValue("propertyName", "Question5");
                question5.SetAttributeValue("caption", "Question 5");
                newLayout.Add(question5);
                XElement answer5 = XElement.Parse(GetMarkUpForPropertyType(7));
                answer5.SetAttributeValue("propertyName", "Answer5");
                answer5.SetAttributeValue("caption", "Answer 5");
                answer5.SetAttributeValue("showPreview", true);
                answer5.SetAttributeValue("previewBackground", backgroundColor);
                answer5.SetAttributeValue("previewWidth", graphicWidth);
                answer5.SetAttributeValue("previewHeight", graphicHeight);
                answer5.SetAttributeValue("showDescription", hasDescription);
                answer5.SetAttributeValue("showNotes", hasSource);
                newLayout.Add(answer5);
            }
            if (ppc.GetBoolean("SupportsDirectionsGraphic", false))
            {
                newLayout.Add(XElement.Parse(GetMarkUpForPropertyType(23)));
                XElement graphic = XElement.Parse(GetMarkUpForPropertyType(7));
                graphic.SetAttributeValue("propertyName", "graphic");
                graphic.SetAttributeValue("caption", "Support graphic");
                graphic.SetAttributeValue("showPreview", true);
                graphic.SetAttributeValue("previewBackground", ppc.GetColor("DirectionsGraphicBackgroundColor", new ColorData(Color.Transparent)).HTMLString);
                graphic.SetAttributeValue("previewWidth", ppc.GetInt("DirectionsGraphicWidth", 50).ToString());
                graphic.SetAttributeValue("previewHeight", ppc.GetInt("DirectionsGraphicHeight", 50).ToString());
                graphic.SetAttributeValue("showDescription", hasDescription);
                graphic.SetAttributeValue("showNotes", hasSource);
                newLayout.Add(graphic);
            }
            if (ppc.GetBoolean("SupportsDirectionsAsset", false))
            {
                newLayout.Add(XElement.Parse(GetMarkUpForPropertyType(23)));
                XElement asset = XElement.Parse(GetMarkUpForPropertyType(11));
                asset.SetAttributeValue("propertyName", "asset");
                asset.SetAttributeValue("caption", "Asset");
                asset.SetAttributeValue("showDescription", hasDescription);
                newLayout.Add(asset);
            }
            return newLayout.ToString();
        }

        /// <summary>
        /// Graphic questions matched to text answers. The shared Graphic size and colour style only
        /// the question pictures. Answers and the distractor are multiline text fields. In this
        /// builder the optional fifth pair comes before the distractor, and a spacer separates them
        /// either way.
        /// </summary>
        private string CreateMatchingGraphicsToText(PersistedPropertiesCollection ppc)
        {
            string graphicWidth = ppc.GetInt("GraphicWidth", 50).ToString();
            string graphicHeight = ppc.GetInt("GraphicHeight", 50).ToString();
            string backgroundColor = ppc.GetColor("GraphicBackgroundColor", new ColorData(Color.Transparent)).HTMLString;
            bool hasDescription = _mediaProps.GetBoolean("SupportsDescription", false);
            bool hasSource = _mediaProps.GetBoolean("SupportsSourceFiles", false);

            XElement newLayout = new XElement("Layout");
            newLayout.SetAttributeValue("category", "question");

            XElement directions = XElement.Parse(GetMarkUpForPropertyType(3));
            directions.SetAttributeValue("propertyName", "directions");
            directions.SetAttributeValue("caption", "Directions");
            newLayout.Add(directions);
            newLayout.Add(XElement.Parse(GetMarkUpForPropertyType(23)));

            XElement question1 = XElement.Parse(GetMarkUpForPropertyType(7));
            question1.SetAttributeValue("propertyName", "Question1");
            question1.SetAttributeValue("caption", "Question 1");
            question1.SetAttributeValue("showPreview", true);
            question1.SetAttributeValue("previewBackground", backgroundColor);
            question1.SetAttributeValue("previewWidth", graphicWidth);
            question1.SetAttributeValue("previewHeight", graphicHeight);
            question1.SetAttributeValue("showDescription", hasDescription);
            question1.SetAttributeValue("showNotes", hasSource);
            newLayout.Add(question1);
            XElement answer1 = XElement.Parse(GetMarkUpForPropertyType(3));
            answer1.SetAttributeValue("propertyName", "Answer1");
            answer1.SetAttributeValue("caption", "Answer 1");
            newLayout.Add(answer1);
            newLayout.Add(XElement.Parse(GetMarkUpForPropertyType(23)));

            XElement question2 = XElement.Parse(GetMarkUpForPropertyType(7));
            question2.SetAttributeValue("propertyName", "Question2");
            question2.SetAttributeValue("caption", "Question 2");
            question2.SetAttributeValue("showPreview", true);
            question2.SetAttributeValue("previewBackground", backgroundColor);
            question2.SetAttributeValue("previewWidth", graphicWidth);
            question2.SetAttributeValue("previewHeight", graphicHeight);
            question2.SetAttributeValue("showDescription", hasDescription);
            question2.SetAttributeValue("showNotes", hasSource);
            newLayout.Add(question2);
            XElement answer2 = XElement.Parse(GetMarkUpForPropertyType(3));
            answer2.SetAttributeValue("propertyName", "Answer2");
            answer2.SetAttributeValue("caption", "Answer 2");
            newLayout.Add(answer2);
            newLayout.Add(XElement.Parse(GetMarkUpForPropertyType(23)));

            XElement question3 = XElement.Parse(GetMarkUpForPropertyType(7));
            question3.SetAttributeValue("propertyName", "Question3");
            question3.SetAttributeValue("caption", "Question 3");
            question3.SetAttributeValue("showPreview", true);
            question3.SetAttributeValue("previewBackground", backgroundColor);
            question3.SetAttributeValue("previewWidth", graphicWidth);
            question3.SetAttributeValue("previewHeight", graphicHeight);
            question3.SetAttributeValue("showDescription", hasDescription);
            question3.SetAttributeValue("showNotes", hasSource);
            newLayout.Add(question3);
            XElement answer3 = XElement.Parse(GetMarkUpForPropertyType(3));
            answer3.SetAttributeValue("propertyName", "Answer3");
            answer3.SetAttributeValue("caption", "Answer 3");
            newLayout.Add(answer3);
            newLayout.Add(XElement.Parse(GetMarkUpForPropertyType(23)));

            XElement question4 = XElement.Parse(GetMarkUpForPropertyType(7));
            question4.SetAttributeValue("propertyName", "Question4");
            question4.SetAttributeValue("caption", "Question 4");
            question4.SetAttributeValue("showPreview", true);
            question4.SetAttributeValue("previewBackground", backgroundColor);
            question4.SetAttributeValue("previewWidth", graphicWidth);
            question4.SetAttributeValue("previewHeight", graphicHeight);
            question4.SetAttributeValue("showDescription", hasDescription);
            question4.SetAttributeValue("showNotes", hasSource);
            newLayout.Add(question4);
            XElement answer4 = XElement.Parse(GetMarkUpForPropertyType(3));
            answer4.SetAttributeValue("propertyName", "Answer4");
            answer4.SetAttributeValue("caption", "Answer 4");
            newLayout.Add(answer4);

            // The fifth pair's spacer is inside the condition, so without it the fourth answer is
            // followed directly by the spacer below.
            if (ppc.GetBoolean("SupportsFifthQuestion", false))
            {
                newLayout.Add(XElement.Parse(GetMarkUpForPropertyType(23)));
                XElement question5 = XElement.Parse(GetMarkUpForPropertyType(7));
                question5.SetAttributeValue("propertyName", "Question5");
                question5.SetAttributeValue("caption", "Question 5");
                question5.SetAttributeValue("showPreview", true);
                question5.SetAttributeValue("previewBackground", backgroundColor);
                question5.SetAttributeValue("previewWidth", graphicWidth);
                question5.SetAttributeValue("previewHeight", graphicHeight);
                question5.SetAttributeValue("showDescription", hasDescription);
                question5.SetAttributeValue("showNotes", hasSource);
                newLayout.Add(question5);
                XElement answer5 = XElement.Parse(GetMarkUpForPropertyType(3));
                answer5.SetAttributeValue("propertyName", "Answer5");
                answer5.SetAttributeValue("caption", "Answer 5");
                newLayout.Add(answer5);
            }
            // Always added, so one spacer separates the last pair from the distractor whether or
            // not a fifth pair exists.
            newLayout.Add(XElement.Parse(GetMarkUpForPropertyType(23)));

            XElement distractor = XElement.Parse(GetMarkUpForPropertyType(3));
            distractor.SetAttributeValue("propertyName", "Distractor");
            distractor.SetAttributeValue("caption", "Distractor");
            newLayout.Add(distractor);

            if (ppc.GetBoolean("SupportsDirectionsGraphic", false))
            {
                newLayout.Add(XElement.Parse(GetMarkUpForPropertyType(23)));
                XElement graphic = XElement.Parse(GetMarkUpForPropertyType(7));
                graphic.SetAttributeValue("propertyName", "graphic");
                graphic.SetAttributeValue("caption", "Support graphic");
                graphic.SetAttributeValue("showPreview", true);
                graphic.SetAttributeValue("previewBackground", ppc.GetColor("DirectionsGraphicBackgroundColor", new ColorData(Color.Transparent)).HTMLString);
                graphic.SetAttributeValue("previewWidth", ppc.GetInt("DirectionsGraphicWidth", 50).ToString());
                graphic.SetAttributeValue("previewHeight", ppc.GetInt("DirectionsGraphicHeight", 50).ToString());
                graphic.SetAttributeValue("showDescription", hasDescription);
                graphic.SetAttributeValue("showNotes", hasSource);
                newLayout.Add(graphic);
            }
            if (ppc.GetBoolean("SupportsDirectionsAsset", false))
            {
                newLayout.Add(XElement.Parse(GetMarkUpForPropertyType(23)));
                XElement asset = XElement.Parse(GetMarkUpForPropertyType(11));
                asset.SetAttributeValue("propertyName", "asset");
                asset.SetAttributeValue("caption", "Asset");
                asset.SetAttributeValue("showDescription", hasDescription);
                newLayout.Add(asset);
            }
            return newLayout.ToString();
        }

        /// <summary>
        /// Builds a menu form whose items are edited through a Sequencer of MenuItem elements. The
        /// sequencer holds one SequencerItem, with an empty propertyName and the description "Menu
        /// Item:", that contains a spellchecked Title field and a storyboard Destination picker.
        /// When SupportsBackgroundGraphic is set, a Background graphic comes first.
        /// </summary>
        private string CreateMenu(PersistedPropertiesCollection ppc)
        {
            XElement newLayout = new XElement("Layout");
            newLayout.SetAttributeValue("category", "menu");

            if (ppc.GetBoolean("SupportsBackgroundGraphic", false))
            {
                XElement background = XElement.Parse(GetMarkUpForPropertyType(7));
                background.SetAttributeValue("propertyName", "Background");
                background.SetAttributeValue("caption", "Background");
                background.SetAttributeValue("showDescription", _mediaProps.GetBoolean("SupportsDescription", false));
                newLayout.Add(background);
            }
            XElement sequencer = XElement.Parse(MARKUP_SEQUENCER);
            sequencer.SetAttributeValue("propertyName", "menu");
            sequencer.SetAttributeValue("caption", "Menu Items:");
            sequencer.SetAttributeValue("elementType", "MenuItem");

            XElement seqItem = new XElement("SequencerItem",
                new XAttribute("propertyName", ""),
                new XAttribute("description", "Menu Item:"));

            // Type 1 is the single-line text field with spellcheck on.
            XElement itemTitle = XElement.Parse(GetMarkUpForPropertyType(1));
            itemTitle.SetAttributeValue("propertyName", "ItemTitle");
            itemTitle.SetAttributeValue("caption", "Title:");
            seqItem.Add(itemTitle);

            // Type 21 is the StoryboardLocation picker, so each item points at one storyboard.
            XElement destination = XElement.Parse(GetMarkUpForPropertyType(21));
            destination.SetAttributeValue("propertyName", "Destination");
            destination.SetAttributeValue("caption", "Destination:");
            seqItem.Add(destination);

            sequencer.Add(seqItem);

            newLayout.Add(sequencer);

            return newLayout.ToString();
        }

        /// <summary>
        /// Fixed layout that reads nothing from ppc: a Flash file picker, a spacer, a configuration
        /// asset, a short initial-command field and a multiline object data field of height 80.
        /// </summary>
        private string CreateFlashObject(PersistedPropertiesCollection ppc)
        {
            XElement newLayout = new XElement("Layout");
            newLayout.SetAttributeValue("category", "other");

            XElement flashFile = XElement.Parse(GetMarkUpForPropertyType(10));
            flashFile.SetAttributeValue("propertyName", "FlashObject");
            flashFile.SetAttributeValue("caption", "Flash file");
            newLayout.Add(flashFile);
            newLayout.Add(XElement.Parse(GetMarkUpForPropertyType(23)));

            XElement config = XElement.Parse(GetMarkUpForPropertyType(11));
            config.SetAttributeValue("propertyName", "ConfigurationFile");
            config.SetAttributeValue("caption", "Configuration file");
            newLayout.Add(config);

            XElement command = XElement.Parse(GetMarkUpForPropertyType(2));
            command.SetAttributeValue("propertyName", "InitialCommand");
            command.SetAttributeValue("caption", "Initial command");
            newLayout.Add(command);

            // Type 4 is multiline without spellcheck, unlike type 3, which suits the raw object
            // data entered here.
            XElement data = XElement.Parse(GetMarkUpForPropertyType(4));
            data.SetAttributeValue("propertyName", "ObjectData");
            data.SetAttributeValue("caption", "Object data");
            data.SetAttributeValue("height", 80);
            newLayout.Add(data);

            return newLayout.ToString();
        }

        /// <summary>
        /// Fixed layout that ignores ppc: a single-line spellchecked title and an additional
        /// multiline text field of height 80.
        /// </summary>
        private string CreateTitle(PersistedPropertiesCollection ppc)
        {
            XElement newLayout = new XElement("Layout");
            newLayout.SetAttributeValue("category", "layout");

            XElement titleText = XElement.Parse(GetMarkUpForPropertyType(1));
            titleText.SetAttributeValue("propertyName", "TitleText");
            titleText.SetAttributeValue("caption", "Title text");
            newLayout.Add(titleText);

            XElement additional = XElement.Parse(GetMarkUpForPropertyType(3));
            additional.SetAttributeValue("propertyName", "AdditionalText");
            additional.SetAttributeValue("caption", "additional text");
            additional.SetAttributeValue("height", 80);
            newLayout.Add(additional);

         
            return newLayout.ToString();
        }

        /// <summary>
        /// Reached through Convert for the summary key. It ignores ppc and sets the summary field's
        /// height to 200, whereas the parameterless overload used by the early summary check sets
        /// 300.
        /// </summary>
        private string CreateSummary(PersistedPropertiesCollection ppc)
        {
            XElement newLayout = new XElement("Layout");
            newLayout.SetAttributeValue("category", "layout");

            XElement body = XElement.Parse(GetMarkUpForPropertyType(3));
            body.SetAttributeValue("propertyName", "SummaryText");
            body.SetAttributeValue("caption", "Summary text");
            body.SetAttributeValue("height", 200);

            newLayout.Add(body);
            return newLayout.ToString();
        }

        /// <summary>
        /// Builds a placeholder form: a single-select list of types taken from PlaceholderTypes,
        /// then optional data text and asset fields. For example, "Video;Quiz" gives two listItem
        /// entries.
        /// </summary>
        private string CreatePlaceholder(PersistedPropertiesCollection ppc)
        {
            XElement newLayout = new XElement("Layout");
            newLayout.SetAttributeValue("category", "other");

            XElement placeholderType = XElement.Parse(GetMarkUpForPropertyType(5));
            placeholderType.SetAttributeValue("propertyName", "PlaceholderType");
            placeholderType.SetAttributeValue("caption", "Placeholder type");
            // The type list is split without trimming, so a trailing ';' adds an empty listItem.
            // Each value is kept as text, so it need not be valid markup.
            string[] phTypes = ppc.GetString("PlaceholderTypes", "").Split(';');
            // Each entry becomes a lowercase listItem child, as in the configuration list of
            // ConvertGeneralProps, and stored order is kept.
            for (int i = 0; i < phTypes.Length; i++)
                placeholderType.Add(new XElement("listItem", phTypes[i]));
            newLayout.Add(placeholderType);

            if (ppc.GetBoolean("SupportsPlaceholderData", false))
            {
                XElement data = XElement.Parse(GetMarkUpForPropertyType(3));
                data.SetAttributeValue("propertyName", "PlaceholderData");
                data.SetAttributeValue("caption", "Placeholder data");
                newLayout.Add(data);
            }
            if (ppc.GetBoolean("SupportsPlaceholderAsset", false))
            {
                XElement asset = XElement.Parse(GetMarkUpForPropertyType(11));
                asset.SetAttributeValue("propertyName", "Asset");
                asset.SetAttributeValue("caption", "Placeholder asset");
                newLayout.Add(asset);
            }
            return newLayout.ToString();
        }

        /// <summary>
        /// Rich-text form: an optional background graphic, with an optional alpha Number field
        /// nested under that same condition, then a rich text field fixed at height and max-height
        /// 150. The alpha field's default attribute takes DefaultBackgroundAlpha, or 100 when that
        /// key is missing.
        /// </summary>
        private string CreateRichText(PersistedPropertiesCollection ppc)
        {
            XElement newLayout = new XElement("Layout");
            newLayout.SetAttributeValue("category", "layout");

            if (ppc.GetBoolean("SupportsBackgroundGraphic", false))
            {
                XElement background = XElement.Parse(GetMarkUpForPropertyType(7));
                background.SetAttributeValue("propertyName", "Background");
                background.SetAttributeValue("caption", "Background");
                newLayout.Add(background);
                // Checked only inside the background branch, so SupportsBackgroundAlpha on its own
                // adds nothing.
                if (ppc.GetBoolean("SupportsBackgroundAlpha", false))
                {
                    XElement alpha = XElement.Parse(GetMarkUpForPropertyType(13));
                    alpha.SetAttributeValue("propertyName", "BackgroundAlpha");
                    alpha.SetAttributeValue("caption", "Background alpha");
                    alpha.SetAttributeValue("default", ppc.GetInt("DefaultBackgroundAlpha", 100));
                    newLayout.Add(alpha);
                }
            }

            // Type 28 is the text field with spellcheck, multiline and richText all set.
            XElement rtf = XElement.Parse(GetMarkUpForPropertyType(28));
            rtf.SetAttributeValue("propertyName", "rtfText");
            rtf.SetAttributeValue("caption", "rtf Text");
            rtf.SetAttributeValue("height", "150");
            rtf.SetAttributeValue("max-height", "150");
            newLayout.Add(rtf); 
            return newLayout.ToString();
        }

        /// <summary>
        /// Simulation form in which every field except Rules is optional. The order is: file asset,
        /// type list, evaluation checkbox, snapshot asset, initial sequence script, the Rules
        /// script, then the external graphic and asset. Both script fields use type 29, a
        /// ScriptField tagged with type "simulation". The initial sequence also gets max-height
        /// 200, while Rules gets only height 200.
        /// </summary>
        private string CreateSimulation(PersistedPropertiesCollection ppc)
        {
            XElement newLayout = new XElement("Layout");
            newLayout.SetAttributeValue("category", "simulation");
            if (ppc.GetBoolean("SupportsSimulationFile", false))
            {
                XElement simulation = XElement.Parse(GetMarkUpForPropertyType(11));
                simulation.SetAttributeValue("propertyName", "SimulationFile");
                simulation.SetAttributeValue("caption", "Simulation file");
                newLayout.Add(simulation);
            }
            if (ppc.GetBoolean("SupportsSimulationTypes", false))
            {
                XElement simulationType = XElement.Parse(GetMarkUpForPropertyType(5));
                simulationType.SetAttributeValue("propertyName", "SimulationType");
                simulationType.SetAttributeValue("caption", "simulationType");
                // SimulationTypes is split without trimming, so "A;B;" yields a third, empty
                // listItem, as in the placeholder list.
                string[] simTypes = ppc.GetString("SimulationTypes", "").Split(';');
                for (int i = 0; i < simTypes.Length; i++)
                    simulationType.Add(new XElement("listItem", simTypes[i]));
                newLayout.Add(simulationType);
            }
            if (ppc.GetBoolean("SupportsEvaluationMode", false))
            {
                XElement isQuestion = XElement.Parse(GetMarkUpForPropertyType(12));
                isQuestion.SetAttributeValue("propertyName", "IsQuestion");
                isQuestion.SetAttributeValue("caption", "Evaluation mode");
                newLayout.Add(isQuestion);
            }
            if (ppc.GetBoolean("SupportsSnapshot", false))
            {
                XElement snapshot = XElement.Parse(GetMarkUpForPropertyType(11));
                snapshot.SetAttributeValue("propertyName", "Snapshot");
                snapshot.SetAttributeValue("caption", "Snapshot");
                newLayout.Add(snapshot);
            }
            if (ppc.GetBoolean("SupportsInitialSequence", false))
            {
                XElement initialSequence = XElement.Parse(GetMarkUpForPropertyType(29));
                initialSequence.SetAttributeValue("propertyName", "InitialSequence");
                initialSequence.SetAttributeValue("caption", "Initial sequence");
                initialSequence.SetAttributeValue("height", "200");
                initialSequence.SetAttributeValue("max-height", "200");
                newLayout.Add(initialSequence);
            }
 
            // Rules is added unconditionally, so even a simulation type with no options set
            // produces a non-empty layout and reports Success.
            XElement rules = XElement.Parse(GetMarkUpForPropertyType(29));
            rules.SetAttributeValue("propertyName", "Rules");
            rules.SetAttributeValue("caption", "Rules");
            rules.SetAttributeValue("height", "200");
            newLayout.Add(rules);
            if (ppc.GetBoolean("SupportsExternalGraphic", false))
            {
                XElement graphic = XElement.Parse(GetMarkUpForPropertyType(7));
                graphic.SetAttributeValue("propertyName", "Graphic");
                graphic.SetAttributeValue("caption", "Graphic");
                newLayout.Add(graphic);
            }
            if (ppc.GetBoolean("SupportsExternalAsset", false))
            {
                XElement asset = XElement.Parse(GetMarkUpForPropertyType(11));
                asset.SetAttributeValue("propertyName", "Asset");
                asset.SetAttributeValue("caption", "Asset");
                newLayout.Add(asset);
            }
            return newLayout.ToString();
        }

        /// <summary>
        /// Called only from the early "summary" check in _beginConversion. The height is given as
        /// the string "300", which serialises the same way the integer would.
        /// </summary>
        private string CreateSummary()
        {
            XElement newLayout = new XElement("Layout");
            newLayout.SetAttributeValue("category", "layout");

            XElement body = XElement.Parse(GetMarkUpForPropertyType(3));
            body.SetAttributeValue("propertyName", "SummaryText");
            body.SetAttributeValue("caption", "Summary text");
            body.SetAttributeValue("height", "300");

            newLayout.Add(body);
            return newLayout.ToString();
        }


        /// <summary>
        /// Loads a manifest resource embedded in this assembly as text. GetManifestResourceStream
        /// returns null for an unknown name, and the StreamReader constructor then throws
        /// ArgumentNullException. The reader is disposed, which closes the stream, once all the
        /// text has been read.
        /// </summary>
        private string GetTemplate(string templateResource)
        {
            string resource;
            using (StreamReader reader = new StreamReader(Assembly.GetExecutingAssembly().GetManifestResourceStream(templateResource)))
            {
                resource = reader.ReadToEnd();
            }
            return resource;
        }

        /// <summary>
        /// Appends one control per field definition to itemElement, in the order of the fields.
        /// Each field's PropertyType picks the markup. A missing type, read as -1, or any value
        /// outside 1 to 29 gives empty markup, and that field is skipped without notice. The switch
        /// below then runs on the parsed element's name, so it is the markup, not the raw number,
        /// that decides which attributes are filled.
        /// </summary>
        private void AddChildItem(XElement itemElement, ChildElementCollection fields)
        {
            foreach (ChildElement child in fields)
            {
                // -1 is the fallback for a field with no stored type, and GetMarkUpForPropertyType
                // has no case for it.
                int propertyType = child.GetInt("PropertyType", -1);
                string markup = GetMarkUpForPropertyType(propertyType);
                if (!String.IsNullOrEmpty(markup))
                {
                    XElement childItem = XElement.Parse(markup);
                    // Names are compared in lower case. Instructions covers types 25 and 26, and
                    // List covers types 5 and 6.
                    switch (childItem.Name.ToString().ToLower())
                    {
                        case "instructions":
                            // Instructions carry their caption as element text instead of an
                            // attribute, with no propertyName.
                            childItem.Value = child.GetString("Caption", "FieldProp");
                            break;
                        case "sectiontitle":
                            // A section title gets only a caption, since its seed markup has no
                            // propertyName.
                            childItem.SetAttributeValue("caption", child.GetString("Caption", "FieldProp"));
                            break;
                        case "list":
                            // there are _possible_ errors in the properties. we'll sanitize the values.
                            var values = child.GetString("Values", "").Trim(';');
                            // For example, ";Red;;Blue;" trims to "Red;;Blue" and splits into
                            // three parts. The empty middle part is dropped, giving two ListItem
                            // children.
                            var items = values.Split(';');
                            for (int j = 0; j < items.Length; j++)
                            {
                                string item = items[j];
                                if (!String.IsNullOrEmpty(item))
                                {
                                    XElement list = new XElement("ListItem");
                                    // Setting Value escapes the text, so list values here need not
                                    // be valid markup.
                                    list.Value = item;
                                    childItem.Add(list);
                                }
                            }
                            
                            // Name and caption are set after the items are added, so the list
                            // keeps its values and also gets its labels.
                            childItem.SetAttributeValue("propertyName", child.GetString("PropertyName", "FieldProp"));
                            childItem.SetAttributeValue("caption", child.GetString("Caption", "FieldProp"));
                            break;
                        case "graphic":
                            // Graphics also take showDescription from the media options. showNotes
                            // is not set here, unlike the builders' own graphic fields.
                            childItem.SetAttributeValue("showDescription", _mediaProps.GetBoolean("SupportsDescription", false));
                            childItem.SetAttributeValue("propertyName", child.GetString("PropertyName", "FieldProp"));
                            childItem.SetAttributeValue("caption", child.GetString("Caption", "FieldProp"));
                            break;
                        // Section breaks and spacers take no name or caption and are appended
                        // bare.
                        case "sectionbreak":
                            break;
                        case "spacer":
                            break;
                        // Every other control lands here, including Font (type 20), whose seed has
                        // no attributes at all. SetAttributeValue creates propertyName and caption
                        // where they are absent.
                        default:
                            childItem.SetAttributeValue("propertyName", child.GetString("PropertyName", "FieldProp"));
                            childItem.SetAttributeValue("caption", child.GetString("Caption", "FieldProp"));
                            break;
                    }
                    // Reached only when markup was found, so skipped field types leave nothing in
                    // the layout.
                    itemElement.Add(childItem);
                }
            }
        }

        /// <summary>
        /// Maps the numeric field types used in stored definitions to seed markup for the editor
        /// controls. Callers parse the returned string each time, so every use gets an independent
        /// element. Some types share markup: 15 and 18 both give Position, and 25 and 26 both give
        /// Instructions. Any other number returns an empty string, which AddChildItem treats as a
        /// signal to skip the field.
        /// </summary>
        private string GetMarkUpForPropertyType(int propertyType)
        {
            switch (propertyType)
            {
                // The text variants differ only in their flags: 1 adds spellcheck, 2 has none, 3
                // adds spellcheck and multiline, 4 is multiline only, and 28 further adds
                // richText.
                case 1: // FFTEXT
                    return "<TextField propertyName=\"\" caption=\"\" spellcheck=\"true\" />";
                case 2: // FFTEXTSHORT
                    return "<TextField propertyName=\"\" caption=\"\" />";
                case 3: // FFTEXTLONG
                    return "<TextField propertyName=\"\" caption=\"\" spellcheck=\"true\" multiline=\"true\" />";
                case 4: // FFCOMMAND
                    return "<TextField propertyName=\"\" caption=\"\" multiline=\"true\" />";
                case 5: // FFLIST
                    return "<List propertyName=\"\" caption=\"\"></List>";
                case 6: // FFMULTILIST
                    return "<List propertyName=\"\" caption=\"\" multiselect=\"true\"></List>";
                case 7: // FFFILEGURAPHIC
                    return "<Graphic propertyName=\"\" caption=\"\" />";
                case 8: // FFFILEVIDEO
                    return "<Video propertyName=\"\" caption=\"\" />";
                case 9: // FFFILEAUDIO
                    return "<Audio propertyName=\"\" caption=\"\" />";
                case 10: // FFFILEFLASH
                    return "<Flash propertyName=\"\" caption=\"\" />";
                case 11: // FFFILEOTHER
                    return "<Asset propertyName=\"\" caption=\"\" />";
                case 12: // FFBOOLEAN
                    return "<Checkbox propertyName=\"\" caption=\"\" />";
                case 13: // FFNUMBER
                    return "<Number propertyName=\"\" caption=\"\" />";
                case 14: // FFOFFSET
                    return "<Offset propertyName=\"\" caption=\"\" />";
                case 15: // FFPOSITION
                    return "<Position propertyName=\"\" caption=\"\" />";
                case 16: // FFSIZE
                    return "<Size propertyName=\"\" caption=\"\" />";
                case 17: // FFRECT
                    return "<Rectangle propertyName=\"\" caption=\"\" />";
                case 18: // FFPOINT
                    return "<Position propertyName=\"\" caption=\"\" />";
                case 19: // FFCOLOR - color control only, no graphic preview
                    return "<Color propertyName=\"\" caption=\"\" />";
                case 20: // FFFONT font control, no preview
                    // The Font seed carries no propertyName or caption; AddChildItem's default
                    // branch adds both.
                    return "<Font />";
                case 21: // FFSTORYBOARD,
                    return "<StoryboardLocation propertyName=\"\" caption=\"\" />";
                case 22: // FFSTORYBOARD_RANGE,
                    return "<StoryboardRange propertyName=\"\" caption=\"\" />";
                case 23: // FFSPACER
                    // Spacer and SectionBreak carry no attributes, and AddChildItem leaves them
                    // that way.
                    return "<Spacer/>";
                case 24: // FFSECTIONBREAK
                    return "<SectionBreak/>";
                case 25: // FFINSTRUCTIONS
                    return "<Instructions></Instructions>";
                case 26: // FFTITLE
                    return "<Instructions></Instructions>";
                case 27: // FFSECTIONTITLE
                    return "<SectionTitle caption=\"\" />";
                case 28: // FFRICHTEXT
                    return "<TextField propertyName=\"\" caption=\"\" spellcheck=\"true\" multiline=\"true\" richText=\"true\" />";
                case 29: // FFSCRIPT
                    return "<ScriptField propertyName=\"\" caption=\"\" type=\"simulation\" />";
                // Unknown numbers, including the -1 fallback, fall through to an empty string.
                default:
                    return "";

            }
        }

    }
}
