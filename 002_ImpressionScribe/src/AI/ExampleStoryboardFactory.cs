/*
 * Builds one example storyboard as compact JSON text for a generation prompt, next to fixed format
 * notes that describe the same shape. CreateExampleStoryboardJson first makes an empty skeleton.
 * It merges the common layout's properties with the storyboard layout's own, and writes one
 * placeholder per property through CreateDefaultPropFromSummary, which picks the JSON type with
 * ToJsonPropType. It then adds hyperLinks and wcn list properties if they are absent, sample
 * children chosen by PickSampleChildNames and, for canvas layouts, four canvas element samples
 * that receive the declared actions. No state is kept between calls, and fresh GUIDs make each
 * call's output differ.
 */
using ImpressionScribe.AI.OpenAI;
using ImpressionScribe.Dialogs;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Linq;

namespace ImpressionScribe.AI
{
    /// <summary>
    /// Builds a generation prompt's example storyboard JSON and the accompanying format notes.
    /// The property-type mapping note explains why the layouts' propertyType names (assetProp,
    /// stringProp, ...) are NOT valid storyboard JSON "type" values: every property appears as
    /// { "<name>": { "type": "...", "value": ... } } with a json-prompt type, and a location
    /// value is { "from": "<sbid>" } (plus optional "to" / "map").
    /// </summary>
    public static class ExampleStoryboardFactory
    {
        /// <summary>Explains the layout propertyType values and how they map to the JSON "type" values used in the example storyboard.</summary>
        public const string PropertyTypeMappingNote =
            "STORYBOARD JSON PROPERTY TYPES: the layouts list each property's layout propertyType, which is not the JSON \"type\" value. " +
            "In storyboard JSON write each property as \"<name>\": { \"type\": \"<json type>\", \"value\": ... } using: " +
            "stringProp -> string, assetProp -> asset, boolProp -> bool, intProp or floatProp -> int, colorProp -> color, " +
            "rectProp -> rect, cec -> cec, ceProp -> ceRef, packageProp -> package, locationProp -> location. " +
            "Never write a layout propertyType (such as \"stringProp\") as a JSON \"type\". " +
            "A location value is { \"from\": \"<sbid>\" }: the storyboard or container it goes to. Add \"to\": \"<sbid>\" only " +
            "for a range of storyboards (its last one); \"map\" is optional and empty means the lesson's map.";

        /// <summary>The fixed shape of a generated storyboard, with the variable parts as placeholders applied where properties are written.</summary>
        public const string StoryboardShapeNote =
            "STORYBOARD JSON SHAPE (placeholders in <>; applies to every storyboard and to every list property, storyboard or common):\r\n" +
            "{\r\n" +
            "  \"sbid\": \"<sbid>\", \"title\": \"<title>\", \"type\": \"<sbType>\", \"category\": \"<category>\",\r\n" +
            "  \"properties\": {\r\n" +
            "    \"name\": \"properties\",\r\n" +
            "    \"props\": {\r\n" +
            "      \"<valueProperty>\": { \"type\": \"string\", \"value\": \"<text>\" },\r\n" +
            "      \"<listProperty>\": {\r\n" +
            "        \"type\": \"cec\",\r\n" +
            "        \"value\": {\r\n" +
            "          \"name\": \"<listProperty>\",\r\n" +
            "          \"children\": [\r\n" +
            "            { \"id\": \"<guid>\", \"type\": \"<itemType>\", \"name\": \"<itemName>\", \"props\": { \"<itemProperty>\": { \"type\": \"string\", \"value\": \"<text>\" } } }\r\n" +
            "          ]\r\n" +
            "        }\r\n" +
            "      },\r\n" +
            "      \"<nextProperty>\": { \"type\": \"bool\", \"value\": true }\r\n" +
            "    }\r\n" +
            "  },\r\n" +
            "  \"children\": { \"name\": \"children\", \"children\": [ <child items, in the same item shape> ] }\r\n" +
            "}\r\n" +
            "Rules: a list property's object holds only \"type\" and \"value\"; close it before the next property. " +
            "\"children\" (the storyboard's own items) is a sibling of \"properties\" at the top level, never inside \"properties\".";

        /// <summary>Combined format notes to add to a generation prompt: the property-type mapping first, then the storyboard shape.</summary>
        public static string FormatNote => PropertyTypeMappingNote + Environment.NewLine + StoryboardShapeNote;

        /// <summary>Build one syntactically valid storyboard: every layout and common property with its correct JSON type and a placeholder value, and one child per picked layout child kind.</summary>
        public static string CreateExampleStoryboardJson(
            LayoutSummary storyboardLayout,
            CommonLayoutSummary commonLayout,
            string sbid,
            string? title = null,
            string identifier = "",
            string classification = "",
            int shortId = 0,
            bool includeSampleChildren = true,
            int sampleChildrenMax = 6,
            bool omitDeclaredDefaults = false,
            IEnumerable<string>? canvasActionNames = null,
            Func<string, CanvasElementTypes>? allowedElementKinds = null)
        {
            // A blank sbid is replaced with a new GUID, so the example always carries an id.
            if (string.IsNullOrWhiteSpace(sbid))
                sbid = Guid.NewGuid().ToString();

            // A null layout yields the type "Storyboard" and the category "layout".
            string storyboardType = storyboardLayout?.sbType ?? "Storyboard";
            string category = storyboardLayout?.category ?? "layout";
            // With no usable title and a null layout this gives "Example Storyboard"; a given
            // title is trimmed.
            title = string.IsNullOrWhiteSpace(title) ? $"Example {storyboardType}" : title.Trim();

            // The "properties" and "children" wrappers carry a "name" equal to their key, matching
            // StoryboardShapeNote; Newtonsoft keeps keys in insertion order, so the output lists
            // them as written here.
            JObject sb = new()
            {
                ["category"] = category,
                ["classification"] = classification ?? "",
                ["identifier"] = identifier ?? "",
                ["sbid"] = sbid,
                ["shortid"] = shortId,
                ["title"] = title,
                ["type"] = storyboardType,
                ["properties"] = new JObject
                {
                    ["name"] = "properties",
                    ["props"] = new JObject()
                },
                ["children"] = new JObject
                {
                    ["name"] = "children",
                    ["children"] = new JArray()
                }
            };

            // These references point into the skeleton, so later steps add properties and children
            // in place without rebuilding sb.
            JObject propsObj = (JObject)sb["properties"]!["props"]!;
            JArray childrenArr = (JArray)sb["children"]!["children"]!;

            // STEP 1: gather all property descriptors: common + storyboard-specific
            Dictionary<string, LayoutPropertySummary> merged = new(StringComparer.OrdinalIgnoreCase);
            // Common properties go in first, so a storyboard property with the same name
            // (case-insensitively) replaces the common one in the next loop.
            MergeCommonLayoutProperties(commonLayout, merged);

            if (storyboardLayout?.properties is not null)
            {
                foreach (KeyValuePair<string, LayoutPropertySummary?> kv in storyboardLayout.properties)
                {
                    // Blank names are skipped, and a null summary is treated as a stringProp,
                    // which yields an empty string placeholder.
                    if (string.IsNullOrWhiteSpace(kv.Key)) continue;
                    merged[kv.Key.Trim()] = kv.Value ?? new LayoutPropertySummary { propertyType = "stringProp" };
                }
            }

            // STEP 2: create a full definition for each property, in alpha order
            foreach (string propName in merged.Keys.OrderBy(k => k, StringComparer.OrdinalIgnoreCase))
            {
                //exclude any properties the XML defines with default values, if requested
                if (omitDeclaredDefaults)
                {
                    // Only a non-empty declaredDefault excludes a property;
                    // MergeCommonLayoutProperties never sets declaredDefault, so common properties
                    // are never dropped by this filter.
                    if (!string.IsNullOrEmpty(merged[propName]?.declaredDefault))
                        continue;
                }
                // Because keys are visited in case-insensitive alphabetical order, "Dimensions" is
                // written before "hyperLinks", whatever order the layouts declare them in.
                propsObj[propName] = CreateDefaultPropFromSummary(propName, merged[propName], false);
            }

            // Force-include hyperLinks and wcn even if no layout currently declares them
            EnsureCecProp(propsObj, "hyperLinks");
            EnsureCecProp(propsObj, "wcn");

            // STEP 3: children. Up to sampleChildrenMax of the declared layout child kinds,
            // each with its own properties.
            if (includeSampleChildren)
            {
                if (storyboardLayout?.children is not null)
                {
                    // This type is used when a picked kind has no elementType or cannot be found
                    // in the kinds dictionary.
                    string fallbackChildType = storyboardLayout.children.elementType ?? "ChildElement";
                    // Only the "presentation" category (any casing) gives its children Position
                    // values.
                    bool usePositioning = string.Equals(category, "presentation", StringComparison.OrdinalIgnoreCase);
                    // Positions start at 0 and grow by a random 1000 to 5000 per child, since Next
                    // excludes its upper bound; for example 0, 2371, 6104, giving a strictly
                    // increasing order.
                    Random position = new();
                    int positionValue = 0;

                    var kinds = storyboardLayout.children.items;
                    // A null or empty kinds dictionary produces no sample children at all.
                    if (kinds is { Count: > 0 })
                    {
                        // Children appear in the order PickSampleChildNames returns, with common
                        // names such as header and paragraph first.
                        foreach (string kindName in PickSampleChildNames(kinds.Keys, sampleChildrenMax))
                        {
                            // The picked name may use the fixed lower-case spelling from
                            // PickSampleChildNames; if the lookup fails, kind stays null, and the
                            // child gets the fallback type and no properties.
                            kinds.TryGetValue(kindName, out LayoutChildKindSummary? kind);

                            // Each child gets its own new GUID.
                            JObject child = new()
                            {
                                ["id"] = Guid.NewGuid().ToString(),
                                ["name"] = kindName,
                                ["type"] = kind?.elementType ?? fallbackChildType,
                                ["props"] = new JObject()
                            };

                            JObject ceProps = (JObject)child["props"]!;
                            if (kind?.properties is not null)
                            {
                                // Child properties are written in the same alphabetical order as
                                // the storyboard properties.
                                foreach (string childPropName in kind.properties.Keys.OrderBy(k => k, StringComparer.OrdinalIgnoreCase))
                                {
                                    LayoutPropertySummary? childPs = kind.properties[childPropName];
                                    //exclude any properties the XML defines with default values, if requested
                                    if (omitDeclaredDefaults)
                                    {
                                        // Children apply the same declaredDefault filter as the
                                        // storyboard properties in step 2.
                                        if (!string.IsNullOrEmpty(childPs?.declaredDefault))
                                            continue;
                                    }
                                    // A property whose summary is null becomes an empty string
                                    // placeholder.
                                    ceProps[childPropName] = CreateDefaultPropFromSummary(childPropName, childPs, isChildProp: true);
                                }

                                // Give title/body a tangible sample value for visual QA/comparison (only if these match
                                // a layout property we write as a plain string; an enum-style value stays at its default).
                                if (ceProps.Property("text") is not null && IsStringPropSummary(kind, "text"))
                                {
                                    ceProps["text"] = new JObject { ["type"] = "string", ["value"] = $"[Example {kindName} text]" };
                                }

                                // Body follows the same rule as text, giving for example "[Example
                                // card body]".
                                if (ceProps.Property("body") is not null && IsStringPropSummary(kind, "body"))
                                {
                                    ceProps["body"] = new JObject { ["type"] = "string", ["value"] = $"[Example {kindName} body]" };
                                }
                            }

                            if (usePositioning)
                            {
                                // A Position already written from the layout is left at its
                                // placeholder; only a missing one receives positionValue.
                                EnsurePositionProp(ceProps, positionValue);
                                // The increment happens after the write, so the first child gets
                                // 0.
                                positionValue += position.Next(1000, 5001);
                            }

                            childrenArr.Add(child);
                        }
                    }
                }
            }

            // Canvas storyboards also get sample canvas elements as children.
            if (CanvasActionsJsonSummarizer.UsesCanvas(storyboardLayout))
                AddSampleCanvasElements(childrenArr, canvasActionNames, allowedElementKinds);

            // Formatting.None writes the JSON on one line without indentation.
            return sb.ToString(Newtonsoft.Json.Formatting.None);
        }

        /// <summary>
        /// One sample of every canvas element kind - text, rectangle, graphic and a line with
        /// an end arrowhead. Each declared canvas action is attached to the first unused sample
        /// whose kind the action allows; actions left without a sample are skipped.
        /// </summary>
        private static void AddSampleCanvasElements(
            JArray childrenArr,
            IEnumerable<string>? actionNames,
            Func<string, CanvasElementTypes>? allowedElementKinds)
        {
            // The samples sit in a fixed order of text, rectangle, graphic and arrow, and actions
            // are matched by scanning this list front to back, so earlier samples take actions
            // first.
            var kinds = new List<(JObject element, CanvasElementTypes kind)>
            {
                (CanvasElement(
                     "Example text",
                     Rect(60, 40, 240, 60),
                     ("DisplayType", Str("text")),
                     ("IsHtml", Bool(true)),
                     ("Text", Str("<div style=\"text-align:center\">Example label</div>"))),
                 CanvasElementTypes.Text),

                (CanvasElement(
                     "Example rectangle",
                     Rect(360, 40, 240, 60),
                     ("DisplayType", Str("shape")),
                     ("ShapeType", Str("rectangle"))),
                 CanvasElementTypes.Rectangle),

                (CanvasElement(
                     "Example graphic",
                     Rect(660, 40, 160, 120),
                     ("DisplayType", Str("graphic")),
                     ("Graphic", new JObject
                      {
                          ["type"] = "asset",
                          ["value"] = new JObject
                          {
                              ["filename"] = "example_graphic.png",
                              ["description"] = "A specific, generation-ready description of the picture.",
                              ["source"] = ""
                          }
                      }),
                     ("AutosizeGraphic", Bool(true)),
                     ("KeepAspectRation", Bool(true))),
                 CanvasElementTypes.Graphic),

                (CanvasElement(
                     "Example arrow",
                     Rect(300, 260, 520, 360),
                     ("DisplayType", Str("shape")),
                     ("ShapeType", Str("line")),
                     ("ArrowEnds", Str("End"))),
                 CanvasElementTypes.Line)
            };

            // Samples are tracked by reference, so each sample receives at most one action.
            var used = new HashSet<JObject>();
            // A null list gives no actions, and blank names are skipped; a repeated name is
            // handled again and can land on a second sample.
            foreach (string action in (actionNames ?? Enumerable.Empty<string>()).Where(a => !string.IsNullOrWhiteSpace(a)))
            {
                // With no callback, or a None result, any unused sample fits. Otherwise the flags
                // are tested; for example, Text|Line takes the text sample first and the arrow
                // next.
                CanvasElementTypes allowed = allowedElementKinds?.Invoke(action) ?? CanvasElementTypes.None;
                (JObject element, CanvasElementTypes kind) = kinds.FirstOrDefault(s =>
                    !used.Contains(s.element)
                    && (allowed == CanvasElementTypes.None || (allowed & s.kind) != 0));
                // When no unused sample fits, FirstOrDefault returns the default tuple, whose
                // element is null, and the action is dropped.
                if (element is null)
                    continue;

                used.Add(element);
                JObject ceProps = (JObject)element["props"]!;
                // ActionType names the action, and a property of the same name holds its settings
                // as an empty "ppc" object.
                ceProps["ActionType"] = Str(action);
                ceProps[action] = new JObject
                {
                    ["type"] = "ppc",
                    ["value"] = new JObject { ["name"] = action, ["props"] = new JObject() }
                };
            }

            // All four samples are appended, whether or not they received an action.
            foreach ((JObject child, _) in kinds)
                childrenArr.Add(child);
        }

        private static JObject CanvasElement(string name, JObject dimensions, params (string Name, JObject Value)[] props)
        {
            // Dimensions is written first, then the given properties in argument order; a later
            // duplicate name overwrites an earlier one.
            JObject ceProps = new() { ["Dimensions"] = dimensions };
            foreach ((string propName, JObject value) in props)
                ceProps[propName] = value;
            return new JObject
            {
                ["name"] = name,
                ["props"] = ceProps,
                ["id"] = Guid.NewGuid().ToString(),
                ["type"] = "canvasElement"
            };
        }

        private static JObject Rect(int left, int top, int width, int height)
        {
            // Wraps the four numbers in the same type/value shape every property uses.
            return new JObject
            {
                ["type"] = "rect",
                ["value"] = new JObject { ["left"] = left, ["top"] = top, ["width"] = width, ["height"] = height }
            };
        }

        /// <summary>
        /// Str and Bool wrap a value as a typed property, the same shape
        /// CreateDefaultPropFromSummary returns.
        /// </summary>
        private static JObject Str(string value) => new() { ["type"] = "string", ["value"] = value };
        private static JObject Bool(bool value) => new() { ["type"] = "bool", ["value"] = value };

        private static void EnsurePositionProp(JObject ceProps, int position)
        {
            // A null props object is ignored, and an existing Position is never overwritten.
            if (ceProps is null) return;

            if (ceProps.Property("Position") is null)
                ceProps["Position"] = new JObject { ["type"] = "int", ["value"] = position };
        }

        private static void MergeCommonLayoutProperties(CommonLayoutSummary commonLayout, Dictionary<string, LayoutPropertySummary> merged)
        {
            // A null common layout or property list contributes nothing.
            if (commonLayout?.properties is null)
                return;

            foreach (PropertyDefinition prop in commonLayout.properties)
            {
                // Null entries and entries without a name are skipped.
                if (prop is null)
                    continue;

                string propName = prop.propertyName;
                if (string.IsNullOrWhiteSpace(propName))
                    continue;

                // Missing strings fall back to empty text or to stringProp; declaredDefault and
                // targetElementType are not copied, so a common ceProp property gets an empty
                // targetType.
                merged[propName.Trim()] = new LayoutPropertySummary
                {
                    controlType = prop.controlType ?? "",
                    propertyType = prop.propertyType ?? "stringProp",
                    supportsAssetDimensions = prop.supportsAssetDimensions,
                    description = prop.description ?? "",
                    required = prop.required,
                    allowedValues = prop.allowedValues ?? new List<string>()
                };
            }
        }

        private static JObject CreateDefaultPropFromSummary(string propName, LayoutPropertySummary? ps, bool isChildProp)
        {
            // A null summary or null propertyType is treated as stringProp; trimming lets padded
            // names such as " boolProp " still map.
            string propType = (ps?.propertyType ?? "stringProp").Trim();

            // Non-storyboard editor actions (preview, attachment manager, ...) are not data properties.
            if (propType.Equals("ignore", StringComparison.OrdinalIgnoreCase))
                return new JObject { ["type"] = "string", ["value"] = "" };

            // The mapped JSON type picks the placeholder shape; unknown types end in the string
            // default below.
            string jsonType = ToJsonPropType(propType, ps?.controlType);

            switch (jsonType)
            {
                case "asset":
                    JObject media = new JObject
                    {
                        ["captionsFile"] = "",
                        ["autoplay"] = false,
                        ["loop"] = false
                    };
                    if (ps != null)
                    {
                        // Width and height are added only when supportsAssetDimensions is true; a
                        // null value counts as false.
                        if (ps.supportsAssetDimensions.GetValueOrDefault())
                        {
                            media["width"] = 0;
                            media["height"] = 0;
                        }
                    }
                    return new JObject
                    {
                        ["type"] = "asset",
                        ["value"] = new JObject
                        {
                            ["filename"] = "[file name]",
                            ["description"] = "",
                            ["source"] = "",
                            ["media"] = media
                        }
                    };

                case "bool":
                    return new JObject { ["type"] = "bool", ["value"] = false };

                case "int":
                    return new JObject { ["type"] = "int", ["value"] = 0 };

                case "rect":
                    // A property named Dimensions (any casing) gets a visible 64,64 320x180 box;
                    // every other rect is all zeros.
                    bool isDimensions = string.Equals(propName, "Dimensions", StringComparison.OrdinalIgnoreCase);
                    return new JObject
                    {
                        ["type"] = "rect",
                        ["value"] = new JObject
                        {
                            ["left"] = isDimensions ? 64 : 0,
                            ["top"] = isDimensions ? 64 : 0,
                            ["width"] = isDimensions ? 320 : 0,
                            ["height"] = isDimensions ? 180 : 0
                        }
                    };

                // The list's name repeats the property name, and it starts with no children.
                case "cec":
                    return new JObject
                    {
                        ["type"] = "cec",
                        ["value"] = new JObject
                        {
                            ["name"] = propName,
                            ["children"] = new JArray()
                        }
                    };

                case "package":
                    return new JObject
                    {
                        ["type"] = "package",
                        ["value"] = new JObject
                        {
                            ["folderName"] = "[folder name]",
                            ["asset"] = new JObject
                            {
                                ["filename"] = "[file name]",
                                ["description"] = "",
                                ["source"] = "",
                                ["media"] = new JObject
                                {
                                    ["captionsFile"] = "",
                                    ["autoplay"] = false,
                                    ["loop"] = false
                                }
                            }
                        }
                    };

                // Both from and to get the same placeholder text.
                case "location":
                    return new JObject
                    {
                        ["type"] = "location",
                        ["value"] = new JObject
                        {
                            ["from"] = "[destination sbid]",
                            ["to"] = "[destination sbid]"
                        }
                    };

                // targetType comes from the summary and is empty when the summary or its value is
                // missing.
                case "ceRef":
                    return new JObject
                    {
                        ["type"] = "ceRef",
                        ["value"] = new JObject
                        {
                            ["targetId"] = "[matching child element id]",
                            ["targetType"] = ps?.targetElementType ?? string.Empty
                        }
                    };

                // Color placeholders are an empty string, not an object.
                case "color":
                    return new JObject { ["type"] = "color", ["value"] = "" };

                case "string":
                // Any type without its own case, including "ignore"-free unknowns from
                // ToJsonPropType, ends as an empty string.
                default:
                    return new JObject { ["type"] = "string", ["value"] = "" };
            }
        }

        private static string ToJsonPropType(string propertyType, string? controlType)
        {
            // A blank type maps to string without consulting controlType.
            if (string.IsNullOrWhiteSpace(propertyType))
                return "string";

            // Matching is exact and case-sensitive on the trimmed name; "intProp or floatProp" is
            // matched as that whole literal.
            switch (propertyType.Trim())
            {
                case "assetProp":   return "asset";
                case "stringProp":  return "string";
                case "boolProp":    return "bool";
                case "colorProp":   return "color";
                case "packageProp": return "package";
                case "locationProp":return "location";
                case "ceProp":      return "ceRef";
                case "rectProp":    return "rect";
                case "cec":         return "cec";
                case "intProp":     return "int";
                case "intProp or floatProp": return "int";

                // For example, "floatProp" with controlType "Number" matches no case, lower-cases
                // to "number" and maps to int; with no recognised control it maps to string.
                default:
                    // Fallback: infer from control type
                    if (!string.IsNullOrWhiteSpace(controlType))
                    {
                        string ctrl = controlType.Trim().ToLowerInvariant();
                        // A "list" control maps to string, not to cec.
                        if (ctrl == "list") return "string";
                        if (ctrl == "checkbox") return "bool";
                        if (ctrl == "number") return "int";
                        if (ctrl == "graphic" || ctrl == "audio" || ctrl == "video" || ctrl == "asset") return "asset";
                    }
                    return "string";
            }
        }

        private static bool IsStringPropSummary(LayoutChildKindSummary? kind, string propName)
        {
            // A missing kind, property list or property yields false, so the sample text is not
            // applied.
            if (kind?.properties is null) return false;
            if (!kind.properties.TryGetValue(propName, out LayoutPropertySummary? ps)) return false;
            // The propertyType test ignores case, unlike ToJsonPropType, which does not.
            return string.Equals(ps?.propertyType, "stringProp", StringComparison.OrdinalIgnoreCase);
        }

        private static void EnsureCecProp(JObject propsObj, string name)
        {
            // A null object or blank name leaves nothing to add.
            if (propsObj is null || string.IsNullOrWhiteSpace(name))
                return;

            if (propsObj.Property(name) is not null)
                return;

            propsObj[name] = new JObject
            {
                ["type"] = "cec",
                ["value"] = new JObject { ["name"] = name, ["children"] = new JArray() }
            };
        }

        private static IEnumerable<string> PickSampleChildNames(IEnumerable<string> keys, int max)
        {
            // Blank names are dropped and null input becomes an empty list; the set makes the
            // common-name test ignore case.
            List<string> list = keys?.Where(k => !string.IsNullOrWhiteSpace(k)).ToList() ?? new List<string>();
            HashSet<string> set = new(list, StringComparer.OrdinalIgnoreCase);
            string[] commonOrder = new[]
            {
                "header", "span", "divider", "spacer", "paragraph", "card", "image", "video", "audio", "reveal"
            };

            // For keys {image, quiz, Header} and max 2, the first loop adds "header" and then
            // "image", reaches 2 and returns.
            List<string> chosen = new();
            foreach (string it in commonOrder)
            {
                // The fixed lower-case spelling is added, not the caller's own casing.
                if (set.Contains(it))
                    chosen.Add(it);

                // The cap is checked after each common name even when none was added, so a max of
                // 0 or less returns at most one name.
                if (chosen.Count >= max)
                    return chosen;
            }

            foreach (string it in list)
            {
                // The case-insensitive test keeps "Header" from being added again after "header".
                if (!chosen.Contains(it, StringComparer.OrdinalIgnoreCase))
                {
                    chosen.Add(it);
                    if (chosen.Count >= max)
                        break;
                }
            }

            // The result can hold fewer than max names when the input has fewer distinct ones.
            return chosen;
        }
    }
}
