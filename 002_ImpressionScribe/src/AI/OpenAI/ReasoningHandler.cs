using System;
using OpenAI.Responses;

namespace ImpressionScribe.AI.OpenAI
{
    public class ReasoningHandler
    {
        /// <summary>
        /// Heuristically determines whether a model likely supports reasoning controls.
        /// Accepts gpt-5* and o* (o3, o4-mini, etc.). Case-insensitive.
        /// </summary>
        public static bool ModelLikelySupportsReasoning(string model)
        {
            if (string.IsNullOrWhiteSpace(model)) return false;
            // This is a prefix test only. Any name starting with "o" passes.
            var m = model.ToLowerInvariant();
            // Simple prefixes cover dated variants (e.g., gpt-5-2025-08-07, o4-mini)
            return m.StartsWith("gpt-5") || m.StartsWith("o");
        }

        /// <summary>
        /// Attaches reasoning options if supported.
        /// </summary>
        public static void MaybeAttachReasoning(string model, ResponseCreationOptions opts, ResponseReasoningEffortLevel level)
        {
            // Unsupported models leave any reasoning options already on the request untouched.
            if (ModelLikelySupportsReasoning(model))
            {
                opts.ReasoningOptions = new ResponseReasoningOptions
                {
                    ReasoningEffortLevel = level
                };
            }
        }

        /// <summary>
        /// Detects errors that indicate the model/tool does not support reasoning, so callers can fall back.
        /// </summary>
        public static bool LooksLikeReasoningUnsupported(Exception ex)
        {
            if (ex == null) return false;
            // ToString includes the inner exceptions, so wording from a wrapped API error is
            // matched too.
            var msg = ex.ToString().ToLowerInvariant();
            return msg.Contains("reasoning") &&
                   (msg.Contains("invalid") || msg.Contains("unknown") || msg.Contains("not supported"));
        }

        /// <summary>
        /// Parses a string to a ResponseReasoningEffortLevel, falling back to the provided value (or Medium
        /// when none is given) when parsing fails.
        /// </summary>
        public static ResponseReasoningEffortLevel ParseEffort(string s, ResponseReasoningEffortLevel fallback)
        {
            // A default fallback is replaced by Medium, so the default value can never be returned
            // as the fallback.
            if (fallback == default) fallback = ResponseReasoningEffortLevel.Medium;
            if (!string.IsNullOrWhiteSpace(s) && Enum.TryParse<ResponseReasoningEffortLevel>(s.Trim(), true, out var parsed))
                return parsed;
            return fallback;
        }
    }
}
