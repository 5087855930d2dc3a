/*
 * Keeps a most-recent-first list of up to ten absolute file paths, stored as a JSON string array.
 * It is read and written through load and save delegates, which default to the application
 * settings. The constructor reads and cleans the stored list, and Record and Clear each write the
 * list back at once. Paths are compared ignoring case, and load or save errors are only traced as
 * warnings.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using Newtonsoft.Json;

namespace ImpressionScribe.Dialogs
{
    public sealed class GlossaryRecentFiles
    {
        private readonly List<string> paths = new List<string>();
        private readonly Action<string> save;
        public IReadOnlyList<string> Paths => paths.AsReadOnly();
        public GlossaryRecentFiles(Func<string> load = null, Action<string> save = null)
        {
            this.save = save ?? (value => { Properties.Settings.Default.GlossaryRecentFiles = value; Properties.Settings.Default.Save(); });
            try
            {
                // A null stored value becomes an empty string, which deserializes to null and so
                // to an empty list. Invalid JSON throws and keeps only the entries read before the
                // failure.
                foreach (var item in JsonConvert.DeserializeObject<List<string>>((load ?? (() => Properties.Settings.Default.GlossaryRecentFiles))() ?? "") ?? new List<string>())
                {
                    var full = Normalize(item);
                    // Blank, relative or malformed entries are dropped, and a duplicate keeps only
                    // its first, most recent position.
                    if (full != null && !paths.Contains(full, StringComparer.OrdinalIgnoreCase)) paths.Add(full);
                    if (paths.Count == 10) break;
                }
            }
            catch (Exception ex) { Trace.TraceWarning("[Glossary recent files] " + ex.Message); }
        }
        public void Record(string path)
        {
            var full = Normalize(path); if (full == null) return;
            paths.RemoveAll(p => string.Equals(p, full, StringComparison.OrdinalIgnoreCase));
            // Example: recording a path already at index 3 of ten removes it and reinserts it at
            // 0, leaving ten entries. A new path makes eleven, and the oldest is cut.
            paths.Insert(0, full); if (paths.Count > 10) paths.RemoveRange(10, paths.Count - 10); Persist();
        }
        public void Clear() { paths.Clear(); Persist(); }
        private void Persist() { try { save(JsonConvert.SerializeObject(paths)); } catch (Exception ex) { Trace.TraceWarning("[Glossary recent files] " + ex.Message); } }
        private static string Normalize(string path)
        {
            // Relative paths are refused, so GetFullPath never resolves a path against the current
            // directory.
            if (string.IsNullOrWhiteSpace(path) || !Path.IsPathRooted(path)) return null;
            try { return Path.GetFullPath(path); } catch (Exception ex) when (ex is ArgumentException || ex is NotSupportedException || ex is PathTooLongException) { return null; }
        }
    }
}
