using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace ImpressionScribe.AI.OpenAI
{
    /// <summary>
    /// One prompt the user has saved. <see cref="Text"/> is the box
    /// contents in full; <see cref="Tab"/> is the title of the tab it was saved from.
    /// Property names are the ones the file keeps.
    /// </summary>
    internal sealed class SavedPrompt
    {
        /// <summary>A guid, unique within the file.</summary>
        public string Id { get; set; } = Guid.NewGuid().ToString("N");
        /// <summary>The name the user gave the prompt, as typed (case kept, whitespace trimmed).</summary>
        public string Name { get; set; } = string.Empty;
        /// <summary>The prompt text, in full; never truncated.</summary>
        public string Text { get; set; } = string.Empty;
        /// <summary>Title of the tab the prompt was saved from.</summary>
        public string Tab { get; set; } = string.Empty;
        /// <summary>
        /// Local time, not UTC. These defaults apply only when the file entry has no value of its
        /// own.
        /// </summary>
        public DateTime Created { get; set; } = DateTime.Now;
        public DateTime Modified { get; set; } = DateTime.Now;
    }

    /// <summary>
    /// The on-disk store for My Prompts: one JSON file under LocalApplicationData,
    /// read fresh for every operation. Writes go through a temp file plus
    /// <see cref="File.Replace(string,string,string)"/>, so the prompts file is
    /// replaced whole or not at all.
    /// </summary>
    internal static class MyPrompts
    {
        /// <summary>Where the file lives; the containing folders are created when it is written.</summary>
        public static string FilePath => Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
            "Sybemex", "Impression", "Prompts", "MyPrompts.json");

        /// <summary>Raised on a successful <see cref="Save"/>/<see cref="Rename"/>/<see cref="Delete"/> write. Not raised for reads.</summary>
        public static event EventHandler Changed;

        /// <summary>
        /// Reads the file from disk, skipping entries without text. A missing file comes back as an empty list; malformed or unreadable JSON also comes back empty, writes a warning to the log and moves the file aside (next to the original, timestamped).
        /// </summary>
        public static List<SavedPrompt> Load()
        {
            string path = FilePath;
            if (!File.Exists(path))
            {
                return new List<SavedPrompt>();
            }

            try
            {
                // A root that is not a JSON object throws here, so the file is moved aside. A
                // missing "prompts" key gives null instead, which returns empty without moving the
                // file.
                JArray prompts = (JObject.Parse(File.ReadAllText(path))["prompts"] as JArray);
                // Entries with blank text are dropped here. The next write saves this filtered
                // list, so those entries are removed from disk for good.
                return prompts?.ToObject<List<SavedPrompt>>()
                        ?.Where(p => p != null && !string.IsNullOrWhiteSpace(p.Text))
                        .ToList()
                   ?? new List<SavedPrompt>();
            }
            catch (Exception ex)
            {
                Logger.LogText("My Prompts could not be read: " + ex.Message);

                try
                {
                    // The timestamp is to the second. A second failure within the same second
                    // finds the name taken, and that move failure is only logged.
                    File.Move(path, path + ".unreadable-" + DateTime.Now.ToString("yyyyMMdd-HHmmss"));
                }
                catch (Exception moveEx)
                {
                    Logger.LogText("My Prompts: the unreadable file could not be set aside: " + moveEx.Message);
                }

                return new List<SavedPrompt>();
            }
        }

        /// <summary>
        /// The prompt with this name on this tab, or null; tab and name are matched case-insensitively, and <paramref name="name"/> is trimmed before comparing.
        /// </summary>
        public static SavedPrompt Find(string tab, string name)
        {
            return Load().FirstOrDefault(p =>
                string.Equals(p.Tab, tab, StringComparison.OrdinalIgnoreCase)
                && string.Equals(p.Name.Trim(), (name ?? string.Empty).Trim(), StringComparison.OrdinalIgnoreCase));
        }

        /// <summary>
        /// Saves <paramref name="text"/> under (tab, name). If a prompt of the same name (case-insensitive,
        /// trimmed) is already on the tab, its text is replaced, keeping Id and Created and updating
        /// Modified; otherwise a new prompt is added under the trimmed name.
        /// The file is replaced whole: a failed write leaves the previous copy intact.
        /// </summary>
        public static void Save(string tab, string name, string text)
        {
            if (string.IsNullOrWhiteSpace(name))
            {
                throw new ArgumentException("A prompt needs a name.", nameof(name));
            }
            if (string.IsNullOrWhiteSpace(text))
            {
                throw new ArgumentException("A prompt needs text.", nameof(text));
            }

            List<SavedPrompt> prompts = Load();
            // This is the same match Find uses, run on the list that will be written, so the
            // lookup and the write use one snapshot.
            SavedPrompt existing = prompts.FirstOrDefault(p =>
                string.Equals(p.Tab, tab, StringComparison.OrdinalIgnoreCase)
                && string.Equals(p.Name.Trim(), name.Trim(), StringComparison.OrdinalIgnoreCase));

            if (existing != null)
            {
                // The text is stored as given, untrimmed. The existing prompt keeps its name
                // spelling and tab.
                existing.Text = text;
                existing.Modified = DateTime.Now;
            }
            else
            {
                // A null tab is stored as empty, so it later matches only an empty tab.
                prompts.Add(new SavedPrompt
                {
                    Name = name.Trim(),
                    Text = text,
                    Tab = tab ?? string.Empty
                });
            }

            Write(prompts);
        }

        /// <summary>
        /// Renames the prompt with this Id to the trimmed <paramref name="newName"/>; tab and text are kept, Modified is updated.
        /// No-op (and no Changed) if the Id does not exist.
        /// </summary>
        public static void Rename(string id, string newName)
        {
            if (string.IsNullOrWhiteSpace(newName))
            {
                throw new ArgumentException("A prompt needs a name.", nameof(newName));
            }

            List<SavedPrompt> prompts = Load();
            // The Id is matched exactly and case-sensitively, unlike names and tabs.
            SavedPrompt prompt = prompts.FirstOrDefault(p => p.Id == id);
            if (prompt == null)
            {
                return;
            }

            prompt.Name = newName.Trim();
            prompt.Modified = DateTime.Now;
            Write(prompts);
        }

        /// <summary>Deletes the prompt with this Id, writing the file only if something was removed.</summary>
        public static void Delete(string id)
        {
            List<SavedPrompt> prompts = Load();
            // This removes every entry with the Id, so duplicates go together. With nothing
            // removed, the file is not touched and Changed is not raised.
            if (prompts.RemoveAll(p => p.Id == id) == 0)
            {
                return;
            }

            Write(prompts);
        }

        // Replaced whole and synchronously via a temp-and-swap, this is a small file; the Changed event raises only after the write succeeded.
        private static void Write(List<SavedPrompt> prompts)
        {
            string path = FilePath;
            // This creates the missing folders on the first save and does nothing if they exist.
            Directory.CreateDirectory(Path.GetDirectoryName(path));

            // "version" is written but Load does not read it.
            JObject doc = new JObject
            {
                ["version"] = 1,
                ["prompts"] = JArray.FromObject(prompts)
            };

            // The temp name is fixed, so a leftover from an earlier failed write is overwritten.
            string tempPath = path + ".tmp";
            File.WriteAllText(tempPath, doc.ToString(Formatting.Indented));

            // File.Replace needs an existing destination, so the first write moves the temp file
            // into place instead.
            if (File.Exists(path))
            {
                // No backup file is kept, because the backup path is null.
                File.Replace(tempPath, path, null);
            }
            else
            {
                File.Move(tempPath, path);
            }

            // The sender is null because the class is static. Handlers run on the thread that
            // called Save, Rename or Delete.
            Changed?.Invoke(null, EventArgs.Empty);
        }
    }
}
