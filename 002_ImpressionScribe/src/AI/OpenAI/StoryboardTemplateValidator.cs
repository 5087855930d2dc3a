/*
 * Checks generated template HTML and returns a list of readable problems, which is empty when none
 * are found. Validate parses the markup with HtmlAgilityPack and records parse errors. It then
 * checks for a script, a style, a non-empty viewer div, a storyboard-definition element and a
 * title, and scans the script for blocked substrings. The definition element goes to
 * ValidateLayoutControls, which uses the static name tables to check sequencer children,
 * elementType agreement, description meta children and SectionTitle captions. The checks
 * accumulate errors in order, and only blank input stops early.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace ImpressionScribe.AI.OpenAI
{
    public static class StoryboardTemplateValidator
    {
        /// <summary>
        /// Maps each sequencer tag to the one child tag allowed as its item definition, ignoring
        /// case; a tag listed here is what makes a node a sequencer.
        /// </summary>
        private static readonly Dictionary<string, string> SequencerItemNames = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase)
        {
            { "Sequencer", "SequencerItem" },
            { "AudioSequencer", "AudioSequencerItem" },
            { "VideoSequencer", "VideoSequencerItem" },
            { "TimeSequencer", "TimeSequencerItem" }
        };

        /// <summary>
        /// Tags whose nodes need a description meta child whenever they have a propertyName; lookup
        /// ignores case.
        /// </summary>
        private static readonly HashSet<string> AuthorEditableControlNames = new HashSet<string>(StringComparer.OrdinalIgnoreCase)
        {
            "Asset",
            "Audio",
            "Checkbox",
            "CheckBox",
            "Graphic",
            "List",
            "Number",
            "StoryboardLocation",
            "StoryboardRange",
            "TextField",
            "Video"
        };

        /// <summary>
        /// Plain substrings matched case-insensitively anywhere in the script text, including
        /// comments and string literals; each match adds one error.
        /// </summary>
        private static readonly string[] BannedScriptPatterns =
        {
            "eval(",
            "new Function",
            "XMLHttpRequest",
            "fetch(",
            "localStorage",
            "sessionStorage",
            "document.cookie",
            "window.open("
        };

        public static List<string> Validate(string templateHtml)
        {
            List<string> errors = new List<string>();

            // Null, empty or whitespace input returns one error without parsing.
            if (string.IsNullOrWhiteSpace(templateHtml))
            {
                errors.Add("No template content was generated.");
                return errors;
            }

            // Called before LoadHtml, so whatever configuration it applies is in place for this
            // parse.
            TemplateParser.ConfigureHtmlAgilityPackForTemplates();

            HtmlAgilityPack.HtmlDocument doc = new HtmlAgilityPack.HtmlDocument
            {
                OptionWriteEmptyNodes = true,
                OptionOutputOriginalCase = true
            };
            doc.LoadHtml(templateHtml);

            // Parse errors are worded as warnings but go into the same list, so any parse error
            // alone makes the result non-empty.
            foreach (HtmlAgilityPack.HtmlParseError parseError in doc.ParseErrors ?? System.Linq.Enumerable.Empty<HtmlAgilityPack.HtmlParseError>())
            {
                errors.Add("HTML parse warning on line " + parseError.Line + ": " + parseError.Reason);
            }

            if (doc.DocumentNode.SelectSingleNode("//script") == null)
            {
                errors.Add("The template is missing a script element.");
            }

            if (doc.DocumentNode.SelectSingleNode("//style") == null)
            {
                errors.Add("The template is missing a style element.");
            }

            // The div must have id exactly "viewer", since the XPath value match is
            // case-sensitive; whitespace-only content counts as empty.
            HtmlAgilityPack.HtmlNode viewerNode = doc.DocumentNode.SelectSingleNode("//div[@id='viewer']");
            if (viewerNode == null)
            {
                errors.Add("The template is missing the viewer div.");
            }
            else if (string.IsNullOrWhiteSpace(viewerNode.InnerHtml))
            {
                errors.Add("The viewer div is empty. Add starter learner-facing HTML inside <div id=\"viewer\">.");
            }

            HtmlAgilityPack.HtmlNode layoutDefinitionNode = doc.DocumentNode.SelectSingleNode("//storyboard-definition");
            if (layoutDefinitionNode == null)
            {
                errors.Add("The template is missing storyboard-definition markup.");
            }
            else
            {
                errors.AddRange(ValidateLayoutControls(layoutDefinitionNode));
            }

            // The literal marker string from _getTitle is treated the same as a blank title.
            string title = TemplateParser._getTitle(doc);
            if (string.IsNullOrWhiteSpace(title) || title == "Title is missing or Empty")
            {
                errors.Add("The template-title meta tag is missing or empty.");
            }

            // Only the first script element's text is scanned; with no script, the empty string
            // matches nothing and only the missing-script error remains.
            string scriptText = doc.DocumentNode.SelectSingleNode("//script")?.InnerText ?? string.Empty;
            for (int i = 0; i < BannedScriptPatterns.Length; i++)
            {
                if (scriptText.IndexOf(BannedScriptPatterns[i], StringComparison.OrdinalIgnoreCase) >= 0)
                {
                    errors.Add("Generated script contains a blocked pattern: " + BannedScriptPatterns[i]);
                }
            }

            return errors;
        }

        /// <summary>
        /// Runs three passes over all descendants of the definition, so nested sequencers and
        /// controls at any depth are checked; errors come back in pass order.
        /// </summary>
        private static IEnumerable<string> ValidateLayoutControls(HtmlAgilityPack.HtmlNode layoutDefinitionNode)
        {
            List<string> errors = new List<string>();
            if (layoutDefinitionNode == null)
            {
                return errors;
            }

            // Each sequencer checks only its direct element children: text and comment nodes are
            // filtered out and meta children are ignored.
            foreach (HtmlAgilityPack.HtmlNode sequencerNode in layoutDefinitionNode.Descendants().Where(IsSequencerNode))
            {
                string expectedChildName = ExpectedSequencerItemName(sequencerNode.Name);
                if (string.IsNullOrWhiteSpace(expectedChildName))
                {
                    continue;
                }

                string sequencerElementType = sequencerNode.GetAttributeValue("elementType", string.Empty);
                string firstChildPropertyName = string.Empty;

                foreach (HtmlAgilityPack.HtmlNode child in sequencerNode.ChildNodes.Where(n => n.NodeType == HtmlAgilityPack.HtmlNodeType.Element))
                {
                    string childName = child.Name ?? string.Empty;
                    if (childName.Equals("meta", StringComparison.OrdinalIgnoreCase))
                    {
                        continue;
                    }

                    if (childName.Equals(expectedChildName, StringComparison.OrdinalIgnoreCase))
                    {
                        // Holds the propertyName of the first matching child that has a non-blank
                        // one; later children do not change it.
                        if (string.IsNullOrWhiteSpace(firstChildPropertyName))
                        {
                            firstChildPropertyName = child.GetAttributeValue("propertyName", string.Empty);
                        }

                        if (!HasDescriptionMeta(child))
                        {
                            string childPropertyName = child.GetAttributeValue("propertyName", string.Empty);
                            errors.Add("Layout item-definition <" + child.Name + " propertyName=\"" + childPropertyName + "\"> is missing <meta name=\"description\">...</meta>.");
                        }
                    }
                    else if (childName.Equals("Item", StringComparison.OrdinalIgnoreCase))
                    {
                        // An <Item> child gets its own message, and any other tag gets the generic
                        // wrong-child message.
                        errors.Add("Layout contains <Item> inside <" + sequencerNode.Name + ">. Use <" + expectedChildName + " propertyName=\"...\" description=\"...\"> instead; <Item> will be ignored by the editor.");
                    }
                    else
                    {
                        errors.Add("Layout contains <" + childName + "> directly inside <" + sequencerNode.Name + ">. This sequencer's child definitions must be <" + expectedChildName + "> elements.");
                    }
                }

                // Example: <AudioSequencer> holding <AudioSequencerItem propertyName="clip"> with
                // no elementType asks for elementType="clip". With elementType="Clip" nothing is
                // reported because case is ignored, while elementType="track" is reported as a
                // mismatch. If no child has a propertyName, neither rule applies.
                if (string.IsNullOrWhiteSpace(sequencerElementType) && !string.IsNullOrWhiteSpace(firstChildPropertyName))
                {
                    errors.Add("Layout contains <" + sequencerNode.Name + "> without elementType. Set elementType=\"" + firstChildPropertyName + "\" so new child elements match the " + expectedChildName + " propertyName.");
                }
                else if (!string.IsNullOrWhiteSpace(sequencerElementType) && !string.IsNullOrWhiteSpace(firstChildPropertyName) && !sequencerElementType.Equals(firstChildPropertyName, StringComparison.OrdinalIgnoreCase))
                {
                    errors.Add("Layout contains <" + sequencerNode.Name + " elementType=\"" + sequencerElementType + "\"> but its first " + expectedChildName + " uses propertyName=\"" + firstChildPropertyName + "\". These should match.");
                }
            }

            // Controls with a blank or missing propertyName are skipped, so only named controls
            // must carry a description.
            foreach (HtmlAgilityPack.HtmlNode node in layoutDefinitionNode.Descendants().Where(IsAuthorEditableControlNode))
            {
                string propertyName = node.GetAttributeValue("propertyName", string.Empty);
                if (string.IsNullOrWhiteSpace(propertyName))
                {
                    continue;
                }

                if (!HasDescriptionMeta(node))
                {
                    errors.Add("Layout control <" + node.Name + " propertyName=\"" + propertyName + "\"> is missing <meta name=\"description\">...</meta>.");
                }
            }

            // The label must be in the caption attribute; text inside the element does not count.
            foreach (HtmlAgilityPack.HtmlNode node in layoutDefinitionNode.Descendants().Where(n => string.Equals(n.Name, "SectionTitle", StringComparison.OrdinalIgnoreCase)))
            {
                string caption = node.GetAttributeValue("caption", string.Empty);
                if (string.IsNullOrWhiteSpace(caption))
                {
                    errors.Add("Layout control <SectionTitle> is missing its caption attribute. Use <SectionTitle caption=\"...\"></SectionTitle> instead of placing the label inside the element.");
                }
            }

            return errors;
        }

        /// <summary>
        /// A null node maps to an empty name and so returns false.
        /// </summary>
        private static bool IsSequencerNode(HtmlAgilityPack.HtmlNode node)
        {
            return !string.IsNullOrWhiteSpace(ExpectedSequencerItemName(node?.Name));
        }

        private static bool IsAuthorEditableControlNode(HtmlAgilityPack.HtmlNode node)
        {
            if (node == null)
            {
                return false;
            }

            return AuthorEditableControlNames.Contains(node.Name ?? string.Empty);
        }

        /// <summary>
        /// True when a direct child element is a meta tag with name="description" (case ignored)
        /// and non-whitespace inner text; deeper meta tags do not count.
        /// </summary>
        private static bool HasDescriptionMeta(HtmlAgilityPack.HtmlNode node)
        {
            return node.ChildNodes
                .Where(n => n.NodeType == HtmlAgilityPack.HtmlNodeType.Element)
                .Any(n => string.Equals(n.Name, "meta", StringComparison.OrdinalIgnoreCase)
                    && string.Equals(n.GetAttributeValue("name", string.Empty), "description", StringComparison.OrdinalIgnoreCase)
                    && !string.IsNullOrWhiteSpace(n.InnerText));
        }

        /// <summary>
        /// Returns the empty string, not null, for blank or unknown names, and callers read that as
        /// not a sequencer.
        /// </summary>
        private static string ExpectedSequencerItemName(string sequencerName)
        {
            if (string.IsNullOrWhiteSpace(sequencerName))
            {
                return string.Empty;
            }

            string expected;
            return SequencerItemNames.TryGetValue(sequencerName, out expected) ? expected : string.Empty;
        }
    }
}
