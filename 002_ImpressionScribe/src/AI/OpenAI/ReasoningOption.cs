using System;
using System.Collections.Generic;
using OpenAI.Responses;

namespace ImpressionScribe.AI.OpenAI
{
    /// <summary>
    /// One choice in the reasoning drop-down — immutable, and constructed once per option.
    /// </summary>
    public sealed class ReasoningOption
    {
        public string Key { get; private set; }

        public string DisplayName { get; private set; }

        public ResponseReasoningEffortLevel? Effort { get; private set; }

        public bool IsOff { get { return !Effort.HasValue; } }

        public ReasoningOption(string key, string displayName, ResponseReasoningEffortLevel? effort)
        {
            // Blank or whitespace-only values are rejected as well as null.
            if (string.IsNullOrWhiteSpace(key))
                throw new ArgumentNullException("key");
            if (string.IsNullOrWhiteSpace(displayName))
                throw new ArgumentNullException("displayName");

            Key = key;
            DisplayName = displayName;
            Effort = effort;
        }

        public override string ToString()
        {
            return DisplayName;
        }
    }

    /// <summary>
    /// The built-in reasoning options, and the logic for resolving one.
    /// </summary>
    public static class AiReasoningOptions
    {
        /// <summary>
        /// The stored key is "Light" while the effort is Low. FromKey matches keys, not effort
        /// names.
        /// </summary>
        public static readonly ReasoningOption Low = new ReasoningOption("Light", "Light reasoning",
            ResponseReasoningEffortLevel.Low);

        public static readonly ReasoningOption Medium = new ReasoningOption("Medium", "Medium reasoning",
            ResponseReasoningEffortLevel.Medium);

        public static readonly ReasoningOption High = new ReasoningOption("High", "High reasoning",
            ResponseReasoningEffortLevel.High);

        private static readonly IReadOnlyList<ReasoningOption> _all =
            new ReasoningOption[] { Low, Medium, High };

        public static IReadOnlyList<ReasoningOption> All { get { return _all; } }

        public static ReasoningOption Default { get { return Low; } }

        /// <summary>
        /// Resolve a stored or bound value to an option, falling back to the default rather than letting a bad
        /// or missing value through to the API.
        /// </summary>
        public static ReasoningOption FromKey(string key)
        {
            // Empty and unknown keys both resolve to Default. Matching ignores case, so "high"
            // finds High.
            if (string.IsNullOrWhiteSpace(key))
                return Default;
            foreach (ReasoningOption option in _all)
            {
                if (string.Equals(option.Key, key, StringComparison.OrdinalIgnoreCase))
                    return option;
            }
            return Default;
        }

        /// <summary>
        /// Attach the option's effort to the request when the model supports reasoning; a missing option or
        /// one without an effort falls back to Low.
        /// </summary>
        public static void ApplyReasoning(ReasoningOption option, string modelName,
                                          ResponseCreationOptions options)
        {
            if (options == null)
                throw new ArgumentNullException("options");
            // A null option is treated as the default.
            if (option == null)
                option = Default;
            // An option without an effort still sends Low. Models failing the name check get no
            // reasoning options at all.
            ReasoningHandler.MaybeAttachReasoning(modelName, options,
                option.IsOff || !option.Effort.HasValue
                    ? ResponseReasoningEffortLevel.Low
                    : option.Effort.Value);
        }
    }
}
