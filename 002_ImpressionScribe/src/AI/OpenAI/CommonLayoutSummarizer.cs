/*
 * Turns a layout XML document into a CommonLayoutSummary, a tree of property definitions and
 * child-element collections shaped for JSON serialization. FromXml parses the text, hands the root
 * to FromXElement, then appends five fixed storyboard-level properties after whatever the layout
 * yields. FromXElement looks only at the root's direct children: described elements with a
 * propertyName become properties, and each sequencer becomes a collection whose items become child
 * templates. Templates that share one property signature may be renamed to the collection's name,
 * and exact duplicates are then dropped. The helpers read attributes and direct meta children,
 * matching names case-insensitively.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using System.Text.Json;
using System.Text.Json.Serialization;

namespace ImpressionScribe.AI.OpenAI
{
    /// <summary>
    /// Stateless apart from the two read-only name sets at the bottom, so calls share no mutable
    /// state.
    /// </summary>
    public static class CommonLayoutSummarizer
    {
        /// <summary>
        /// True when any direct meta child has no name attribute, an empty name, or the name
        /// "description". A meta with empty text still counts here, while GetDirectDescriptionMeta
        /// drops blank texts, so an element can qualify yet end up with an empty description.
        /// </summary>
        private static bool HasDirectDescriptionMeta(XElement element)
        {
            return element.Elements().Any(m =>
                string.Equals(m.Name.LocalName, "meta", StringComparison.OrdinalIgnoreCase) &&
                (string.IsNullOrEmpty((string)m.Attribute("name")) ||
                 string.Equals((string)m.Attribute("name"), "description", StringComparison.OrdinalIgnoreCase)));
        }

        /// <summary>
        /// The propertyName attribute only has to exist here; empty or whitespace names pass this
        /// test and are skipped later by the callers. An element with a propertyName but no
        /// description meta is left out of the summary entirely.
        /// </summary>
        private static bool IsEligibleLeafPropertyDesc(XElement e)
        {
            return e.Attribute("propertyName") != null && HasDirectDescriptionMeta(e);
        }

        /// <summary>
        /// Completion tokens offered for the CompleteWhen property.
        /// </summary>
        private static List<string> BuildCompleteWhenAllowedValuesGlobal()
        {
            // Every token ends with ';' and has a matching entry in
            // BuildCompleteWhenDescriptionGlobal. A new list is built on each call, so one
            // summary's list is never shared with another.
            return new List<string>
            {
                "specificActionsComplete;",
                "canvasActionsComplete;",
                "childrenComplete;",
                "narrationComplete;",
                "commonActionsComplete;",
                "objectDefined;",
                "destinationsComplete;",
                "answerEvaluated;",
                "answerCorrect;",
                "presentationComplete;",
                "simulationStateReady;",
                "additionalActionsComplete;"
            };
        }

        // Reads the layout into the structured summary and adds the
        // storyboard-level properties every storyboard has.
        public static CommonLayoutSummary FromXml(string xml)
        {
            // Empty or whitespace input gives a summary with a null category and no layout
            // properties, but it still receives the five fixed properties below.
            CommonLayoutSummary summary;
            if (string.IsNullOrWhiteSpace(xml)) summary = new CommonLayoutSummary();
            else
            {
                // XDocument.Parse throws on malformed XML, so bad layout text surfaces as an
                // exception rather than an empty summary.
                var root = XDocument.Parse(xml, LoadOptions.PreserveWhitespace | LoadOptions.SetLineInfo).Root
                           ?? throw new InvalidOperationException("Layout XML is missing a root element.");
                summary = FromXElement(root);
            }

            // properties has a public setter and could be null, so it is restored before the Add
            // calls that follow.
            if (summary.properties == null) summary.properties = new List<PropertyDefinition>();

            //
            // COMPLETION CRITERIA
            //
            summary.properties.Add(new PropertyDefinition
            {
                propertyName = "CompleteWhen",
                caption = "Completion Criteria",
                description = BuildCompleteWhenDescriptionGlobal(),
                controlType = "List",
                propertyType = "stringProp",
                allowedValues = BuildCompleteWhenAllowedValuesGlobal(),
                path = "CompleteWhen",
                isWritable = true,
                multiSelect = true
            });


            // STUDENT DIRECTIONS
            summary.properties.Add(new PropertyDefinition
            {
                propertyName = "StudentDirections",
                caption = "Student directions",
                description = "A short instruction for the user to complete the storyboard.",
                controlType = "List",
                propertyType = "stringProp",
                path = "StudentDirections",
                isWritable = true,
                required=true
            });

            //
            // AUTO ADVANCE WHEN COMPLETE
            //
            summary.properties.Add(new PropertyDefinition
            {
                propertyName = "AutoAdvanceWhen",
                caption = "Auto-advance when complete",
                description = "Added when the lesson should auto-advance when the storyboard is complete.",
                controlType = "Textfield",
                propertyType = "stringProp",
                path = "AutoAdvanceWhen",
                isWritable = true,
                allowedValues = new List<string> { "complete;" }
            });

            //
            // NEXT AND BACK BUTTONS ENABLED/DISABLED
            //
            summary.properties.Add(new PropertyDefinition
            {
                propertyName = "NextButtonEnabled",
                caption = "Next button enabled",
                description = "Determines when the next button is enabled. If there are actions, either in the specific or common layouts, `whenComplete;` is typically used, else `always;` is used. You might use `never;` at the end of the lesson or if there is other navigation that is being used.",
                controlType = "Textfield",
                propertyType = "stringProp",
                path = "NextButtonEnabled",
                isWritable = true,
                required = true,
                allowedValues = new List<string> { "whenComplete;", "always;", "never;" }
            });
            // Unlike NextButtonEnabled, this offers no whenComplete; token, only always; and
            // never;.
            summary.properties.Add(new PropertyDefinition
            {
                propertyName = "BackButtonEnabled",
                caption = "Back button enabled",
                description = "Determines when the back button is enabled. It is typically `always;`, but you may want to set this at the beginning of an assessment (as an example), so the user can't go back once the assessment starts.",
                controlType = "Textfield",
                propertyType = "stringProp",
                path = "BackButtonEnabled",
                isWritable = true,
                required = true,
                allowedValues = new List<string> { "always;", "never;" }
            });

            // The fixed properties come after the layout's own properties in the list because they
            // are appended last.
            return summary;
        }


        /// <summary>
        /// Builds the summary from the layout alone; the storyboard-level extras are added only by
        /// FromXml.
        /// </summary>
        public static CommonLayoutSummary FromXElement(XElement layoutRoot)
        {
            if (layoutRoot == null) throw new ArgumentNullException(nameof(layoutRoot));

            // category stays null when the root has no category attribute.
            var summary = new CommonLayoutSummary
            {
                category = (string)layoutRoot.Attribute("category"), // could be null in some layouts
                schemaVersion = "1.0"
            };

            // Only search the direct children of the root element: 
            foreach (var e in layoutRoot.Elements().Where(e => !SequencerNames.Contains(e.Name.LocalName) && IsEligibleLeafPropertyDesc(e)))
            {
                var propName = (string)e.Attribute("propertyName");
                // Eligibility only checked that the attribute exists, so blank names are filtered
                // here.
                if (string.IsNullOrWhiteSpace(propName)) continue;

                // At the top level path equals the property name. controlType keeps the element's
                // own casing, while propertyType comes from a lower-cased lookup.
                summary.properties.Add(new PropertyDefinition
                {
                    propertyName = propName,
                    caption = (string)e.Attribute("caption"),
                    description = GetDirectDescriptionMeta(e),
                    controlType = e.Name.LocalName,
                    propertyType = GetPropertyType(e.Name.LocalName),
                    textFormat = GetTextFormat(e),
                    supportsAssetDimensions = GetSupportsAssetDimensions(e),
                    allowedValues = GetAllowedValuesIfList(e),
                    path = propName,
                    isWritable = GetIsWritable(e),
                    required = GetIsRequired(e),
                });
            }

            // Each sequencer becomes a child element collection.
            foreach (var seq in layoutRoot.Elements().Where(e => SequencerNames.Contains(e.Name.LocalName)))
            {
                // The sequencer's property name; its items are placed under it.
                var sequencerPropertyName = (string)seq.Attribute("propertyName") ?? string.Empty;

                // A sequencer without propertyName gets an empty name and path, and CombinePath
                // then leaves that empty segment out of its items' paths.
                var coll = new ChildElementCollectionDefinition
                {
                    propertyName = sequencerPropertyName,
                    caption = (string)seq.Attribute("caption"),
                    description = GetDirectDescriptionMeta(seq),
                    collectionType = seq.Name.LocalName, // Sequencer etc
                    path = sequencerPropertyName
                };

                // Templates are gathered first because the collapse decision below needs to see
                // all of them at once.
                var childTemplates = new List<ChildElementDefinition>();

                // Only elements named in SequencerItemNames become templates; meta and any other
                // children of the sequencer are ignored here.
                foreach (var item in seq.Elements().Where(e => SequencerItemNames.Contains(e.Name.LocalName)))
                {
                    var itemPropName = (string)item.Attribute("propertyName") ?? string.Empty;
                    // For sequencer "steps" and item "step" this gives "steps/step". An item with
                    // no propertyName gives just "steps".
                    var itemPath = CombinePath(coll.path, itemPropName);

                    // type is the sequencer's name, or the item's own name when the sequencer has
                    // none. layoutElementType falls back from the item's elementType attribute to
                    // the sequencer's, then to "".
                    var child = new ChildElementDefinition
                    {
                        propertyName = itemPropName,
                        templatePropertyName = itemPropName,
                        type = string.IsNullOrWhiteSpace(sequencerPropertyName) ? itemPropName : sequencerPropertyName,
                        caption = (string)item.Attribute("caption"),
                        description = GetDirectDescriptionMeta(item),
                        layoutElementType = item.Attribute("elementType")?.Value ?? seq.Attribute("elementType")?.Value ?? "",
                        path = itemPath
                    };

                    // Direct properties of the item only:
                    foreach (var p in item.Elements().Where(IsEligibleLeafPropertyDesc))
                    {
                        var pProp = (string)p.Attribute("propertyName");
                        if (string.IsNullOrWhiteSpace(pProp)) continue;

                        // The path nests under the item, as in "steps/step/title".
                        child.properties.Add(new PropertyDefinition
                        {
                            propertyName = pProp,
                            caption = (string)p.Attribute("caption"),
                            description = GetDirectDescriptionMeta(p),
                            controlType = p.Name.LocalName,
                            propertyType = GetPropertyType(p.Name.LocalName),
                            textFormat = GetTextFormat(p),
                            supportsAssetDimensions = GetSupportsAssetDimensions(p),
                            allowedValues = GetAllowedValuesIfList(p),
                            path = CombinePath(itemPath, pProp),
                            isWritable = GetIsWritable(p),
                            required = GetIsRequired(p)
                        });
                    }

                    // An item with neither a description meta nor any usable property is dropped.
                    if (HasDirectDescriptionMeta(item) || child.properties.Count > 0)
                    {
                        childTemplates.Add(child);
                    }
                }

                // Checked once per sequencer, after every template for it is known.
                var useCollectionPathForChildren = ShouldUseCollectionPropertyNameForChildren(sequencerPropertyName, childTemplates);

                foreach (var child in childTemplates)
                {
                    if (useCollectionPathForChildren)
                    {
                        // For sequencer "slides" with items "slide1" and "slide2" that each hold
                        // only a title TextField, both templates are renamed "slides" with path
                        // "slides/slides". templatePropertyName still keeps "slide1" and "slide2".
                        child.propertyName = sequencerPropertyName;
                        child.path = CombinePath(coll.path, sequencerPropertyName);

                        // Property paths are rebuilt from the new child path, giving
                        // "slides/slides/title"; entries with blank names keep their old path.
                        foreach (var property in child.properties.Where(property => property != null && !string.IsNullOrWhiteSpace(property.propertyName)))
                        {
                            property.path = CombinePath(child.path, property.propertyName);
                        }
                    }

                    // After a collapse, every template matches the first on name, type and
                    // signature, so only the first is kept along with its caption and description.
                    // Without a collapse, items with different names all survive.
                    AddOrMergeChildDefinition(coll.children, child);
                }

                // A sequencer is listed only if it has its own description meta or at least one
                // surviving child.
                if (HasDirectDescriptionMeta(seq) || coll.children.Count > 0)
                {
                    summary.childElementCollections.Add(coll);
                }
            }

            return summary;
        }

        /// <summary>
        /// Null or blank parts are dropped before joining, so ("a", "", "b") gives "a/b", and
        /// all-blank input gives "".
        /// </summary>
        private static string CombinePath(params string[] parts)
        {
            return string.Join("/", (parts ?? Array.Empty<string>()).Where(s => !string.IsNullOrWhiteSpace(s)));
        }

        /// <summary>
        /// Collapsing needs a named collection and at least two templates. Null templates are
        /// skipped when counting signatures. Templates with no properties all have the signature
        /// "", so two description-only items also collapse.
        /// </summary>
        private static bool ShouldUseCollectionPropertyNameForChildren(string collectionPropertyName, IList<ChildElementDefinition> childTemplates)
        {
            if (string.IsNullOrWhiteSpace(collectionPropertyName) || childTemplates == null || childTemplates.Count < 2)
            {
                return false;
            }

            var signatures = childTemplates
                .Where(child => child != null)
                .Select(BuildChildTemplateSignature)
                .Distinct(StringComparer.Ordinal)
                .ToList();

            // Collapse only when every child template has the same signature.
            return signatures.Count == 1;
        }

        /// <summary>
        /// Nothing is merged into an existing entry. The candidate is simply added when no match
        /// exists, and otherwise it is discarded. Either argument being null makes the call a
        /// no-op.
        /// </summary>
        private static void AddOrMergeChildDefinition(ICollection<ChildElementDefinition> target, ChildElementDefinition candidate)
        {
            if (target == null || candidate == null)
            {
                return;
            }

            // propertyName and type are compared case-insensitively, and the signature is compared
            // ordinally, so differing controlType casing counts as a different template.
            var existing = target.FirstOrDefault(child =>
                child != null &&
                string.Equals(child.propertyName, candidate.propertyName, StringComparison.OrdinalIgnoreCase) &&
                string.Equals(child.type, candidate.type, StringComparison.OrdinalIgnoreCase) &&
                string.Equals(BuildChildTemplateSignature(child), BuildChildTemplateSignature(candidate), StringComparison.Ordinal));

            if (existing == null)
            {
                target.Add(candidate);
            }
        }

        /// <summary>
        /// Properties with blank names are skipped, and the rest are sorted by name ignoring case.
        /// Each becomes name~controlType~propertyType~textFormat~values, with the values joined by
        /// commas and the entries joined by '|'. A title TextField gives
        /// "title~TextField~stringProp~plainText~". Caption, description, required and isWritable
        /// are left out, so templates that differ only in those match.
        /// </summary>
        private static string BuildChildTemplateSignature(ChildElementDefinition child)
        {
            if (child?.properties == null || child.properties.Count == 0)
            {
                return string.Empty;
            }

            return string.Join("|", child.properties
                .Where(property => property != null && !string.IsNullOrWhiteSpace(property.propertyName))
                .OrderBy(property => property.propertyName, StringComparer.OrdinalIgnoreCase)
                .Select(property => string.Join("~",
                    property.propertyName ?? string.Empty,
                    property.controlType ?? string.Empty,
                    property.propertyType ?? string.Empty,
                    property.textFormat ?? string.Empty,
                    string.Join(",", (property.allowedValues ?? new List<string>()).Where(value => !string.IsNullOrWhiteSpace(value))))));
        }

        /// <summary>
        /// Metas with the texts " A " and "B" give "A B". With no qualifying meta, or only blank
        /// ones, the result is "".
        /// </summary>
        private static string GetDirectDescriptionMeta(XElement element)
        {
            // Read only direct <meta name="description">
            var texts = element.Elements()
                .Where(e => string.Equals(e.Name.LocalName, "meta", StringComparison.OrdinalIgnoreCase))
                .Where(m =>
                {
                    var name = (string)m.Attribute("name");
                    return string.IsNullOrEmpty(name) ||
                           string.Equals(name, "description", StringComparison.OrdinalIgnoreCase);
                })
                .Select(m => (m.Value ?? string.Empty).Trim())
                .Where(s => !string.IsNullOrWhiteSpace(s));

            return string.Join(" ", texts);
        }

        /// <summary>
        /// Only TextField elements, in any case, get a format, and null hides the field in JSON. A
        /// missing richText attribute or any value other than true gives plainText. An empty value
        /// falls through to html, the same as "true".
        /// </summary>
        private static string GetTextFormat(XElement element)
        {
            if (element == null || !string.Equals(element.Name.LocalName, "TextField", StringComparison.OrdinalIgnoreCase))
            {
                return null;
            }

            var richTextAttr = element.Attribute("richText");
            if (richTextAttr == null)
            {
                // Default: plain text
                return "plainText";
            }

            var value = (richTextAttr.Value ?? string.Empty).Trim();
            if (!string.IsNullOrEmpty(value) && !string.Equals(value, "true", StringComparison.OrdinalIgnoreCase))
            {
                // Any value other than true: plain text.
                return "plainText";
            }

            return "html";
        }

        /// <summary>
        /// Returns true only for a Graphic whose showDimensions is "true" after trimming, ignoring
        /// case. It never returns false, so the field is otherwise omitted from JSON.
        /// </summary>
        private static bool? GetSupportsAssetDimensions(XElement element)
        {
            if (element == null || !string.Equals(element.Name.LocalName, "Graphic", StringComparison.OrdinalIgnoreCase))
            {
                return null;
            }

            var showDimensionsAttr = element.Attribute("showDimensions");
            if (showDimensionsAttr == null)
            {
                return null;
            }

            var value = (showDimensionsAttr.Value ?? string.Empty).Trim();
            return string.Equals(value, "true", StringComparison.OrdinalIgnoreCase) ? true : null;
        }

        /// <summary>
        /// Only the first writable meta is read.
        /// </summary>
        private static bool GetIsWritable(XElement element)
        {
            // Read only direct <meta name="writable">
            var meta = element.Elements()
                .FirstOrDefault(e => string.Equals(e.Name.LocalName, "meta", StringComparison.OrdinalIgnoreCase) && string.Equals((string)e.Attribute("name"), "writable", StringComparison.OrdinalIgnoreCase));

            if (meta == null) return true;    // If not specified, default to true


            var value = (meta.Value ?? string.Empty).Trim();

            if (string.IsNullOrEmpty(value)) return true; // if empty, not specified, default to true


            var lower = value.ToLowerInvariant();
            // These five words, in any case, are the only way to get false. "False" is already
            // caught here, so TryParse below can only confirm true.
            if (lower == "false" || lower == "0" || lower == "no" || lower == "n" || lower == "off") return false;

            if (bool.TryParse(value, out var parsed)) return parsed;

            // Unknown value: treat as true
            return true;
        }


        /// <summary>
        /// Only List elements yield values: the trimmed, non-blank ListItem texts in document
        /// order. Any other element gets an empty list, never null.
        /// </summary>
        private static List<string> GetAllowedValuesIfList(XElement element)
        {
            if (string.Equals(element.Name.LocalName, "List", StringComparison.OrdinalIgnoreCase))
            {
                return element.Elements()
                    .Where(e => string.Equals(e.Name.LocalName, "ListItem", StringComparison.OrdinalIgnoreCase))
                    .Select(li => (li.Value ?? string.Empty).Trim())
                    .Where(v => !string.IsNullOrWhiteSpace(v))
                    .ToList();
                
            }

            return new List<string>();
        }

        /// <summary>
        /// Only the first required meta is read. A missing meta, an empty value or any unrecognised
        /// text gives false.
        /// </summary>
        private static bool GetIsRequired(XElement element)
        {
            // Read only direct <meta name="required">
            var meta = element.Elements()
                .FirstOrDefault(e => string.Equals(e.Name.LocalName, "meta", StringComparison.OrdinalIgnoreCase) && string.Equals((string)e.Attribute("name"), "required", StringComparison.OrdinalIgnoreCase));

            if (meta == null) return false;    // If not specified, default to false


            var value = (meta.Value ?? string.Empty).Trim();

            if (string.IsNullOrEmpty(value)) return false; // if empty, not specified, default to false


            var lower = value.ToLowerInvariant();
            // Only true, 1, yes, y and on, in any case, make a property required.
            return lower == "true" || lower == "1" || lower == "yes" || lower == "y" || lower == "on";
        }

        /// <summary>
        /// Each of the twelve tokens in BuildCompleteWhenAllowedValuesGlobal is explained here, so
        /// a token added to one list needs a matching entry in the other.
        /// </summary>
        private static string BuildCompleteWhenDescriptionGlobal()
        {
            return
                "Multi-select completion rules (tokens end with ';'). Use those relevant to this storyboard/category. " +
                "With no rule the storyboard is complete as soon as it loads, so leave it empty only when viewing it is enough: " +
                "specificActionsComplete; = child actions in <children/cec> true | " +
                "canvasActionsComplete; = child actions type='canvasElement' true | " +
                "childrenComplete; = all child storyboards complete | " +
                "narrationComplete; = audio finished | " +
                "commonActionsComplete; = actions in <properties/cec> true | " +
                "objectDefined; = the content's own object reports completion (not for simulation steps) | " +
                "destinationsComplete; = all locations visited | " +
                "answerEvaluated; = question evaluated (category='question') | " +
                "answerCorrect; = answered correctly (category='question') | " +
                "presentationComplete; = presentation timeline complete (category='presentation') | " +
                "simulationStateReady; = the step's advance conditions are met; required on every simulation step (category='simulation') | " +
                "additionalActionsComplete; = required sim actions complete (category='simulation').";
        }

        // Map layout control types to property types for the model.
        private static string GetPropertyType(string controlType)
        {
            // The lookup ignores case. Any unlisted control name yields "ignore", but that
            // property is still listed. Number yields the text "intProp or floatProp" rather than
            // a single type.
            switch (controlType.ToLower())
            {
                case "textfield": return "stringProp";
                case "checkbox": return "boolProp";
                case "number": return "intProp or floatProp";
                case "graphic": return "assetProp";
                case "audio": return "assetProp";
                case "video": return "assetProp";
                case "asset": return "assetProp";
                case "color": return "colorProp";
                case "mediapackage": return "packageProp";
                case "radiogroup": return "stringProp";
                case "list": return "stringProp";
                case "scriptfield": return "stringProp";
                case "storyboardlocation": return "locationProp";
                case "storyboardrange": return "locationProp";
                case "size": return "rectProp";
                case "offset": return "rectProp";
                case "position": return "rectProp";
                case "rectangle": return "rectProp";
                default: return "ignore";
            }
        }

        /// <summary>Elements that introduce a sequence; their items are SequencerItemNames.</summary>
        private static readonly HashSet<string> SequencerNames = new(StringComparer.OrdinalIgnoreCase)
        {
            "Sequencer", "AudioSequencer", "VideoSequencer", "TimeSequencer"
        };

        /// <summary>Elements that describe one sequence item (not sequences or properties).</summary>
        private static readonly HashSet<string> SequencerItemNames = new(StringComparer.OrdinalIgnoreCase)
        {
            "SequencerItem", "AudioSequencerItem", "VideoSequencerItem", "TimeSequencerItem"
        };
    }

    /// <summary>
    /// The lower-case member names become the JSON keys unchanged under System.Text.Json's default
    /// options.
    /// </summary>
    public class CommonLayoutSummary
    {
        public string category { get; set; }
        /// <summary>
        /// FromXElement also sets this value explicitly, so both paths give "1.0".
        /// </summary>
        public string schemaVersion { get; set; } = "1.0";
        /// <summary>
        /// Both lists start empty so FromXElement can add to them without null checks.
        /// </summary>
        public List<ChildElementCollectionDefinition> childElementCollections { get; set; } = new();
        public List<PropertyDefinition> properties { get; set; } = new();
    }

    /// <summary>
    /// path equals propertyName, and children holds deduplicated templates.
    /// </summary>
    public class ChildElementCollectionDefinition
    {
        public string propertyName { get; set; }
        public string caption { get; set; }
        public string description { get; set; }
        public string collectionType { get; set; }
        public string path { get; set; }
        public List<ChildElementDefinition> children { get; set; } = new();
    }

    /// <summary>
    /// After a collapse, propertyName holds the collection's name while templatePropertyName keeps
    /// the item's own propertyName.
    /// </summary>
    public class ChildElementDefinition
    {
        public string propertyName { get; set; }
        public string templatePropertyName { get; set; }
        public string caption { get; set; }
        public string description { get; set; }
        public string type { get; set; }
        /// <summary>
        /// Taken from the item's elementType attribute, else the sequencer's, else "".
        /// </summary>
        public string layoutElementType { get; set; }
        public string path { get; set; }
        public List<PropertyDefinition> properties { get; set; } = new();
    }

    public class PropertyDefinition
    {
        public string propertyName { get; set; }
        public string caption { get; set; }
        public string description { get; set; }
        public string controlType { get; set; }
        public string propertyType { get; set; }
        /// <summary>
        /// Null for every control except TextField, so the key is omitted for them.
        /// </summary>
        [JsonIgnore(Condition = JsonIgnoreCondition.WhenWritingNull)]
        public string textFormat { get; set; }
        /// <summary>
        /// Omitted from JSON unless a Graphic asked to show dimensions.
        /// </summary>
        [JsonIgnore(Condition = JsonIgnoreCondition.WhenWritingNull)]
        public bool? supportsAssetDimensions { get; set; }

        /// <summary>
        /// Path to the property; each '/' separates a nested level.
        /// </summary>
        public string path { get; set; }

        /// <summary>
        /// Defaults to false, matching GetIsRequired when no required meta is present.
        /// </summary>
        public bool required { get; set; }
        /// <summary>
        /// An empty default, so a definition built without allowed values still serializes an empty
        /// list rather than null.
        /// </summary>
        public List<string> allowedValues { get; set; } = new();
        /// <summary>
        /// Defaults to true, matching GetIsWritable when no writable meta is present.
        /// </summary>
        public bool isWritable { get; set; } = true;
        /// <summary>
        /// The summarizer sets this only for CompleteWhen.
        /// </summary>
        public bool multiSelect { get; set; } = false;
        /// <summary>
        /// The summarizer never assigns this, so it stays null in the summaries built here.
        /// </summary>
        public AppliesWhen appliesWhen { get; set; }
    }
}
