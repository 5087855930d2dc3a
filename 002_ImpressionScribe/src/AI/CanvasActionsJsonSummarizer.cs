/*
 * Turns the canvas Actions settings into a JSON catalog for storyboard authoring, and checks
 * storyboard JSON against those settings. SummarizeActionsToJson parses an Actions ppc XML export
 * and decodes each action's embedded <Action> layout into property summaries. It adds the element
 * kinds each action may sit on and serializes the result with a fixed canvas element spec and the
 * canvas size. The validators walk a Newtonsoft storyboard tree for objects whose type is
 * canvasElement, then check that a canvas layout has at least one, that each action sits on an
 * allowed kind, and that Dimensions are usable. ReadAllowedElementKinds reads the masks from the
 * project's own Actions settings on every call, while SummarizeActionsToJson reads them from the
 * XML it is given.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using ImpressionScribe.Dialogs;
using ImpressionScribe.Properties;
using Impression.Persistence;
using Newtonsoft.Json;

namespace ImpressionScribe.AI
{
    /// <summary>
    /// Stateless helpers. The kind name table is the only static data, and nothing writes to it.
    /// </summary>
    public static class CanvasActionsJsonSummarizer
    {
        /// <summary>
        /// Maps each single element kind flag to the name used in messages and in the catalog's
        /// allowedOn lists. The order of the entries sets the order of KindNames output, so a mask
        /// of Text|Rectangle always lists "shape:rectangle" before "text". Ellipse is published as
        /// "shape:circle" to match the ShapeType value the spec tells authors to use.
        /// </summary>
        private static readonly (CanvasElementTypes Bit, string Name)[] KindNameTable = new[]
        {
            (CanvasElementTypes.Rectangle, "shape:rectangle"),
            (CanvasElementTypes.Ellipse,  "shape:circle"),
            (CanvasElementTypes.Polygon,  "shape:polygon"),
            (CanvasElementTypes.Line,     "shape:line"),
            (CanvasElementTypes.Text,     "text"),
            (CanvasElementTypes.Graphic,  "graphic"),
            (CanvasElementTypes.Video,    "video"),
            (CanvasElementTypes.Html,     "html"),
        };

        // True only when the layout declares useCanvas="true".
        // When it is not, the canvas content rule here does nothing.
        public static bool UsesCanvas(LayoutSummary layout)
        {
            // A null layout or a null useCanvas becomes an empty string and gives false; " TRUE "
            // passes because the value is trimmed and compared case-insensitively.
            return string.Equals((layout?.useCanvas ?? string.Empty).Trim(), "true", StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Succeeds with errors left null when there is no storyboard or the layout is not a canvas
        /// layout, so callers can run it for every storyboard type. It fails only when a canvas
        /// layout has no canvasElement object anywhere in the tree.
        /// </summary>
        public static bool TryValidateCanvasContent(Newtonsoft.Json.Linq.JObject storyboard, LayoutSummary layout, out string errors)
        {
            errors = null;
            if (storyboard == null || !UsesCanvas(layout))
            {
                return true;
            }

            // DescendantsAndSelf searches every depth, and includes the root itself, so a
            // canvasElement nested under any child still counts. The type is trimmed and compared
            // case-insensitively.
            bool hasCanvasElement = storyboard.DescendantsAndSelf()
                .OfType<Newtonsoft.Json.Linq.JObject>()
                .Any(obj => string.Equals(((string)obj["type"] ?? string.Empty).Trim(), "canvasElement", StringComparison.OrdinalIgnoreCase));

            if (!hasCanvasElement)
            {
                // The message is written for whoever produced the storyboard JSON, and names the
                // exact path and type value to add.
                errors = "This storyboard type is built on the canvas (its layout has a canvas), but the storyboard has no canvas elements. "
                    + "Add them as children with ce.type='canvasElement' in storyboard.children.children: the interactive elements its actions need, "
                    + "and the text, shapes and graphics that make up the screen. Follow the canvas element spec, the canvas action catalog and this type's layout description.";
                return false;
            }

            return true;
        }

        /// <summary>
        /// Checks every canvas element: an action may only be attached to the element kinds it names
        /// (AllowedOn), and props.Dimensions must be a rect with integer left, top, width and height
        /// that makes the element visible. Returns true when no canvas element breaks these rules.
        /// </summary>
        public static bool TryValidateCanvasElements(Newtonsoft.Json.Linq.JObject storyboard, out string errors)
        {
            // Collects every problem instead of stopping at the first, so one run reports all
            // faulty elements together.
            var problems = new List<string>();
            // Read once per validation from the project's Actions settings. If those settings
            // cannot be read the map is empty, and no action-kind problem is reported.
            var actionAllowsByName = ReadAllowedElementKinds();

            if (storyboard != null)
            {
                // Visits each canvasElement in document order at any depth, so the problems come
                // out in the order the elements appear.
                foreach (var obj in storyboard.DescendantsAndSelf().OfType<Newtonsoft.Json.Linq.JObject>()
                             .Where(obj => string.Equals(((string)obj["type"] ?? string.Empty).Trim(), "canvasElement", StringComparison.OrdinalIgnoreCase)))
                {
                    string rawId = ((string)obj["id"] ?? string.Empty).Trim();
                    // The label makes each message point at a specific element, or says plainly
                    // that the element has no id.
                    string elementLabel = string.IsNullOrWhiteSpace(rawId) ? "canvasElement with no id" : $"canvasElement '{rawId}'";
                    var props = obj["props"] as Newtonsoft.Json.Linq.JObject;

                    // An empty result means the element carries no action, and the kind rule is
                    // skipped for it.
                    string actionType = GetStringPropValue(props, "ActionType");
                    CanvasElementTypes elementKind = ElementKindOf(props);
                    // The kind rule applies only when all of these hold: the element has an
                    // action, its kind is recognized, the action is known to the project, and its
                    // mask is non-zero. An action whose mask is None is unrestricted. Example:
                    // allowed=Rectangle|Ellipse and element kind Text share no bit, so (allowed &
                    // kind) is 0 and a problem is added.
                    if (actionType.Length > 0 && elementKind != CanvasElementTypes.None && actionAllowsByName.TryGetValue(actionType, out var allowed) && allowed != CanvasElementTypes.None && (allowed & elementKind) == 0)
                    {
                        problems.Add($"{elementLabel} has ActionType '{actionType}' on a {KindName(elementKind)}, but this project allows that action only on: {string.Join(", ", KindNames(allowed))}. Use one of those element kinds for it.");
                    }

                    var dims = props?["Dimensions"] as Newtonsoft.Json.Linq.JObject;
                    if (dims == null)
                    {
                        // Without Dimensions none of the later rect checks can run, so the loop
                        // moves on to the next element.
                        problems.Add($"{elementLabel} is missing required props.Dimensions rect data.");
                        continue;
                    }

                    if (!string.Equals(((string)dims["type"] ?? string.Empty).Trim(), "rect", StringComparison.OrdinalIgnoreCase))
                    {
                        problems.Add($"{elementLabel} props.Dimensions must have type='rect'.");
                        continue;
                    }

                    var value = dims["value"] as Newtonsoft.Json.Linq.JObject;
                    if (value == null)
                    {
                        problems.Add($"{elementLabel} props.Dimensions must contain a value object with left, top, width, and height.");
                        continue;
                    }

                    // All four fields are checked before leaving, so one element can report
                    // several bad fields at once. Only a JSON integer token passes: 10.0 and "10"
                    // are both rejected.
                    bool allIntegers = true;
                    foreach (var fieldName in new[] { "left", "top", "width", "height" })
                    {
                        var token = value[fieldName];

                        if (token == null || token.Type != Newtonsoft.Json.Linq.JTokenType.Integer)
                        {
                            problems.Add($"{elementLabel} props.Dimensions.{fieldName} must be an integer.");
                            allIntegers = false;
                        }
                    }

                    if (!allIntegers)
                    {
                        // The Value<int> reads below assume all four fields are integers, so they
                        // run only after every field has passed.
                        continue;
                    }

                    // A line spans two points rather than a box, so its 'width'/'height'
                    // fields are reused as an absolute end point instead of a size.
                    // Reject a zero-length line, which would be drawn but not visible.
                    bool isLine = string.Equals(GetStringPropValue(props, "DisplayType"), "shape", StringComparison.OrdinalIgnoreCase)
                        && string.Equals(GetStringPropValue(props, "ShapeType"), "line", StringComparison.OrdinalIgnoreCase);
                    if (isLine)
                    {
                        // Example: left=100 top=200 width=100 height=200 puts both endpoints at
                        // (100,200), which is rejected. width=400 height=200 would draw a
                        // horizontal line and passes.
                        if (value.Value<int>("left") == value.Value<int>("width")
                            && value.Value<int>("top") == value.Value<int>("height"))
                        {
                            problems.Add($"{elementLabel} line props.Dimensions must contain two distinct endpoints; left/top is the start and width/height is the end.");
                        }
                        // A line skips the positive-size check, because its width and height hold
                        // coordinates, not sizes.
                        continue;
                    }

                    var width = value.Value<int>("width");
                    var height = value.Value<int>("height");

                    // Zero or negative width or height fails; for example, width=120 and height=0
                    // is reported.
                    if (width <= 0 || height <= 0)
                    {
                        problems.Add($"{elementLabel} props.Dimensions must have positive width and height so the element is visible.");
                    }
                }
            }

            // On success errors is an empty string, not null, unlike TryValidateCanvasContent.
            // Problems are separated by newlines.
            errors = string.Join("\n", problems);
            return problems.Count == 0;
        }

        /// <summary>
        /// Writes a console line with the element count for the given checkpoint label, then one
        /// line per canvasElement with its id and compact Dimensions JSON. A null storyboard logs a
        /// count of 0.
        /// </summary>
        public static void LogCanvasElements(Newtonsoft.Json.Linq.JObject storyboard, string checkpoint)
        {
            var elements = storyboard?.DescendantsAndSelf()
                .OfType<Newtonsoft.Json.Linq.JObject>()
                .Where(obj => string.Equals(((string)obj["type"] ?? string.Empty).Trim(), "canvasElement", StringComparison.OrdinalIgnoreCase))
                .ToList() ?? new List<Newtonsoft.Json.Linq.JObject>();

            Console.WriteLine($"Canvas diagnostics [{checkpoint}]: elementCount={elements.Count}");

            foreach (var element in elements)
            {
                // A missing id prints as "(no id)". A missing Dimensions prints as "(missing)", so
                // gaps between checkpoints show up in the log.
                string id = ((string)element["id"] ?? "(no id)").Trim();
                var dims = (element["props"] as Newtonsoft.Json.Linq.JObject)?["Dimensions"];
                Console.WriteLine($"Canvas diagnostics [{checkpoint}] id={id} Dimensions={dims?.ToString(Newtonsoft.Json.Formatting.None) ?? "(missing)"}");
            }
        }

        /// <summary>
        /// Props are stored as objects that wrap a value, such as { "ActionType": { "value": "X" }
        /// }. A missing props object, a missing property, or a property that is not an object gives
        /// an empty string. The result is always trimmed.
        /// </summary>
        private static string GetStringPropValue(Newtonsoft.Json.Linq.JObject props, string propertyName)
        {
            var prop = props?[propertyName] as Newtonsoft.Json.Linq.JObject;
            return ((string)prop?["value"] ?? string.Empty).Trim();
        }

        private static string KindName(CanvasElementTypes kind)
        {
            // When no entry matches, FirstOrDefault returns the default tuple whose Name is null,
            // so the enum's own ToString is used. This happens for a combined mask or None.
            return KindNameTable.FirstOrDefault(k => k.Bit == kind).Name ?? kind.ToString();
        }

        private static List<string> KindNames(CanvasElementTypes allowed)
        {
            // Expands a mask into table names in table order; for example, Line|Html gives
            // ["shape:line", "html"]. A mask of None gives an empty list.
            return KindNameTable.Where(k => (allowed & k.Bit) != 0).Select(k => k.Name).ToList();
        }

        /// <summary>The element kind a canvasElement belongs to, resolved from its DisplayType/ShapeType.</summary>
        private static CanvasElementTypes ElementKindOf(Newtonsoft.Json.Linq.JObject props)
        {
            // Matching is case-insensitive because the value is lowered first. An unknown
            // DisplayType, or a shape with a missing or unknown ShapeType, falls through to None,
            // and None turns off the kind rule in the validator.
            string display = GetStringPropValue(props, "DisplayType").ToLowerInvariant();
            switch (display)
            {
                case "text":     return CanvasElementTypes.Text;
                case "graphic":  return CanvasElementTypes.Graphic;
                case "video":    return CanvasElementTypes.Video;
                case "html":     return CanvasElementTypes.Html;
                case "shape":
                    switch (GetStringPropValue(props, "ShapeType").ToLowerInvariant())
                    {
                        case "rectangle": return CanvasElementTypes.Rectangle;
                        // Both "circle" and "ellipse" resolve to the Ellipse kind, so either
                        // spelling is checked against the same allowed mask.
                        case "circle":
                        case "ellipse":   return CanvasElementTypes.Ellipse;
                        case "polygon":   return CanvasElementTypes.Polygon;
                        case "line":      return CanvasElementTypes.Line;
                    }
                    break;
            }
            return CanvasElementTypes.None;
        }

        /// <summary>
        /// The element kinds the named action is allowed on (from its CanvasElements mask in the
        /// project's Actions). None when the action is unknown or allows no kind.
        /// </summary>
        public static CanvasElementTypes AllowedElementKinds(string actionName)
        {
            // A blank name gives None without reading the project settings. Any other name is
            // trimmed and looked up case-insensitively.
            if (string.IsNullOrWhiteSpace(actionName))
            {
                return CanvasElementTypes.None;
            }

            // Each call rereads the project's Actions settings, so a change to those settings
            // shows up on the next call.
            return ReadAllowedElementKinds().TryGetValue(actionName.Trim(), out var allowed) ? allowed : CanvasElementTypes.None;
        }

        /// <summary>
        /// The distinct ActionTypes named by the canvasElements in the storyboard (elements without an action are skipped).
        /// Reads ce.props.ActionType.
        /// </summary>
        public static List<string> ActionTypesIn(Newtonsoft.Json.Linq.JObject storyboard)
        {
            // A null storyboard gives an empty list instead of throwing.
            if (storyboard == null)
            {
                return new List<string>();
            }

            // Names are collected in document order. Distinct ignores case and keeps the first
            // spelling seen, so "Zoom" followed by "zoom" gives ["Zoom"]. Elements whose
            // ActionType is blank are dropped.
            return storyboard.DescendantsAndSelf()
                .OfType<Newtonsoft.Json.Linq.JObject>()
                .Where(obj => string.Equals(((string)obj["type"] ?? string.Empty).Trim(), "canvasElement", StringComparison.OrdinalIgnoreCase))
                .Select(obj => GetStringPropValue(obj["props"] as Newtonsoft.Json.Linq.JObject, "ActionType"))
                .Where(action => action.Length > 0)
                .Distinct(StringComparer.OrdinalIgnoreCase)
                .ToList();
        }

        /// <summary>
        /// Builds a case-insensitive map from action name to its CanvasElements mask, read from the
        /// project's Actions ppc. If a name appears twice, the later entry wins.
        /// </summary>
        private static Dictionary<string, CanvasElementTypes> ReadAllowedElementKinds()
        {
            var result = new Dictionary<string, CanvasElementTypes>(StringComparer.OrdinalIgnoreCase);
            try
            {
                // The stored Actions collection is turned into XML so it can be parsed with the
                // same ppc/ppcProp/intProp layout that SummarizeActionsToJson reads.
                var xml = ProjectProperties.Canvas.GetPPC("Actions", new PersistedPropertiesCollection("Actions")).ToXmlString(true);
                var root = XElement.Parse(xml);
                // Accepts either a root that is itself the Actions ppc, or any container that
                // holds one somewhere below it.
                var ppcNode = root.Name.LocalName == "ppc" && AttrEq(root, "name", "Actions") ? root : root.Descendants("ppc").FirstOrDefault(e => AttrEq(e, "name", "Actions"));
                if (ppcNode == null)
                {
                    // No Actions ppc means no masks, so the validator reports no action-kind
                    // problems.
                    return result;
                }

                foreach (var actionNode in ppcNode.Elements("ppcProp"))
                {
                    string actionName = (string)actionNode.Attribute("name");
                    var innerPpc = actionNode.Element("ppc");
                    if (!string.IsNullOrWhiteSpace(actionName) && innerPpc != null)
                    {
                        // A missing or unparsable CanvasElements value reads as 0, which is None,
                        // which leaves the action unrestricted.
                        result[actionName] = (CanvasElementTypes)ReadIntProp(innerPpc, "CanvasElements");
                    }
                }
            }
            catch
            {
                // Unreadable Actions settings: report nothing rather than fail the storyboard.
            }
            // Empty whenever the settings could not be read or parsed, because the catch above
            // swallows every exception.
            return result;
        }

        /// <summary>
        /// Needs non-blank XML containing a ppc named Actions. Blank input throws
        /// ArgumentException, XML without an Actions ppc throws InvalidOperationException, and
        /// malformed XML throws from XDocument.Parse. The output is the catalog JSON, indented
        /// unless pretty is false.
        /// </summary>
        public static string SummarizeActionsToJson(string actionsPpcXml, bool pretty = true)
        {
            if (string.IsNullOrWhiteSpace(actionsPpcXml))
            {
                throw new ArgumentException("actionsPpcXml is null/empty", nameof(actionsPpcXml));
            }

            // Whitespace is kept so the embedded layout text reaches DecodeLayoutXml as stored.
            // The decoder trims it afterwards.
            var doc = XDocument.Parse(actionsPpcXml, LoadOptions.PreserveWhitespace);
            var root = doc.Root ?? throw new InvalidOperationException("XML has no root element.");

            // If user pasted a full Actions ppc export, root should already be <ppc name="Actions">.
            // If they pasted a wrapper container, find the descendant ppc named "Actions".
            var actionsPpc = root;
            // The root's element name and its name attribute are both compared case-insensitively.
            if (!root.Name.LocalName.Equals("ppc", StringComparison.OrdinalIgnoreCase) ||
                !AttrEq(root, "name", "Actions"))
            {
                // Only the first matching descendant is used when several ppc elements are named
                // Actions.
                actionsPpc = root.Descendants("ppc").FirstOrDefault(e => AttrEq(e, "name", "Actions"));
            }

            if (actionsPpc == null)
            {
                throw new InvalidOperationException("Could not find <ppc name=\"Actions\"> in the provided XML.");
            }

            // Build action -> layout schema summary
            var summaryActions = new Dictionary<string, CanvasActionSummary>(StringComparer.OrdinalIgnoreCase);

            // Only direct ppcProp children are actions. Each needs a name and an inner ppc,
            // otherwise it is skipped without error.
            foreach (var actionNode in actionsPpc.Elements("ppcProp"))
            {
                string actionName = (string)actionNode.Attribute("name") ?? "";
                if (string.IsNullOrWhiteSpace(actionName))
                {
                    continue;
                }

                // Inner ppc holds the Action layout
                var innerPpc = actionNode.Element("ppc");
                if (innerPpc == null)
                {
                    continue;
                }

                // The layout stringProp holds the action's <Action> definition. An empty or
                // unparsable layout still yields an entry, just without properties.
                var layoutEncoded = ReadStringProp(innerPpc, "layout");
                var layoutDecoded = DecodeLayoutXml(layoutEncoded);

                var mapped = ParseActionLayout(layoutDecoded);

                // Kinds the action may be attached to (intProp CanvasElements).
                var allowedKinds = (CanvasElementTypes)ReadIntProp(innerPpc, "CanvasElements");
                // Left null for a mask of 0, so the JsonProperty setting on allowedOn leaves the
                // field out and the action reads as unrestricted.
                if (allowedKinds != CanvasElementTypes.None)
                {
                    mapped.allowedOn = KindNames(allowedKinds);
                }

                // The indexer lets a later action with the same name, in any case, replace the
                // earlier one.
                summaryActions[actionName] = mapped;
            }
            // The entries are re-added in case-insensitive name order, and the serializer writes a
            // dictionary in its enumeration order, so the catalog lists actions by name.
            var sortedActions = summaryActions
                .OrderBy(kvp => kvp.Key, StringComparer.OrdinalIgnoreCase)
                .ToDictionary(kvp => kvp.Key, kvp => kvp.Value, StringComparer.OrdinalIgnoreCase);
            // canvasElementSpec is not set here; its property initializer builds the fixed spec
            // for each document.
            var outObject = new CanvasActionsSummaryDocument
            {
                description = "Canvas Action Layout Catalog. " +
                              "This defines available ActionTypes for canvas elements. " +
                              "Canvas elements are childElements inside the storyboard's ChildElementCollection (cec name=\"children\"), and each canvas element's ce type is \"canvasElement\". " +
                              "This catalog includes an element construction spec and action property schemas derived from <Action> layouts. " +
                              "An action's allowedOn lists the only element kinds it may be attached to (DisplayType, or shape:ShapeType for shapes); attach it to no other kind.",
                canvas = new CanvasContext
                {
                    width = ProjectProperties.Canvas.GetInt("CanvasWidth", ImpressionCanvas.CanvasDefaults.BackgroundWidth),
                    height = ProjectProperties.Canvas.GetInt("CanvasHeight", ImpressionCanvas.CanvasDefaults.BackgroundHeight)
                },
                actions = sortedActions
            };

            // Formatting here is Newtonsoft.Json.Formatting, from the using directive.
            return JsonConvert.SerializeObject(outObject, pretty ? Formatting.Indented : Formatting.None);
        }

        // -------------------------
        // Action layout parsing
        // -------------------------

        private sealed class CanvasActionsSummaryDocument
        {
            /// <summary>
            /// The lower-case property names of these private classes are written to the JSON
            /// unchanged and form the catalog's keys.
            /// </summary>
            public string description { get; set; } = "";
            public CanvasContext canvas { get; set; } = new CanvasContext();
            /// <summary>
            /// Filled by the initializer, so each serialized catalog carries the full element spec
            /// without SummarizeActionsToJson setting it.
            /// </summary>
            public CanvasElementSpec canvasElementSpec { get; set; } = BuildDefaultCanvasElementSpec();
            public Dictionary<string, CanvasActionSummary> actions { get; set; } = new Dictionary<string, CanvasActionSummary>(StringComparer.OrdinalIgnoreCase);
        }

        private sealed class CanvasContext
        {
            /// <summary>
            /// Only width and height vary; this description is a constant that travels with them in
            /// the JSON.
            /// </summary>
            public string description { get; set; } = "Canvas context. width/height are the canvas pixel dimensions used to interpret element placement.";
            public int width { get; set; }
            public int height { get; set; }
        }

        /// <summary>
        /// A fixed description of how to build a canvasElement, serialized into the catalog: where
        /// children go, the props every element needs, per-DisplayType props, and how actions are
        /// attached.
        /// </summary>
        private sealed class CanvasElementSpec
        {
            public string childCollectionName { get; set; } = "children";
            public string childElementType { get; set; } = "canvasElement";
            public List<RequiredPropSpec> requiredCommonProps { get; set; } = new List<RequiredPropSpec>
            {
                new RequiredPropSpec { name = "Dimensions", propertyType = "rectProp", description = "Required visible placement on the canvas. For every non-line element, width and height must both be greater than zero; never emit a zero-size rect. For DisplayType=shape with ShapeType=line only, Dimensions stores two distinct absolute endpoints: left=X1, top=Y1, width=X2, height=Y2." },
                new RequiredPropSpec { name = "DisplayType", propertyType = "stringProp", description = "Visual type: shape, text, graphic, video, html." }
            };
            /// <summary>
            /// Keep these in step with the byDisplayType keys filled in the constructor and with
            /// the DisplayType values that ElementKindOf recognizes.
            /// </summary>
            public List<string> displayTypes { get; set; } = new List<string> { "shape", "text", "graphic", "video", "html" };
            public Dictionary<string, CanvasDisplayTypeSpec> byDisplayType { get; set; } = new Dictionary<string, CanvasDisplayTypeSpec>(StringComparer.OrdinalIgnoreCase);
            public CanvasActionAttachmentSpec actionAttachment { get; set; } = new CanvasActionAttachmentSpec();

            /// <summary>
            /// Fills byDisplayType with one entry per display type. The keys are looked up
            /// case-insensitively.
            /// </summary>
            public CanvasElementSpec()
            {
                byDisplayType["shape"] = new CanvasDisplayTypeSpec
                {
                    description = "A drawn editable canvas shape. Use shapes for visual boxes, panels, highlights, borders, backgrounds, connectors, arrows, and decorative geometry instead of styling text elements. Requires ShapeType. ShapeType values are rectangle, circle, polygon, line. Polygon requires Points. Line may include ArrowEnds.",
                    requiredProps = new List<RequiredPropSpec>
                    {
                        new RequiredPropSpec { name = "ShapeType", propertyType = "stringProp", description = "rectangle, circle, polygon, line" }
                    },
                    shapeTypes = new List<string> { "rectangle", "circle", "polygon", "line" }
                };
                // Despite the list's name, the shape entry also lists conditional and optional
                // props; each description says when the prop applies.
                byDisplayType["shape"].requiredProps.Add(new RequiredPropSpec { name = "Points", propertyType = "stringProp", description = "Required when ShapeType=polygon. Format: \"x,y x,y ...\" with each point relative to the top-left corner of the element's Dimensions (absolute canvas X minus Dimensions.left, absolute Y minus Dimensions.top), not absolute canvas coordinates. Example for a 120x80 triangle: \"60,0 120,80 0,80\". Choose between a rectangle and a polygon for a hotspot or highlight with the canvas polygon rule." });
                byDisplayType["shape"].requiredProps.Add(new RequiredPropSpec { name = "ArrowEnds", propertyType = "stringProp", description = "Optional when ShapeType=line. Values: None, Start, End, Both. Use End for a normal arrow pointing from X1/Y1 to X2/Y2." });
                // This entry restates the line endpoint layout that the validator checks, with a
                // worked example: from (100,200) to (400,200) is left=100 top=200 width=400
                // height=200.
                byDisplayType["shape"].requiredProps.Add(new RequiredPropSpec { name = "Dimensions", propertyType = "rectProp", description = "For ShapeType=line only, this is endpoint storage, not a bounding box: left=X1, top=Y1, width=X2, height=Y2. To draw a line from (100,200) to (400,200), use left=100 top=200 width=400 height=200. To draw a diagonal down-right line, X2 must be greater than X1 and Y2 must be greater than Y1. Do not set height to Y2-Y1 for lines." });
                byDisplayType["shape"].requiredProps.Add(new RequiredPropSpec { name = "CornerRadius", propertyType = "intProp", description = "Optional and rectangle-only. Rounds rectangle corners. Example: 10. Do not use on circles, polygons, or lines." });
                byDisplayType["shape"].requiredProps.Add(new RequiredPropSpec { name = "UseCustomColor", propertyType = "boolProp", description = "Optional; leave it unset. Each canvas action draws its shapes in its own style in the runtime, and plain shapes use the project default. Never set it on a shape that carries an action (ActionType). Set true only when the author explicitly asks for a specific stroke color." });
                byDisplayType["shape"].requiredProps.Add(new RequiredPropSpec { name = "CustomColor", propertyType = "colorProp", description = "Optional; leave it unset. Each canvas action draws its shapes in its own style in the runtime, and plain shapes use the project default. Never set it on a shape that carries an action (ActionType). Stroke color used only when UseCustomColor=true, in ARGB hex format such as #FF3CA6C4. This is the persisted stroke color property; do not call it StrokeColor." });
                byDisplayType["shape"].requiredProps.Add(new RequiredPropSpec { name = "UseCustomFill", propertyType = "boolProp", description = "Optional. Set true only for a decorative shape that needs a fill, such as a panel or card behind text. Never set it on a shape that carries an action (ActionType); the action defines its look." });
                byDisplayType["shape"].requiredProps.Add(new RequiredPropSpec { name = "CustomFillColor", propertyType = "colorProp", description = "Fill color used only when UseCustomFill=true, in ARGB hex format such as #FFE8F3F8. Only for decorative shapes, never for shapes that carry an action. This is the persisted fill color property; do not call it FillColor." });
                byDisplayType["shape"].requiredProps.Add(new RequiredPropSpec { name = "UseCustomWidth", propertyType = "boolProp", description = "Optional; leave it unset. Each canvas action draws its shapes in its own style in the runtime, and plain shapes use the project default. Never set it on a shape that carries an action (ActionType). Set true only when the author explicitly asks for a specific stroke width." });
                byDisplayType["shape"].requiredProps.Add(new RequiredPropSpec { name = "CustomWidth", propertyType = "intProp", description = "Optional; leave it unset. Each canvas action draws its shapes in its own style in the runtime, and plain shapes use the project default. Never set it on a shape that carries an action (ActionType). Stroke width used only when UseCustomWidth=true. This is the persisted stroke width property." });

                // The text spec asks for separate shape elements instead of styled text, and for
                // pt font sizes on the 72-dpi canvas scale.
                byDisplayType["text"] = new CanvasDisplayTypeSpec
                {
                    description = "Editable text drawn on the canvas. Text may be plain text or HTML. Do not use CSS padding, margins, borders, backgrounds, panels, cards, or decorative wrappers inside text elements. Position text by setting the element Dimensions and create separate editable shape elements behind/around text for backgrounds, borders, highlights, and callouts. When placing text over a background or shape, choose a text color with strong contrast against what is behind it. Canvas authoring uses a 72-dpi visual scale; if HTML text uses inline font-size, use pt-sized values that match the intended canvas size rather than px-sized values.",
                    requiredProps = new List<RequiredPropSpec>
                    {
                        new RequiredPropSpec { name = "Text", propertyType = "stringProp", description = "Displayed text (plain text or HTML). For canvas HTML text, avoid padding/margins. Move or resize the text element with Dimensions instead. After sizing a text element's Dimensions to fit its text, add 5 pixels to the height and 2 pixels to the width, so the last line and line breaks are not cut off." },
                        new RequiredPropSpec { name = "IsHtml", propertyType = "boolProp", description = "If true, the Text value should be treated as HTML. HTML text manages font styling inside the HTML. For non-HTML text, use UseCustomFont and CustomFont when a specific font, size, style, or color is needed." },
                        new RequiredPropSpec { name = "UseCustomFont", propertyType = "boolProp", description = "Set true only for non-HTML canvas text when specifying a custom font. If false or omitted, the canvas default font is used. Do not use this with IsHtml=true." },
                        new RequiredPropSpec { name = "CustomFont", propertyType = "fontProp", description = "Font used only when UseCustomFont=true and IsHtml=false. This is the only persisted font property for canvas text. Use attributes such as familyName, emSize, bold, fontWeight, fontStyle, fontStretch, fontColor, italic, underline. Use #AARRGGBB format for fontColor, for example #FF000000. Do not create a fontProp named Font; CanvasText ignores Font." }
                    }
                };

                // KeepAspectRation is kept spelled as the persisted property name. It only takes
                // effect together with AutosizeGraphic, as its description says.
                byDisplayType["graphic"] = new CanvasDisplayTypeSpec
                {
                    description = "A graphic element placed on the canvas. Requires an assetProp named Graphic.",
                    requiredProps = new List<RequiredPropSpec>
                    {
                        new RequiredPropSpec { name = "Graphic", propertyType = "assetProp", description = "Graphic asset. Example: <assetProp name=\"Graphic\" filename=\"...\" description=\"...\"></assetProp>" },
                        new RequiredPropSpec { name = "AutosizeGraphic", propertyType = "boolProp", description = "Optional property that scales the graphic to fit the canvas element dimensions. KeepAspectRation should also be set to true when AutosizeGraphic is true" },
                        new RequiredPropSpec { name = "KeepAspectRation", propertyType = "boolProp", description = "Optional property that ensures the graphic retains its aspect ratio. NOTE: only works when AutosizeGraphic property is present and set to true." }
                    }
                };

                byDisplayType["video"] = new CanvasDisplayTypeSpec
                {
                    description = "A video element placed on the canvas. Requires an assetProp named Video.",
                    requiredProps = new List<RequiredPropSpec>
                    {
                        new RequiredPropSpec { name = "Video", propertyType = "assetProp", description = "Video asset. Example: <assetProp name=\"Video\" filename=\"...\" description=\"...\"></assetProp>" }
                    }
                };

                // The HTML entry's props depend on ContentType: Url needs Url, File needs
                // HtmlFile, Coords needs MapCoordinates.
                byDisplayType["html"] = new CanvasDisplayTypeSpec
                {
                    description = "An HTML element placed on the canvas. Requires ContentType, then additional props based on ContentType: Url => Url; File => HtmlFile media package; Coords => MapCoordinates. For File content, HtmlFile must include a non-empty package folder name.",
                    requiredProps = new List<RequiredPropSpec>
                    {
                        new RequiredPropSpec { name = "ContentType", propertyType = "stringProp", description = "One of: Url, File, Coords." },
                        new RequiredPropSpec { name = "Url", propertyType = "stringProp", description = "Required when ContentType=Url. Example: <stringProp name=\"Url\">google.com</stringProp>" },
                        new RequiredPropSpec { name = "HtmlFile", propertyType = "packageProp", description = "Required when ContentType=File. The package value must contain a non-empty folderName identifying the package folder in the course media library. The nested asset filename is the launching HTML file relative to that folder; do not put the package folder in the filename and never emit an empty folderName. Example: <packageProp name=\"HtmlFile\" folderName=\"html-content-example\"><assetProp name=\"packageFile\" filename=\"index.html\"><description>Launching page for the packaged HTML content.</description><source></source><media captionsFile=\"\" autoplay=\"false\" loop=\"false\" /></assetProp></packageProp>" },
                        new RequiredPropSpec { name = "MapCoordinates", propertyType = "stringProp", description = "Required when ContentType=Coords. Example: <stringProp name=\"MapCoordinates\">0,0 100,0 100,100 0,100 0,0</stringProp>" }
                    }
                };
            }
        }

        /// <summary>
        /// One prop entry in the spec: its persisted name, its XML prop element kind, and guidance
        /// text.
        /// </summary>
        private sealed class RequiredPropSpec
        {
            public string name { get; set; }
            public string propertyType { get; set; }
            public string description { get; set; }
        }

        /// <summary>
        /// shapeTypes stays an empty list for every display type except shape.
        /// </summary>
        private sealed class CanvasDisplayTypeSpec
        {
            public string description { get; set; } = "";
            public List<RequiredPropSpec> requiredProps { get; set; } = new List<RequiredPropSpec>();
            public List<string> shapeTypes { get; set; } = new List<string>();
        }

        /// <summary>
        /// Describes how an action is attached: an ActionType stringProp that names the action,
        /// plus a ppcProp and inner ppc with that same name holding the action's property values.
        /// </summary>
        private sealed class CanvasActionAttachmentSpec
        {
            public string description { get; set; } = "To attach an action: set stringProp ActionType to an action name, and add a ppcProp with that same name containing a ppc of the same name. The inner ppc contains the action properties as defined by the actions catalog. Some elements may have no action.";
            public string actionTypePropName { get; set; } = "ActionType";
            public string actionTypePropType { get; set; } = "stringProp";
            public string actionContainerPropKind { get; set; } = "ppcProp";
            public string actionContainerPpcKind { get; set; } = "ppc";
        }

        /// <summary>
        /// Returns a new spec on every call, so no two documents share the same lists and
        /// dictionaries.
        /// </summary>
        private static CanvasElementSpec BuildDefaultCanvasElementSpec()
        {
            return new CanvasElementSpec();
        }

        /// <summary>
        /// Expands a CanvasElements mask into capitalized enum-style names in a fixed order, unlike
        /// the "shape:..." names from KindNames. For example, Rectangle|Text gives ["Rectangle",
        /// "Text"]; 0 gives an empty list.
        /// </summary>
        private static List<string> ResolveAllowedElementTypes(int canvasElementsMask)
        {
            if (canvasElementsMask == 0) return new List<string>();
            var list = new List<string>();
            var mask = (CanvasElementTypes)canvasElementsMask;
            if (mask.HasFlag(CanvasElementTypes.Rectangle)) list.Add("Rectangle");
            if (mask.HasFlag(CanvasElementTypes.Ellipse))   list.Add("Ellipse");
            if (mask.HasFlag(CanvasElementTypes.Polygon))   list.Add("Polygon");
            if (mask.HasFlag(CanvasElementTypes.Line))      list.Add("Line");
            if (mask.HasFlag(CanvasElementTypes.Text))      list.Add("Text");
            if (mask.HasFlag(CanvasElementTypes.Graphic))   list.Add("Graphic");
            if (mask.HasFlag(CanvasElementTypes.Video))     list.Add("Video");
            if (mask.HasFlag(CanvasElementTypes.Html))      list.Add("Html");
            return list;
        }

        /// <summary>
        /// The catalog entry for one action: its description, its property schema keyed by property
        /// name (case-insensitive), and the kinds it may be attached to.
        /// </summary>
        private sealed class CanvasActionSummary
        {
            public string description { get; set; } = "";
            public Dictionary<string, LayoutPropertySummary> properties { get; set; } = new Dictionary<string, LayoutPropertySummary>(StringComparer.OrdinalIgnoreCase);

            // The element kinds this action may be attached to, derived from its CanvasElements flags
            // (text, graphic, video, html, shape:rectangle|circle|polygon|line).
            // Left out of the JSON when the action names no kind.
            [JsonProperty(NullValueHandling = NullValueHandling.Ignore)]
            public List<string> allowedOn { get; set; }
        }

        /// <summary>
        /// Builds an action summary from decoded &lt;Action&gt; layout XML. Blank text, unparsable
        /// XML, or a root element that is not Action each give an empty summary instead of an
        /// exception.
        /// </summary>
        private static CanvasActionSummary ParseActionLayout(string decodedLayoutXml)
        {
            var result = new CanvasActionSummary();

            if (string.IsNullOrWhiteSpace(decodedLayoutXml))
            {
                return result;
            }

            XElement layoutRoot;
            try
            {
                // The parse failure is caught below, so one broken layout does not stop the whole
                // catalog.
                layoutRoot = XDocument.Parse(decodedLayoutXml, LoadOptions.PreserveWhitespace).Root;
            }
            catch
            {
                // If layout isn't valid XML for some reason, return empty summary.
                return result;
            }

            if (layoutRoot == null || !layoutRoot.Name.LocalName.Equals("Action", StringComparison.OrdinalIgnoreCase))
            {
                return result;
            }

            // Optional action-level description (meta name="description")
            result.description = layoutRoot.Elements()
                .FirstOrDefault(e => IsMeta(e) && AttrEq(e, "name", "description"))
                ?.Value?.Trim() ?? "";

            // Iterate top-level controls (not meta)
            foreach (var el in layoutRoot.Elements())
            {
                // Each direct non-meta child is treated as a control, and only controls with a
                // propertyName attribute become properties.
                if (IsMeta(el)) continue;

                string controlType = el.Name.LocalName; // e.g., TextField, CheckBox, Number, Selector, Color, Graphic, etc.
                string propertyName = (string)el.Attribute("propertyName");
                if (string.IsNullOrWhiteSpace(propertyName)) continue;

                // The control's element name decides the persisted prop kind; for example,
                // CheckBox gives boolProp.
                string propertyType = GetPropertyType(controlType);

                string description = el.Elements()
                    .FirstOrDefault(e => IsMeta(e) && AttrEq(e, "name", "description"))
                    ?.Value?.Trim() ?? "";

                // required meta: name="required" value="true"/"false"
                bool required = el.Elements().Any(e =>
                    IsMeta(e) &&
                    AttrEq(e, "name", "required") &&
                    string.Equals((e.Value ?? "").Trim(), "true", StringComparison.OrdinalIgnoreCase)
                );

                var allowedValues = ExtractAllowedValues(el);

                // ChildElement controls: steer the author toward ceRef (the references convention).
                if (string.Equals(controlType, "ChildElement", StringComparison.OrdinalIgnoreCase))
                {
                    // Defaults to canvasElement when the control names no elementType. The value
                    // is put into the reference JSON template below.
                    string refType = ((string)el.Attribute("elementType") ?? "canvasElement").Trim();
                    // The doubled braces in the interpolated string produce literal braces. With
                    // refType=canvasElement the text ends with targetType "canvasElement".
                    description = (description +
                        $" Reference the target element by its exact ce.id. In JSON emit {{ \"type\": \"ceRef\", \"value\": {{ \"targetId\": \"<the exact id of the referenced ce.type={refType} child>\", \"targetType\": \"{refType}\" }} }} inside this action's ppc. Never write the id as a plain string.").Trim();
                }

                // A declared default on the control tells the model what it produces unless set.
                description = (description + LayoutSummarizer.DescribeDeclaredDefault(el)).Trim();

                // A later control with the same propertyName, in any case, replaces the earlier
                // one.
                result.properties[propertyName] = new LayoutPropertySummary
                {
                    controlType = controlType,
                    propertyType = propertyType,
                    description = description,
                    required = required,
                    allowedValues = allowedValues
                };
            }

            return result;
        }

        /// <summary>
        /// Schema for one action property. allowedValues is an empty list, not null, for controls
        /// with no fixed choices, so the JSON always has the field.
        /// </summary>
        private sealed class LayoutPropertySummary
        {
            public string controlType { get; set; } = "";
            public string propertyType { get; set; } = "";
            public string description { get; set; } = "";
            public bool required { get; set; }
            public List<string> allowedValues { get; set; } = new List<string>();
        }

        /// <summary>
        /// Maps a layout control name to the persisted prop kind, case-insensitively and after
        /// trimming. Blank or unknown names, including Selector and RadioGroup, become stringProp.
        /// </summary>
        private static string GetPropertyType(string controlType)
        {
            if (string.IsNullOrWhiteSpace(controlType)) return "stringProp";

            switch (controlType.Trim().ToLowerInvariant())
            {
                case "textfield":
                    return "stringProp";

                case "checkbox":
                    return "boolProp";

                case "number":
                    return "intProp";

                case "color":
                    return "colorProp";

                // All four media-like controls store an assetProp.
                case "audio":
                case "video":
                case "graphic":
                case "html":
                    return "assetProp";

                case "mediapackage":
                    return "packageProp";

                case "storyboardlocation":
                    return "locationProp";

                case "storyboardrange":
                    return "rangeProp";

                case "childelement":
                    return "ceProp";

                case "instructions":
                    return "stringProp";

                default:
                    return "stringProp";
            }
        }

        /// <summary>
        /// Only RadioGroup, Selector and List controls carry fixed choices, taken from their direct
        /// RadioButton or ListItem children. Text is trimmed, blanks are dropped, and
        /// case-insensitive duplicates are removed keeping the first, so "Red", "red", "" gives
        /// ["Red"].
        /// </summary>
        private static List<string> ExtractAllowedValues(XElement controlNode)
        {
            string controlType = controlNode.Name.LocalName ?? "";

            if (controlType.Equals("RadioGroup", StringComparison.OrdinalIgnoreCase))
            {
                // RadioButton text values are allowed values
                return controlNode.Elements("RadioButton")
                    .Select(e => (e.Value ?? "").Trim())
                    .Where(s => !string.IsNullOrWhiteSpace(s))
                    .Distinct(StringComparer.OrdinalIgnoreCase)
                    .ToList();
            }

            if (controlType.Equals("Selector", StringComparison.OrdinalIgnoreCase) ||
                controlType.Equals("List", StringComparison.OrdinalIgnoreCase))
            {
                // ListItem text values are allowed values
                return controlNode.Elements("ListItem")
                    .Select(e => (e.Value ?? "").Trim())
                    .Where(s => !string.IsNullOrWhiteSpace(s))
                    .Distinct(StringComparer.OrdinalIgnoreCase)
                    .ToList();
            }

            // Any other control gets an empty list, so the property's allowedValues appears as []
            // in the JSON.
            return new List<string>();
        }

        private static bool IsMeta(XElement e)
        {
            // Compares local names only, case-insensitively, so "Meta" and namespaced meta
            // elements both count.
            return e.Name.LocalName.Equals("meta", StringComparison.OrdinalIgnoreCase);

        }

        // -------------------------
        // Minimal path (optional)
        // -------------------------
        private static string BuildMiniPath(XElement e)
        {
            // Builds a human-ish schema hint, e.g. meta[@name='description']
            var parts = new Stack<string>();
            // Walks from the element up to the document root. Each level is pushed on a stack, so
            // ToList returns the names root first.
            var cur = e;
            while (cur != null)
            {
                string name = cur.Name.LocalName;
                if (IsMeta(cur))
                {
                    var mn = (string)cur.Attribute("name");
                    // A meta element with a name attribute is written as meta[@name='...'], so
                    // sibling metas can be told apart in the path.
                    if (!string.IsNullOrWhiteSpace(mn)) name = $"{name}[@name='{mn}']";
                }
                parts.Push(name);
                cur = cur.Parent;
            }

            // Trim "Action" root if first
            var list = parts.ToList();
            int actionIdx = list.FindIndex(p => p.Equals("Action", StringComparison.OrdinalIgnoreCase));
            if (actionIdx >= 0)
            {
                // Keeps the first Action segment and everything below it, dropping any wrapper
                // ancestors above it. A path with no Action segment is kept whole.
                list = list.Skip(actionIdx).ToList();
            }

            return string.Join("/", list);
        }

        // -------------------------
        // Existing helpers
        // -------------------------

        private static XElement FindPpcPropByName(XElement root, string name)
        {
            // Searches all descendants, not just direct children, and returns the first ppcProp
            // whose name matches case-insensitively, or null.
            return root.Descendants("ppcProp")
                       .FirstOrDefault(e => AttrEq(e, "name", name));
        }

        private static bool AttrEq(XElement e, string attrName, string expected)
        {
            // A missing attribute reads as null and never equals a non-null expected value. Values
            // are compared case-insensitively.
            var val = (string)e.Attribute(attrName);
            return string.Equals(val, expected, StringComparison.OrdinalIgnoreCase);

        }

        /// <summary>
        /// Only direct intProp children are searched. A missing prop, a missing value, or a value
        /// such as "abc" that does not parse all give 0, which callers treat as no element kinds.
        /// </summary>
        private static int ReadIntProp(XElement ppc, string propName)
        {
            // <intProp name="CanvasElements" value="0" />
            var ip = ppc.Elements("intProp").FirstOrDefault(e => AttrEq(e, "name", propName));
            if (ip == null) return 0;

            var valStr = (string)ip.Attribute("value");
            return int.TryParse(valStr, out var v) ? v : 0;
        }

        private static string ReadStringProp(XElement ppc, string propName)
        {
            // <stringProp name="layout">...</stringProp>
            var sp = ppc.Elements("stringProp").FirstOrDefault(e => AttrEq(e, "name", propName));
            // Returns the concatenated text content without trimming, or an empty string when the
            // prop is missing.
            return sp?.Value ?? "";
        }

        /// <summary>
        /// Turns stored layout text into parseable &lt;Action&gt; XML. Blank input gives an empty
        /// string, which ParseActionLayout treats as no properties.
        /// </summary>
        private static string DecodeLayoutXml(string layoutText)
        {
            if (string.IsNullOrWhiteSpace(layoutText))
            {
                return "";
            }

            // If it already looks like an Action layout (starts with '<Action'), return as-is.
            if (layoutText.TrimStart().StartsWith("<Action", StringComparison.OrdinalIgnoreCase))
            {
                // Text that already starts with <Action (ignoring case and leading whitespace) is
                // only trimmed, so well-formed layouts are never decoded twice.
                return layoutText.Trim();
            }

            // Decode common XML entities
            return layoutText
                .Replace("&lt;", "<")
                .Replace("&gt;", ">")
                .Replace("&quot;", "\"")
                .Replace("&apos;", "'")
                .Replace("&amp;", "&")
                .Trim();
        }
    }
}
