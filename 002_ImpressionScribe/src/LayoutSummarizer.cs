/*
 * Turns layout XML into LayoutSummary objects that describe a storyboard's properties, its
 * sequencer child kinds and mapping rules for a generation prompt. Each public summarizer parses
 * the XML, reads the root attributes and description meta, then runs ReadChildStoryboardMetas,
 * ExtractStoryboardPropertiesRecursive, AddCanvasBackgroundProperty and
 * ExtractChildrenFromSequencer in that order. Property extraction skips sequencers and their
 * items, and those are gathered separately as child kinds, so a field lands in only one of the two
 * places. Errors are written to the console instead of thrown, so a caller may get a partly filled
 * or empty summary.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;

/// <summary>
/// Extracts a description from a Layout XML string.
/// </summary>
public static class LayoutSummarizer
{
    /// <summary>
    /// Compared case-insensitively; these names mark subtrees that property extraction skips and
    /// that ExtractChildrenFromSequencer searches for.
    /// </summary>
    private static readonly HashSet<string> SequencerNames = new HashSet<string>(StringComparer.OrdinalIgnoreCase)
    {
        "Sequencer",
        "AudioSequencer",
        "VideoSequencer",
        "TimeSequencer"
    };

    /// <summary>
    /// Case-insensitive item names; only direct children of a sequencer with one of these names
    /// become child kinds.
    /// </summary>
    private static readonly HashSet<string> SequencerItemNames = new HashSet<string>(StringComparer.OrdinalIgnoreCase)
    {
        "SequencerItem",
        "AudioSequencerItem",
        "VideoSequencerItem",
        "TimeSequencerItem"
    };

    /// <summary>
    /// Expects a single layout element as the XML root. Unlike SummarizeLayoutsXml it does not
    /// check excludeFromLessonGeneration. If parsing or any later step throws, the error is logged
    /// and whatever was filled in so far is returned.
    /// </summary>
    public static LayoutSummary SummarizeStoryboardLayoutXml(string layout)
    {
        var result = new LayoutSummary();

        try
        {
            var layoutElement = XElement.Parse(layout);

            // A missing attribute becomes "unknown"; useCanvas is kept as the string "true" or
            // "false", never null.
            result.sbType = layoutElement.Attribute("sbType")?.Value ?? "unknown";
            result.category = layoutElement.Attribute("category")?.Value ?? "unknown";
            result.useCanvas = NormalizeBooleanAttribute(layoutElement.Attribute("hasCanvas")?.Value);
            // Takes the first direct meta child whose name attribute matches "description" in any
            // case; its text is not trimmed here, unlike property descriptions.
            result.description = layoutElement
                .Elements("meta")
                .FirstOrDefault(m => string.Equals((string)m.Attribute("name"), "description", StringComparison.OrdinalIgnoreCase))
                ?.Value ?? string.Empty;
            ReadChildStoryboardMetas(layoutElement, result);

            // The root starts with an empty prefix; every property found below is added to
            // result.properties.
            ExtractStoryboardPropertiesRecursive(layoutElement, "", result.properties);
            // Must follow property extraction so that the canvas background check sees any
            // property already declared as Background.
            AddCanvasBackgroundProperty(result);
            ExtractChildrenFromSequencer(layoutElement, result);
        }
        catch (Exception ex)
        {
            Console.WriteLine($"[ERROR] Failed to parse layout XML: {ex.Message}");
        }

        return result;
    }

    /// <summary>
    /// Builds a summary holding only the fixed description and the extracted properties; sbType,
    /// category, canvas, child metas and children are not read from the XML.
    /// </summary>
    public static LayoutSummary SetCommonLayoutsXml(string layout)
    {
        var result = new LayoutSummary();

        try
        {
            var layoutElement = XElement.Parse(layout);

            result.description = $"Common Storyboard data that is available to every Storyboard type where appropriate.\r\n" +
                $"NOTE: Common <cec> elements reside in the 'properties' <ppc>.";
            ExtractStoryboardPropertiesRecursive(layoutElement, "", result.properties);
        }
        catch (Exception ex)
        {
            Console.WriteLine($"[ERROR] Failed to parse layout XML: {ex.Message}");
        }

        return result;
    }

    /// <summary>
    /// Expects a wrapper root whose direct children named exactly "Layout" are each summarized in
    /// document order. A failure inside one layout skips only that layout; a parse failure of the
    /// whole string returns an empty list.
    /// </summary>
    public static List<LayoutSummary> SummarizeLayoutsXml(string xmlString)
    {
        var result = new List<LayoutSummary>();

        try
        {
            var doc = XElement.Parse(xmlString);
            var layoutElements = doc.Elements("Layout");

            foreach (var layoutElement in layoutElements)
            {
                try
                {
                    // Excluded layouts are left out of the list without a log line.
                    if (IsExcludedFromLessonGeneration(layoutElement))
                        continue;

                    var summary = new LayoutSummary
                    {
                        sbType = layoutElement.Attribute("sbType")?.Value ?? "unknown",
                        category = layoutElement.Attribute("category")?.Value ?? "unknown",
                        useCanvas = NormalizeBooleanAttribute(layoutElement.Attribute("hasCanvas")?.Value),
                        description = layoutElement
                            .Elements("meta")
                            .FirstOrDefault(m => string.Equals((string)m.Attribute("name"), "description", StringComparison.OrdinalIgnoreCase))
                            ?.Value ?? string.Empty
                    };
                    ReadChildStoryboardMetas(layoutElement, summary);

                    ExtractStoryboardPropertiesRecursive(layoutElement, "", summary.properties);
                    AddCanvasBackgroundProperty(summary);
                    ExtractChildrenFromSequencer(layoutElement, summary);

                    result.Add(summary);
                }
                catch (Exception itemEx)
                {
                    Console.WriteLine($"[WARN] Skipped layout due to error: {itemEx.Message}");
                }
            }
        }
        catch (Exception ex)
        {
            Console.WriteLine($"[ERROR] Failed to parse layouts XML: {ex.Message}");
        }

        return result;
    }

    /// <summary>
    /// Copies childStoryboards and childTypes metas into the summary, and gives menu storyboards a
    /// default child type when none is declared.
    /// </summary>
    private static void ReadChildStoryboardMetas(XElement layoutElement, LayoutSummary summary)
    {
        // Returns the trimmed text of the first meta with this name (any case), or null when there
        // is none.
        string MetaValue(string name)
        {
            return layoutElement
                .Elements("meta")
                .FirstOrDefault(m => string.Equals((string)m.Attribute("name"), name, StringComparison.OrdinalIgnoreCase))
                ?.Value?.Trim();
        }

        // An empty or missing value leaves summary.childStoryboards as it was; otherwise it is
        // stored lowercased.
        var childStoryboards = MetaValue("childStoryboards");
        if (!string.IsNullOrEmpty(childStoryboards))
            summary.childStoryboards = childStoryboards.ToLowerInvariant();

        var childTypes = MetaValue("childTypes");
        if (!string.IsNullOrEmpty(childTypes))
        {
            // Splits on commas, trims, drops blanks and removes case-insensitive duplicates while
            // keeping the first spelling; for example " Header, header,,Image " gives ["Header",
            // "Image"].
            summary.childTypes = childTypes
                .Split(',')
                .Select(t => t.Trim())
                .Where(t => t.Length > 0)
                .Distinct(StringComparer.OrdinalIgnoreCase)
                .ToList();
            // Returning here means a declared childTypes list is never replaced by the menu
            // default below.
            return;
        }

        // Menu storyboards without declared child types host container children.
        if (string.Equals(((string)layoutElement.Attribute("category") ?? string.Empty).Trim(),
                          "menu",
                          StringComparison.OrdinalIgnoreCase))
        {
            // Reached only when the childTypes meta is absent or blank and the category attribute,
            // trimmed, equals "menu" in any case.
            summary.childTypes = new List<string> { "container" };
        }
    }

    /// <summary>
    /// A layout is excluded only when its first excludeFromLessonGeneration meta holds "true",
    /// "yes" or "1" (any case, trimmed); "false", "no" or an empty value keep it. A null element
    /// counts as excluded.
    /// </summary>
    private static bool IsExcludedFromLessonGeneration(XElement layoutElement)
    {
        if (layoutElement == null)
            return true;

        var metaExclusion = layoutElement
            .Elements("meta")
            .FirstOrDefault(meta => string.Equals((string)meta.Attribute("name"),
                                                 "excludeFromLessonGeneration",
                                                 StringComparison.OrdinalIgnoreCase));
        if (metaExclusion == null)
            return false;

        var value = (metaExclusion.Value ?? string.Empty).Trim();
        return string.Equals(value, "true", StringComparison.OrdinalIgnoreCase)
            || string.Equals(value, "yes", StringComparison.OrdinalIgnoreCase)
            || string.Equals(value, "1", StringComparison.OrdinalIgnoreCase);
    }

    /// <summary>
    /// Walks the tree depth-first and adds one entry per element that has a non-blank propertyName
    /// and a known control type. The entry key is that element's own propertyName, so a repeated
    /// name found later in document order overwrites the earlier entry.
    /// </summary>
    private static void ExtractStoryboardPropertiesRecursive(XElement parent, string prefix, Dictionary<string, LayoutPropertySummary> result)
    {
        if (parent == null) return;

        foreach (var element in parent.Elements())
        {
            // The try is per element: a failing node is logged and skipped along with its
            // descendants, while its siblings are still processed.
            try
            {
                var name = element.Name.LocalName;

                // Sequencers and their items, with all their descendants, are skipped here because
                // their fields become child-kind properties, not storyboard properties.
                if (SequencerNames.Contains(name) || SequencerItemNames.Contains(name))
                    continue;

                // 🔹 Handle SelectorItem (recurse with special rule)
                if (name.ToLower() == "selectoritem")
                {
                    // A SelectorItem is never recorded itself (its propertyName is an option value
                    // gathered by GetAllowedValues); the controls inside it are walked with an
                    // empty prefix and so become ordinary storyboard properties. The continue
                    // keeps the node from also taking the general path below.
                    ExtractStoryboardPropertiesRecursive(element, "", result);
                    continue; // 🔥 important: don't go to main recursion again
                }

                var propertyName = element.Attribute("propertyName")?.Value;
                var hasPropertyName = !string.IsNullOrWhiteSpace(propertyName);
                // Equals propertyName whenever a property is recorded, which makes the key the
                // element's own name.
                var newPrefix = hasPropertyName
                    ? propertyName
                    : prefix;

                // Add if it's a real storyboard property
                if (hasPropertyName)
                {
                    // Extract description from <meta name="description">
                    var description = element
                                        .Elements("meta")
                                        .FirstOrDefault(m => string.Equals((string)m.Attribute("name"), "description", StringComparison.OrdinalIgnoreCase))
                                        ?.Value
                                        ?.Trim() ?? "";

                    // Only a required meta whose trimmed value is "true" (any case) counts; "yes"
                    // or "1" leave the property optional, unlike the exclusion meta.
                    var required = element
                                        .Elements("meta")
                                        .Any(m =>
                                            string.Equals((string)m.Attribute("name"), "required", StringComparison.OrdinalIgnoreCase) &&
                                            string.Equals((m.Value ?? string.Empty).Trim(), "true", StringComparison.OrdinalIgnoreCase));


					// The element's local name is the control type, such as TextField or Graphic.
					var controlType = element.Name.LocalName;

                    Console.WriteLine($"Processing property: {newPrefix} with control type: {controlType}");
                    // Controls that GetPropertyType maps to "ignore" are not recorded, but their
                    // children are still walked below.
                    var includeInLayoutSummary = GetPropertyType(controlType) != "ignore";

                    if (includeInLayoutSummary)
                    {
                        var allowedValues = GetAllowedValues(element, controlType);

                        // For example a Number with meta description "Speed" and default="5" gets
                        // the description "Speed Default: 5. Leave it out unless the request asks
                        // for a different value."; with no description meta the leading space is
                        // trimmed away.
                        result[newPrefix] = new LayoutPropertySummary
                        {
                            controlType = controlType,
                            propertyType = GetPropertyType(controlType),
                            textFormat = GetTextFormat(element),
                            supportsAssetDimensions = GetSupportsAssetDimensions(element),
                            description = ((description ?? string.Empty) + DescribeDeclaredDefault(element)).Trim(),
                            declaredDefault = GetDeclaredDefault(element),
                            required = required,
                            allowedValues = allowedValues
                        };
                    }

                }

                // Decide what prefix to pass down to the children
                var childPrefix = hasPropertyName
                    ? newPrefix
                    : prefix;

                // Always recurse into children (even meta/common)
                ExtractStoryboardPropertiesRecursive(element, childPrefix, result);
            }
            catch (Exception ex)
            {
                // Log but continue
                Console.WriteLine($"[WARN] Skipped malformed property node: {ex.Message}");
            }
        }
    }

    /// <summary>
    /// Collects every sequencer anywhere under the layout into summary.children: the primary
    /// collection type, media file property, one child kind per item, and the mapping rules a
    /// prompt needs for children. Does nothing when there is no sequencer, so summary.children and
    /// mappingRules stay untouched for plain layouts.
    /// </summary>
    private static void ExtractChildrenFromSequencer(XElement layoutElement, LayoutSummary summary)
    {
        if (layoutElement == null || summary == null)
            return;

        // Descendants are listed in document order, which decides which sequencer wins for
        // collectionType and mediaFilePropertyName.
        var sequencerElements = layoutElement
                                .Descendants()
                                .Where(e => SequencerNames.Contains(e.Name.LocalName))
                                .ToList();

        if (sequencerElements.Count == 0)
            return;

        // The children summary is created only on first need and reused if the caller already set
        // one.
        var children = summary.children ?? (summary.children = new LayoutChildrenSummary());

        foreach (var sequencerElement in sequencerElements)
        {
            var isAudioSequencer = string.Equals(
                sequencerElement.Name.LocalName,
                "AudioSequencer",
                StringComparison.OrdinalIgnoreCase);
            var isVideoSequencer = string.Equals(
                sequencerElement.Name.LocalName,
                "VideoSequencer",
                StringComparison.OrdinalIgnoreCase);

            // The first sequencer sets collectionType and propertyName, but any AudioSequencer
            // overrides them; for example a Sequencer followed by an AudioSequencer yields
            // "AudioSequencer".
            if (string.IsNullOrWhiteSpace(children.collectionType) || isAudioSequencer)
            {
                children.collectionType = sequencerElement.Name.LocalName;
                children.propertyName = sequencerElement.Attribute("propertyName")?.Value?.Trim() ?? string.Empty;
            }

            // A blank or missing fileNameProperty falls back to "AudioFile".
            if (isAudioSequencer)
            {
                children.hasAudioSequencer = true;
                children.mediaFilePropertyName = sequencerElement.Attribute("fileNameProperty")?.Value?.Trim();
                if (string.IsNullOrWhiteSpace(children.mediaFilePropertyName))
                    children.mediaFilePropertyName = "AudioFile";
            }
            // Video and audio share mediaFilePropertyName, so when both sequencers exist the one
            // later in document order sets it.
            if (isVideoSequencer)
            {
                children.hasVideoSequencer = true;
                children.mediaFilePropertyName = sequencerElement.Attribute("fileNameProperty")?.Value?.Trim();
                if (string.IsNullOrWhiteSpace(children.mediaFilePropertyName))
                    children.mediaFilePropertyName = "VideoFile";
            }
            // May be null when the sequencer has no elementType; each of its kinds then carries
            // null.
            var sequencerElementType = sequencerElement.Attribute("elementType")?.Value?.Trim();

            // Only direct children that are sequencer items are read; an item without a
            // propertyName is skipped. An item name already seen under another sequencer is
            // overwritten by the later one.
            foreach (var item in sequencerElement.Elements().Where(e => SequencerItemNames.Contains(e.Name.LocalName)))
            {
                var cecName = item.Attribute("propertyName")?.Value?.Trim();
                if (string.IsNullOrWhiteSpace(cecName))
                    continue;

                // Record every sequencer kind; each kind keeps the elementType
                // of the sequencer that declares it.
                var kind = new LayoutChildKindSummary
                {
                    elementType = sequencerElementType
                };
                kind.meta = item
                    .Elements("meta")
                    .FirstOrDefault(m => string.Equals((string)m.Attribute("name"), "description", StringComparison.OrdinalIgnoreCase))
                    ?.Value
                    ?.Trim() ?? string.Empty;
                // Passes the sequencer's elementType down so a ChildElement field without its own
                // elementType can fall back to it.
                ExtractChildKindPropertiesRecursive(item, kind, sequencerElementType);
                children.items[cecName] = kind;
            }
        }

        // The shared elementType is set only when all kinds agree case-insensitively; for example
        // "Text" and "text" give "Text", while "Text" and "Image" or no kinds at all give null.
        var sequencerTypes = children.items.Values
            .Select(kind => kind.elementType)
            .Distinct(StringComparer.OrdinalIgnoreCase)
            .ToList();
        children.elementType = sequencerTypes.Count == 1 ? sequencerTypes[0] : null;

        // Rules are added only to an empty list, so rules already present are kept and not
        // duplicated.
        if (summary.mappingRules == null)
            summary.mappingRules = new List<string>();

        if (!summary.mappingRules.Any())
        {
            summary.mappingRules.Add("Storyboard child container is always storyboard.children (cecName='children').");
            summary.mappingRules.Add("Sequencer items do NOT become storyboard properties.");
            summary.mappingRules.Add("collectionType identifies the primary sequencer control; hasAudioSequencer remains true whenever an AudioSequencer is present.");
            summary.mappingRules.Add("For AudioSequencer, mediaFilePropertyName is the storyboard asset property that stores the audio filename and captions file.");
            summary.mappingRules.Add("For VideoSequencer, mediaFilePropertyName is the storyboard asset property that stores the required existing video filename and captions file.");
            summary.mappingRules.Add("Each SequencerItem propertyName becomes ce.name (e.g., 'header', 'paragraph').");
            summary.mappingRules.Add("For each child, use children.items[ce.name].elementType as ce.type. Each kind inherits its own Sequencer elementType. Different sequencers may have different types; never reuse one sequencer's type for another kind. children.elementType is populated only when all kinds share one type.");
            summary.mappingRules.Add("SequencerItem fields become ce.props entries.");
            summary.mappingRules.Add("A ChildElement field becomes a ceProp reference; in JSON use type='ceRef' with value.targetId equal to the referenced child ce.id and value.targetType equal to the field's targetElementType. Storyboard sbid is never a child-element target ID.");
        }

        // For storyboards with timed sequencers, require visual composition planning
        // and preserve the child kinds available above.
        if (sequencerElements.Any(seq =>
                string.Equals(seq.Name.LocalName, "AudioSequencer", StringComparison.OrdinalIgnoreCase) ||
                string.Equals(seq.Name.LocalName, "TimeSequencer", StringComparison.OrdinalIgnoreCase) ||
                string.Equals(seq.Name.LocalName, "VideoSequencer", StringComparison.OrdinalIgnoreCase)) &&
            children.items.Count > 0)
        {
            // Lists the kind names in the order the items collection enumerates its keys.
            var allowedKinds = string.Join(", ", children.items.Keys);
            summary.mappingRules.Add(
                $"Presentation composition requirement: plan with the complete children.items inventory. The exact available ce.name kinds are: {allowedKinds}. Use as many distinct kinds as are meaningfully applicable. Do not produce a presentation made almost entirely from repeated text entries. When the layout exposes lifecycle or emphasis actions such as remove, swap, replace, burst, effect, highlight, or similar kinds, use them at useful points and give every reference action a valid earlier target.");
            // Added together with the composition rule only for AudioSequencer, TimeSequencer or
            // VideoSequencer layouts that have at least one kind; a plain Sequencer gets neither.
            summary.mappingRules.Add(
                "Every presentation sequencer action child requires JSON props.Position encoded with type='int' and a nonnegative integer absolute time in milliseconds; it becomes intProp in persistence/XML. Position is supplied by the sequencer control and is required even when it is not repeated in an individual children.items property list. Use enough actions to stage the full presentation from beginning through end; do not collapse a multi-beat presentation into a token handful of actions or impose an arbitrary item cap.");

            // A kind counts as graphic-bearing when any of its properties has control type
            // Graphic, or has propertyType "asset" and a key containing "graphic" (both compared
            // case-insensitively).
            var graphicChildKinds = children.items
                .Where(item => item.Value.properties.Any(property =>
                    string.Equals(property.Value.controlType, "Graphic", StringComparison.OrdinalIgnoreCase) ||
                    (string.Equals(property.Value.propertyType, "asset", StringComparison.OrdinalIgnoreCase) &&
                     property.Key.IndexOf("graphic", StringComparison.OrdinalIgnoreCase) >= 0)))
                .Select(item => item.Key)
                .ToList();
            if (graphicChildKinds.Count > 0)
            {
                // The graphics rule is added only when at least one graphic-bearing kind exists.
                summary.mappingRules.Add(
                    $"Sequenced graphics are required. Graphic-bearing ce.name kinds are: {string.Join(", ", graphicChildKinds)}. A normal multi-beat presentation must include at least two distinct, instructionally meaningful graphics distributed across the timeline; a genuinely single-beat presentation must still include at least one. Each new graphic asset needs a unique descriptive .png filename and a specific generation-ready description.");
            }
        }
    }


    /// <summary>
    /// Records the fields of one sequencer item into kind.properties, depth-first, keyed by trimmed
    /// propertyName, with later duplicates overwriting earlier ones. Unlike the storyboard walk it
    /// has no per-node catch, so an exception reaches the caller's handler and ends that summary
    /// early, and a SelectorItem gets no special case: GetPropertyType maps it to "ignore", so it
    /// is not recorded but its children still are.
    /// </summary>
    private static void ExtractChildKindPropertiesRecursive(XElement parent,
                                                           LayoutChildKindSummary kind,
                                                           string sequencerElementType)
    {
        if (parent == null || kind == null)
            return;

        foreach (var element in parent.Elements())
        {
            var name = element.Name.LocalName;

            // Meta elements and nested sequencers or items are skipped with their subtrees; nested
            // sequencers are still found by the Descendants search in
            // ExtractChildrenFromSequencer.
            if (string.Equals(name, "meta", StringComparison.OrdinalIgnoreCase) ||
                SequencerNames.Contains(name) ||
                SequencerItemNames.Contains(name))
            {
                continue;
            }

            var propertyName = element.Attribute("propertyName")?.Value?.Trim();
            if (!string.IsNullOrWhiteSpace(propertyName))
            {
                var description = element
                                    .Elements("meta")
                                    .FirstOrDefault(m => string.Equals((string)m.Attribute("name"), "description", StringComparison.OrdinalIgnoreCase))
                                    ?.Value
                                    ?.Trim() ?? "";
                var required = element
                                    .Elements("meta")
                                    .Any(m =>
                                        string.Equals((string)m.Attribute("name"), "required", StringComparison.OrdinalIgnoreCase) &&
                                        string.Equals((m.Value ?? string.Empty).Trim(), "true", StringComparison.OrdinalIgnoreCase));

                var controlType = name;
                var propertyType = GetPropertyType(controlType);
                if (!string.Equals(propertyType, "ignore", StringComparison.OrdinalIgnoreCase))
                {
                    var allowedValues = GetAllowedValues(element, controlType);

                    // For a ChildElement the target type is its own elementType attribute, else
                    // the sequencer's; for example elementType="Image" under a "Text" sequencer
                    // gives "Image", and a blank attribute gives "Text".
                    kind.properties[propertyName] = new LayoutPropertySummary
                    {
                        controlType = controlType,
                        propertyType = propertyType,
                        textFormat = GetTextFormat(element),
                        supportsAssetDimensions = GetSupportsAssetDimensions(element),
                        // ChildElement is serialized as targetId/targetType, while
                        // Text/Html/SoundFile/etc. are ordinary string properties.
                        // Keep this available so prompt generation can distinguish
                        // child references from every other stringProp.
                        targetElementType = string.Equals(controlType, "ChildElement", StringComparison.OrdinalIgnoreCase)
                            ? FirstNonEmpty(element.Attribute("elementType")?.Value?.Trim(), sequencerElementType)
                            : null,
                        description = ((description ?? string.Empty) + DescribeDeclaredDefault(element)).Trim(),
                        declaredDefault = GetDeclaredDefault(element),
                        required = required,
                        allowedValues = allowedValues
                    };
                }
            }

            // Children are visited whether or not this element was recorded.
            ExtractChildKindPropertiesRecursive(element, kind, sequencerElementType);
        }
    }


    /// <summary>
    /// Whitespace counts as empty; the fallback is returned as is, even when it is null.
    /// </summary>
    private static string FirstNonEmpty(string preferred, string fallback)
    {
        return string.IsNullOrWhiteSpace(preferred) ? fallback : preferred;
    }

    /// <summary>
    /// Returns a List's ListItem texts or a Selector's SelectorItem propertyNames, trimmed with
    /// blanks dropped; every other control, or a null element, gets an empty list, never null. Only
    /// direct children are read, and their element names must match exactly in case.
    /// </summary>
    private static List<string> GetAllowedValues(XElement element, string controlType)
    {
        if (element == null)
            return new List<string>();

        // If <List>
        if (string.Equals(controlType, "List", StringComparison.OrdinalIgnoreCase))
        {
            return element.Elements("ListItem")
                .Select(item => (item.Value ?? string.Empty).Trim())
                .Where(value => !string.IsNullOrWhiteSpace(value))
                .ToList();
        }

        // If <Selector>
        if (string.Equals(controlType, "Selector", StringComparison.OrdinalIgnoreCase))
        {
            return element.Elements("SelectorItem")
                .Select(item => item.Attribute("propertyName")?.Value?.Trim())
                .Where(value => !string.IsNullOrWhiteSpace(value))
                .ToList();
        }

        // Fallback
        return new List<string>();
    }

    /// <summary>
    /// Returns null for anything but a TextField; for example richText="yes" or "false" gives
    /// "plainText", as does a TextField with no richText attribute.
    /// </summary>
    private static string GetTextFormat(XElement element)
    {
        // Text authoring support is deliberately narrow: Plain Text and HTML are the
        // only values reported. The persisted attribute is "richText"; when present
        // and empty or "true" it means HTML.
        if (element == null || !string.Equals(element.Name.LocalName, "TextField", StringComparison.OrdinalIgnoreCase))
            return null;

        var richText = element.Attribute("richText");
        if (richText == null)
            return "plainText";

        var value = (richText.Value ?? string.Empty).Trim();
        if (!string.IsNullOrEmpty(value) &&
            !string.Equals(value, "true", StringComparison.OrdinalIgnoreCase))
        {
            return "plainText";
        }

        return "html";
    }

    /// <summary>
    /// Returns true only for a Graphic whose showDimensions is "true"; an absent or "false" value
    /// gives null, so false is never returned.
    /// </summary>
    private static bool? GetSupportsAssetDimensions(XElement element)
    {
        // Only Graphic supports app-owned asset dimensions. Video purposely
        // receives nil so no caller accidentally treats video height/width as
        // image placement dimensions.
        if (element == null ||
            !string.Equals(element.Name.LocalName, "Graphic", StringComparison.OrdinalIgnoreCase))
        {
            return null;
        }

        var showDimensions = element.Attribute("showDimensions")?.Value?.Trim();
        return string.Equals(showDimensions, "true", StringComparison.OrdinalIgnoreCase)
            ? true
            : (bool?)null;
    }

    // For a storyboard-level canvas, the canvas background is a property of the
    // storyboard rather than something declared among its controls -- the canvas
    // editor exposes it directly. Add it as an optional storyboard property when the
    // storyboard is canvas-based (hasCanvas=true) so a generation prompt can set
    // it.
    private static void AddCanvasBackgroundProperty(LayoutSummary summary)
    {
        // useCanvas holds only "true" or "false" after NormalizeBooleanAttribute, so any other
        // hasCanvas value skips this.
        if (!string.Equals(summary.useCanvas, "true", StringComparison.OrdinalIgnoreCase))
            return;

        // A Background property already taken from the XML is kept as declared.
        if (summary.properties.ContainsKey("Background"))
            return;

        // Matches the assetProp type that GetPropertyType gives Graphic controls, with no text
        // format, dimensions or default.
        summary.properties["Background"] = new LayoutPropertySummary
        {
            controlType = "Graphic",
            propertyType = "assetProp",
            description = "The canvas background picture (set in the Canvas Editor). Canvas elements are drawn as a layer over it, so use it when the canvas needs a picture behind its elements, such as equipment, a screen or a scene. Give it a unique descriptive .png filename and a generation-ready description; call get_canvas_background to see it, or to generate it, before placing elements that must line up with it.",
            required = false
        };
    }

    /// <summary>
    /// The text starts with a space so it can be appended to a description; it is empty when there
    /// is no default.
    /// </summary>
    public static string DescribeDeclaredDefault(XElement control)
    {
        var defaultValue = GetDeclaredDefault(control);
        return string.IsNullOrEmpty(defaultValue)
            ? string.Empty
            : $" Default: {defaultValue}. Leave it out unless the request asks for a different value.";
    }

    /// <summary>
    /// The switch compares local names case-sensitively, so only the exact spellings below yield a
    /// default; any other control, or a null element, gets null.
    /// </summary>
    public static string GetDeclaredDefault(XElement control)
    {
        if (control == null)
            return null;

        string defaultValue = null;
        switch (control.Name.LocalName)
        {
            case "Checkbox":
                // A checkbox names a default only when it declares isChecked.
                var isChecked = (string)control.Attribute("isChecked");
                // Any isChecked value other than "true" in any case becomes "false"; for example
                // isChecked="yes" gives "false".
                if (isChecked != null)
                    defaultValue = isChecked.Trim()
                        .Equals("true", StringComparison.OrdinalIgnoreCase) ? "true" : "false";
                break;
            case "Number":
            case "Color":
                defaultValue = (string)control.Attribute("default");
                // A whitespace-only default trims to empty and becomes null at the end.
                defaultValue = defaultValue == null ? null : defaultValue.Trim();
                break;
            case "List":
            case "RadioGroup":
                // The option children each carry isDefault.
                // Join every default so a multi-select list is covered.
                var defaults = control.Elements()
                    .Where(item => string.Equals(((string)item.Attribute("isDefault"))?.Trim(), "true", StringComparison.OrdinalIgnoreCase))
                    .Select(item => item.Value.Trim())
                    .ToList();
                if (defaults.Count > 0)
                    defaultValue = string.Join(";", defaults);
                break;
        }

        // Empty strings become null, so callers check only for null.
        return string.IsNullOrEmpty(defaultValue)
            ? null
            : defaultValue;
    }

    /// <summary>
    /// Only "true" in any case, after trimming, gives "true"; null, "1" and "yes" all give "false".
    /// </summary>
    private static string NormalizeBooleanAttribute(string value)
    {
        return string.Equals((value ?? string.Empty).Trim(), "true", StringComparison.OrdinalIgnoreCase)
            ? "true"
            : "false";
    }

    /// <summary>
    /// Maps a control name, trimmed and in any case, to the property kind used in the summary; null
    /// or unknown names give "ignore", which both property walks use to leave the control out.
    /// Number maps to the single string "intProp or floatProp".
    /// </summary>
    private static string GetPropertyType(string controlType)
    {
        switch ((controlType ?? "").Trim().ToLowerInvariant())
        {
            case "textfield":          return "stringProp";
            case "checkbox":           return "boolProp";
            case "number":             return "intProp or floatProp";
            case "graphic":            return "assetProp";
            case "audio":            return "assetProp";
            case "video":            return "assetProp";
            case "asset":            return "assetProp";
            case "color":              return "colorProp";
            case "mediapackage":       return "packageProp";
            case "radiogroup":         return "stringProp";
            case "list":               return "stringProp";
            case "scriptfield":        return "stringProp";
            case "storyboardlocation": return "locationProp";
            case "storyboardrange":    return "locationProp";
            case "childelement":       return "ceProp";      // reference to child element via targetId/targetType
            case "size": return "rectProp";
            case "offset": return "rectProp";
            case "position": return "rectProp";
            case "rectangle": return "rectProp";
            case "selector": return "stringProp";
            default:                   return "ignore";
        }
    }

}
