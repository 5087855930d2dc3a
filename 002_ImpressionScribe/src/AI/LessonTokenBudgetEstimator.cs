/*
 * Estimates an output-token ceiling for a lesson run. It sums a fixed character budget per
 * storyboard category plus one lesson overhead, adds a 10% margin, converts at four characters per
 * token, scales for reasoning effort and clamps to 8000–50000. Only each storyboard's category is
 * read.
 */
using Impression.Persistence;
using ImpressionScribe.AI.OpenAI;
using OpenAI.Responses;
using System;
using System.Collections.Generic;

namespace ImpressionScribe.AI
{
    public static class LessonTokenBudgetEstimator
    {
        // Fixed char-budget per storyboard category.
        private static readonly Dictionary<StoryboardCategories, int> CategoryCharBudgets =
            new()
            {
                [StoryboardCategories.TableOfContents] = 100,
                [StoryboardCategories.Overview] = 12000,
                [StoryboardCategories.Orient] = 9000,
                [StoryboardCategories.Questions] = 1000,
                [StoryboardCategories.KeyPoints] = 5000,
                [StoryboardCategories.Closing] = 12000,
                [StoryboardCategories.Summary] = 5000,
                [StoryboardCategories.SubSummary] = 500,
                [StoryboardCategories.Custom] = 5000,
            };

        // Constant overhead added once per lesson run.
        private const int LessonOverheadChars = 8000;

        /// <summary>
        /// Applied once to the character total, before conversion to tokens.
        /// </summary>
        private const double SafetyMargin = 1.10;

        // Approximate English prose tokenization ratio.
        private const double CharsPerToken = 4.0;

        /// <summary>
        /// Small lessons are raised to the floor and large ones cut at the ceiling, so the result
        /// always lies in this range.
        /// </summary>
        private const int MinTokenCap = 8000;
        private const int MaxTokenCap = 50000;

        /// <summary>
        /// Predicts a max_output_tokens ceiling for the entire multi-storyboard lesson run
        /// from fixed per-category character budgets, scaled for the reasoning effort and
        /// clamped to fixed bounds.
        /// </summary>
        public static int EstimateMaxOutputTokens(
            IEnumerable<Storyboard> storyboards,
            ReasoningOption reasoningOption)
        {
            if (storyboards == null) throw new ArgumentNullException(nameof(storyboards));

            // Example: Overview plus two KeyPoints is 12000 + 5000 + 5000 + 8000 overhead = 30000
            // chars, 33000 after the margin and 8250 tokens, or 9075 at Medium effort. A single
            // Questions storyboard gives 9000, 9900 and 2475, which is raised to 8000.
            int totalChars = 0;
            foreach (var storyboard in storyboards)
            {
                // A category missing from the table falls back to the Custom budget; an empty
                // sequence leaves only the overhead and ends at the 8000 floor.
                if (!CategoryCharBudgets.TryGetValue(storyboard.Category, out int categoryChars))
                    categoryChars = CategoryCharBudgets[StoryboardCategories.Custom];
                totalChars += categoryChars;
            }

            totalChars += LessonOverheadChars;

            int safeCeiling = (int)Math.Ceiling(totalChars * SafetyMargin);

            // Reasoning tokens count against max_output_tokens, so higher effort gets more room.
            double tokensNeeded = safeCeiling / CharsPerToken;
            double reasoningMultiplier = 1.0;
            // A null or off option, or an effort other than Low, Medium or High, leaves the
            // multiplier at 1.0.
            if (reasoningOption != null && !reasoningOption.IsOff && reasoningOption.Effort.HasValue)
            {
                ResponseReasoningEffortLevel effort = reasoningOption.Effort.Value;
                if (effort == ResponseReasoningEffortLevel.Low) reasoningMultiplier = 1.05;
                else if (effort == ResponseReasoningEffortLevel.Medium) reasoningMultiplier = 1.10;
                else if (effort == ResponseReasoningEffortLevel.High) reasoningMultiplier = 1.20;
            }
            int predicted = (int)Math.Ceiling(tokensNeeded * reasoningMultiplier);

            if (predicted < MinTokenCap) predicted = MinTokenCap;
            if (predicted > MaxTokenCap) predicted = MaxTokenCap;

            return predicted;
        }
    }
}
