/*
 * Records, per storyboard type, which layout fields to leave out of fact and grammar checks, and
 * keeps a catalog of field control types and descriptions. Skip rules come from layout XML through
 * AddSkipsFromLayoutXml and are stored as pipe-joined keys in two case-insensitive sets. Skip
 * lookups check the type-specific key first and then the shared "*" key. Field metadata lives in
 * separate tables for storyboard-level and child fields, plus a common table that Find uses as a
 * fallback.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;

namespace ImpressionScribe.AI.OpenAI
{
    public sealed class FactCheckFieldCatalog
    {
        /// <summary>
        /// Keyed by storyboard type, then by property name, and both levels ignore case;
        /// _childFields below has the same shape.
        /// </summary>
        private readonly Dictionary<string, Dictionary<string, FieldInfo>> _storyboardFields =
            new Dictionary<string, Dictionary<string, FieldInfo>>(StringComparer.OrdinalIgnoreCase);

        private readonly Dictionary<string, Dictionary<string, FieldInfo>> _childFields =
            new Dictionary<string, Dictionary<string, FieldInfo>>(StringComparer.OrdinalIgnoreCase);

        /// <summary>
        /// Fallback entries for any type, shared by storyboard and child lookups; the first
        /// registration for a name wins.
        /// </summary>
        private readonly Dictionary<string, FieldInfo> _commonFields =
            new Dictionary<string, FieldInfo>(StringComparer.OrdinalIgnoreCase);

        private readonly HashSet<string> _skipped = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
        private readonly HashSet<string> _grammarSkipped = new HashSet<string>(StringComparer.OrdinalIgnoreCase);

        /// <summary>
        /// Type key used for skips registered with a null sbType, so those skips apply to every
        /// type.
        /// </summary>
        private const string CommonLayoutKey = "*";

        /// <summary>
        /// Blank or malformed XML adds no skips and raises no error. Each element that has a
        /// propertyName attribute and a meta child named factCheck or grammarCheck, whose trimmed
        /// text is "skip", adds a key to the matching set.
        /// </summary>
        public void AddSkipsFromLayoutXml(string sbType, string layoutXml)
        {
            if (string.IsNullOrWhiteSpace(layoutXml)) return;

            XElement root;
            try { root = XElement.Parse(layoutXml); }
            catch (Exception) { return; }

            foreach (var control in root.DescendantsAndSelf())
            {
                string propertyName = (string)control.Attribute("propertyName");
                if (string.IsNullOrWhiteSpace(propertyName)) continue;

                bool factSkip = HasSkipMeta(control, "factCheck");
                bool grammarSkip = HasSkipMeta(control, "grammarCheck");
                if (!factSkip && !grammarSkip) continue;

                // A control nested anywhere under an element whose name ends in SequencerItem
                // counts as a child field, so its key uses "child" instead of "storyboard".
                bool isChild = control.Ancestors().Any(a =>
                    a.Name.LocalName.EndsWith("SequencerItem", StringComparison.OrdinalIgnoreCase));

                if (factSkip) _skipped.Add(SkipKey(sbType ?? CommonLayoutKey, isChild, propertyName));
                if (grammarSkip) _grammarSkipped.Add(SkipKey(sbType ?? CommonLayoutKey, isChild, propertyName));
            }
        }

        /// <summary>
        /// Example: AddSkipsFromLayoutXml(null, ...) that marks Title stores "*|storyboard|Title".
        /// IsSkipped("Quiz", "Title", false) misses "Quiz|storyboard|Title" and then finds the
        /// common key. A null sbType is looked up as an empty type string.
        /// </summary>
        public bool IsSkipped(string sbType, string propertyName, bool isChild)
        {
            return _skipped.Contains(SkipKey(sbType ?? string.Empty, isChild, propertyName)) ||
                   _skipped.Contains(SkipKey(CommonLayoutKey, isChild, propertyName));
        }

        /// <summary>
        /// Same two-step lookup as IsSkipped, run against the grammar-check set.
        /// </summary>
        public bool IsGrammarSkipped(string sbType, string propertyName, bool isChild)
        {
            return _grammarSkipped.Contains(SkipKey(sbType ?? string.Empty, isChild, propertyName)) ||
                   _grammarSkipped.Contains(SkipKey(CommonLayoutKey, isChild, propertyName));
        }

        private static bool HasSkipMeta(XElement control, string metaName)
        {
            return control.Elements("meta").Any(m =>
                string.Equals((string)m.Attribute("name"), metaName, StringComparison.OrdinalIgnoreCase) &&
                string.Equals((m.Value ?? string.Empty).Trim(), "skip", StringComparison.OrdinalIgnoreCase));
        }

        /// <summary>
        /// Builds "type|child|name" or "type|storyboard|name"; a null name becomes empty.
        /// </summary>
        private static string SkipKey(string sbType, bool isChild, string propertyName)
        {
            return sbType + "|" + (isChild ? "child" : "storyboard") + "|" + (propertyName ?? string.Empty);
        }

        public void AddStoryboardField(string sbType, string propertyName, string controlType, string description)
        {
            Add(_storyboardFields, sbType, propertyName, controlType, description);
        }

        public void AddChildField(string sbType, string propertyName, string controlType, string description)
        {
            Add(_childFields, sbType, propertyName, controlType, description);
        }

        public void AddCommonField(string propertyName, string controlType, string description)
        {
            if (string.IsNullOrWhiteSpace(propertyName) || _commonFields.ContainsKey(propertyName)) return;
            _commonFields[propertyName] = new FieldInfo { ControlType = controlType ?? string.Empty, Description = description ?? string.Empty };
        }

        /// <summary>
        /// Looks in the child or storyboard table for the type, then falls back to the common
        /// fields, which are not split by child status. A null or empty sbType goes straight to the
        /// fallback. A null name looks up the empty string, which neither Add nor AddCommonField
        /// ever stores, so the result is null.
        /// </summary>
        public FieldInfo? Find(string sbType, string propertyName, bool isChild)
        {
            var table = isChild ? _childFields : _storyboardFields;
            if (!string.IsNullOrEmpty(sbType) &&
                table.TryGetValue(sbType, out var byType) &&
                byType.TryGetValue(propertyName ?? string.Empty, out var info))
            {
                return info;
            }

            return _commonFields.TryGetValue(propertyName ?? string.Empty, out info) ? info : null;
        }

        private static void Add(
            Dictionary<string, Dictionary<string, FieldInfo>> table,
            string sbType,
            string propertyName,
            string controlType,
            string description)
        {
            // A blank type or name is dropped without error.
            if (string.IsNullOrWhiteSpace(sbType) || string.IsNullOrWhiteSpace(propertyName)) return;
            if (!table.TryGetValue(sbType, out var byType))
            {
                table[sbType] = byType = new Dictionary<string, FieldInfo>(StringComparer.OrdinalIgnoreCase);
            }

            // A field already recorded as TextField is never replaced, while any other existing
            // entry is overwritten by a later call. Example: registering Body as Image and then as
            // TextField gives TextField, and a further Image registration leaves it as TextField.
            if (byType.TryGetValue(propertyName, out var existing) && existing.IsText) return;
            byType[propertyName] = new FieldInfo
            {
                ControlType = controlType ?? string.Empty,
                Description = description ?? string.Empty,
            };
        }

        public sealed class FieldInfo
        {
            public string? ControlType { get; set; }
            public string? Description { get; set; }
            /// <summary>
            /// Only the TextField control type, in any letter case, counts as text; this decides
            /// whether Add keeps an existing entry.
            /// </summary>
            public bool IsText => string.Equals(ControlType, "TextField", StringComparison.OrdinalIgnoreCase);
        }
    }
}
