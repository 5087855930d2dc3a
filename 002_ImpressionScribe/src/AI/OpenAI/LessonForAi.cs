using System.Collections.Generic;
using Impression.Persistence;

namespace ImpressionScribe.AI.OpenAI
{
    /// <summary>
    /// Prepares a lesson for an AI request: storyboards that no LessonMap
    /// references are left out of what the model sees.
    /// </summary>
    internal static class LessonForAi
    {
        /// <summary>
        /// Ids of the lesson's storyboards that no LessonMap references. When the
        /// maps reference no storyboard at all, every storyboard is returned.
        /// Empty when the lesson is null or has no storyboards.
        /// </summary>
        public static HashSet<string> UnmappedStoryboardIds(Lesson lesson)
            => FindUnmapped(lesson, emptyMapsMeanNone: false);

        /// <summary>
        /// Ids of the lesson's storyboards that no LessonMap references, treating a
        /// lesson whose maps reference nothing as having no orphans.
        /// </summary>
        public static HashSet<string> OrphanedStoryboardIds(Lesson lesson)
            => FindUnmapped(lesson, emptyMapsMeanNone: true);

        /// <summary>
        /// Shared by both public queries; the flag decides only what happens when no map references
        /// any storyboard.
        /// </summary>
        private static HashSet<string> FindUnmapped(Lesson lesson, bool emptyMapsMeanNone)
        {
            // Ids are compared ignoring case, so "SB1" in a map matches "sb1" in the storyboards.
            var unmapped = new HashSet<string>(System.StringComparer.OrdinalIgnoreCase);
            var all = lesson?.Storyboards?.ToSBIDArray((LessonMap)null, true);
            if (all is null || all.Length == 0) return unmapped;

            var mapped = new HashSet<string>(System.StringComparer.OrdinalIgnoreCase);
            if (lesson.Maps != null)
            {
                foreach (var item in lesson.Maps)
                {
                    // The referenced ids come from ItemMap.ToArray(), hence the cast.
                    if (((ItemMap)item)?.ToArray() is { } references)
                        mapped.UnionWith(System.Linq.Enumerable.Where(references,
                            id => !string.IsNullOrEmpty(id)));
                }
            }

            // Without this early return, a lesson with maps that reference nothing would report
            // every storyboard as orphaned.
            if (mapped.Count == 0 && emptyMapsMeanNone) return unmapped; // nothing is referenced by any map

            // Null or empty ids are never reported, whatever the maps contain.
            unmapped.UnionWith(System.Linq.Enumerable.Where(all,
                id => !string.IsNullOrEmpty(id) && !mapped.Contains(id)));
            return unmapped;
        }

        /// <summary>A copy of the lesson with its orphaned storyboards removed.</summary>
        public static Lesson WithoutOrphans(Lesson lesson)
        {
            var orphans = OrphanedStoryboardIds(lesson);
            // Returns the same instance, not a copy; callers must not assume they may change the
            // result freely.
            if (orphans.Count == 0) return lesson;   // nothing orphaned: serialize the real thing
            // Removal happens on the clone so the lesson being edited keeps its storyboards.
            var clean = lesson.Clone();
            foreach (var id in orphans) clean.Storyboards.Remove(id);
            return clean;
        }

        /// <summary>
        /// The lesson as JSON for a request, with orphaned storyboards removed.
        /// Empty when the lesson is null.
        /// </summary>
        public static string ToJson(Lesson lesson)
        {
            // A null lesson has no orphans, so WithoutOrphans returns it unchanged and the
            // fallback below yields an empty string.
            var clean = WithoutOrphans(lesson);
            return clean?.ToJsonString(true, false, Newtonsoft.Json.Formatting.None) ?? string.Empty;
        }
    }
}
