/*
 * Edits a glossary held as a JSON object whose "entries" array holds term objects, listing entries
 * that match the search and showing the selected one in form fields. The in-memory JObject is the
 * working copy: ApplyFields writes the form into the selected entry before list rebuilds, saves,
 * searches and raw JSON edits, and LoadFields reads it back out. The loading flag is raised while
 * code fills controls, so change handlers neither mark the document dirty nor apply stale fields.
 * Text from files, drafts and the JSON editor passes through Parse before it replaces the
 * document. ConfirmDiscard guards New, Open, recent-file opening and closing whenever there are
 * unsaved edits.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using Impression.Persistence;

namespace ImpressionScribe.Dialogs
{
    /// <summary>Structured editor for viewer glossary resources.</summary>
    public sealed partial class GlossaryManager : Window
    {
        /// <summary>
        /// Header object for a recent-file menu item, rendered by the GlossaryRecentFileCaption
        /// template: Label holds the access-key prefix and escaped file name, Folder the directory.
        /// </summary>
        private sealed class RecentFileCaption
        {
            public string Label { get; set; }
            public string Folder { get; set; }
        }

        /// <summary>
        /// Wraps an entry by reference, so edits to Value show in the list after
        /// list.Items.Refresh. Detail reads aliases stored either as plain strings or as objects
        /// with a text property.
        /// </summary>
        private sealed class Row
        {
            public JObject Value;
            public string Name { get { return (string)Value["term"] ?? "(untitled)"; } }
            public string Detail { get { return string.Join(", ", ((Value["aliases"] as JArray) ?? new JArray()).Select(a => a.Type == JTokenType.String ? (string)a : (string)a["text"])); } }
            public override string ToString() { return Name; }
        }

        private JObject document;
        private JArray entries;
        private JObject selected;
        private string filename;
        /// <summary>
        /// dirty marks unsaved edits. loading is set while controls are filled, so TextChanged and
        /// SelectionChanged handlers ignore those changes.
        /// </summary>
        private bool dirty, loading;
        private readonly GlossaryRecentFiles recentFiles;
        private PersistedPropertiesCollection runtimeSettings;
        private readonly Action<PersistedPropertiesCollection> saveRuntimeSettings;

        public GlossaryManager() : this(null, null, null) { }
        public GlossaryManager(PersistedPropertiesCollection runtimeSettings = null, Action<PersistedPropertiesCollection> saveRuntimeSettings = null, GlossaryRecentFiles recentFiles = null)
        {
            // Without supplied settings a new collection named "Glossary" is used. The runtime
            // settings item is disabled when no save callback is given.
            this.runtimeSettings = runtimeSettings ?? new PersistedPropertiesCollection("Glossary");
            this.saveRuntimeSettings = saveRuntimeSettings;
            this.recentFiles = recentFiles ?? new GlossaryRecentFiles(null, null);
            // Raised before InitializeComponent so change events from control setup are ignored;
            // RefreshList clears it again.
            loading = true;
            this.InitializeComponent();
            runtimeItem.IsEnabled = saveRuntimeSettings != null;
            RefreshRecentMenu();
            NewDocument();
        }

        private void OnNew(object sender, RoutedEventArgs e) { if (ConfirmDiscard()) NewDocument(); }
        private void OnOpen(object sender, RoutedEventArgs e) { Open(); }
        private void OnSave(object sender, RoutedEventArgs e) { Save(false); }
        private void OnSaveAs(object sender, RoutedEventArgs e) { Save(true); }
        private void OnEditJson(object sender, RoutedEventArgs e) { EditJson(); }
        private void OnRuntimeSettings(object sender, RoutedEventArgs e) { EditRuntimeSettings(); }
        private void OnAddTerm(object sender, RoutedEventArgs e) { AddTerm(); }
        private void OnRemoveTerm(object sender, RoutedEventArgs e) { RemoveTerm(); }
        private void OnClosing(object sender, CancelEventArgs e) { if (!ConfirmDiscard()) e.Cancel = true; }
        private void OnFieldChanged(object sender, TextChangedEventArgs e) { if (!loading && selected != null) MarkDirty(); }
        private void OnCaseSensitiveChanged(object sender, RoutedEventArgs e) { MarkDirty(); }

        /// <summary>
        /// RefreshList clears selected, so the form is applied first and the same entry is
        /// reselected if it still matches, otherwise the first match.
        /// </summary>
        private void OnSearchChanged(object sender, TextChangedEventArgs e)
        {
            if (loading) return;
            var selectedEntry = selected;
            ApplyFields();
            RefreshList(selectedEntry);
        }
        /// <summary>
        /// Clearing the box raises TextChanged, which rebuilds the list through OnSearchChanged.
        /// </summary>
        private void OnSearchKeyDown(object sender, KeyEventArgs e) { if (e.Key == Key.Escape) { search.Clear(); e.Handled = true; } }

        private void RefreshRecentMenu()
        {
            recentMenu.Items.Clear();
            if (recentFiles.Paths.Count == 0) recentMenu.Items.Add(new MenuItem { Header = "No recently opened glossaries", IsEnabled = false });
            int visibleIndex = 0;
            foreach (var p in recentFiles.Paths)
            {
                var path=p;
                // The first nine items get access keys _1 to _9 and the tenth gets _0. Underscores
                // in file names are doubled so WPF shows them literally, e.g. the third path
                // "my_terms.json" becomes "_3  my__terms.json".
                var item = new MenuItem { Header = new RecentFileCaption { Label = "_" + (++visibleIndex == 10 ? "0" : visibleIndex.ToString()) + "  " + Path.GetFileName(p).Replace("_", "__"), Folder = Path.GetDirectoryName(p) }, HeaderTemplate = (DataTemplate)FindResource("GlossaryRecentFileCaption"), ToolTip = p, Icon = FindResource("GlossaryRecentFileIcon") };
                item.Click += (s, e) => {if (ConfirmDiscard()) OpenPath(path);};
                recentMenu.Items.Add(item);
            }
            if (recentFiles.Paths.Count > 0) {recentMenu.Items.Add(new Separator());
                var clear = new MenuItem { Header = "_Clear recent files", Icon = FindResource("GlossaryClearRecentIcon") };
                clear.Click += (sender,args) => { recentFiles.Clear(); RefreshRecentMenu(); };
                recentMenu.Items.Add(clear); }
        }
        /// <summary>
        /// Parsing runs before any state changes, so a read or format error leaves the current
        /// document in place and shows a message. On success the full path is recorded in the
        /// recent list and the menu is rebuilt.
        /// </summary>
        private bool OpenPath(string path)
        {
            try {var document=Parse(File.ReadAllText(path));
                ClearSearch(); this.document=document;entries=(JArray)document["entries"];filename=Path.GetFullPath(path);dirty=false;RefreshList();UpdateStatus();recentFiles.Record(filename);RefreshRecentMenu();return true;}
            catch(Exception ex){Error(ex);return false;}
        }
        private void EditRuntimeSettings()
        {
            // runtimeSettings is replaced only when the dialog returns true.
            if (saveRuntimeSettings == null) return;var dialog=new GlossaryRuntimeSettings(runtimeSettings,saveRuntimeSettings){Owner=this};if(dialog.ShowDialog()==true){runtimeSettings=dialog.Values;status.Text="Project glossary settings saved. Refresh the viewer to use them. If automatic configuration export is not configured, export config.json from Project Settings.";}
        }
        private void MarkDirty() { dirty = true; UpdateStatus(); }
        private void UpdateStatus()
        {
            Title = "Glossary Manager" + (dirty ? " *" : "");
            status.Text = (filename ?? "Unsaved glossary - choose File > Save as") + (dirty ? "  |  Unsaved changes" : "");
            status.ToolTip = status.Text;
            fileCaption.Text = filename == null ? "Create and refine terminology for your lessons" : Path.GetFileName(filename) + (dirty ? "  |  Unsaved changes" : "  |  Saved");
            // A filtered list shows "3 of 10"; otherwise the text is "1 term" or "N terms".
            termCount.Text = list.Items.Count != (entries?.Count ?? 0) ? list.Items.Count + " of " + entries.Count : (entries?.Count ?? 0) + ((entries?.Count ?? 0) == 1 ? " term" : " terms");
        }

        /// <summary>
        /// Starts a schemaVersion 1 document with no entries. A null filename makes the next Save
        /// ask for a path.
        /// </summary>
        private void NewDocument()
        {
            ClearSearch();selected = null;
            document = new JObject { ["schemaVersion"] = 1, ["entries"] = new JArray() };
            entries = (JArray)document["entries"];
            filename = null; dirty = false; RefreshList(); UpdateStatus();
        }
        /// <summary>
        /// Splits on CR and LF, trims, drops blank lines and repeats, keeping first-seen order:
        /// "a\r\n b \n\na" gives ["a", "b"].
        /// </summary>
        private static string[] Lines(string text) => text.Split(new[] { '\r', '\n' }, StringSplitOptions.RemoveEmptyEntries).Select(x => x.Trim()).Where(x => x.Length > 0).Distinct().ToArray();
        private void ApplyFields()
        {
            if (selected == null) return;
            selected["term"] = term.Text; selected["id"] = id.Text; selected["definition"] = definition.Text;
            var previous = selected["aliases"] as JArray;
            // An alias whose text matches an existing alias is deep-cloned, keeping its form and
            // any extra properties; new ones become {"text": ...}. Example: previous ["x",
            // {"text":"y","note":1}] with box "y\nz" gives [{"text":"y","note":1}, {"text":"z"}].
            selected["aliases"] = new JArray(Lines(aliases.Text).Select(a => previous?.FirstOrDefault(x => (x.Type == JTokenType.String ? (string)x : (string)x["text"]) == a)?.DeepClone() ?? new JObject { ["text"] = a }));
            // caseSensitive is written as a boolean even when unchecked, so every applied entry
            // gets the property.
            selected["seeAlso"] = new JArray(Lines(related.Text)); selected["caseSensitive"] = caseSensitive.IsChecked == true;
        }
        /// <summary>
        /// Keeps loading raised while the box is cleared, so OnSearchChanged neither applies fields
        /// nor rebuilds; callers rebuild themselves.
        /// </summary>
        private void ClearSearch() { var old = loading; loading = true; search.Clear(); loading = old; }
        /// <summary>
        /// Case-insensitive substring match on term, id, definition and alias text; missing values
        /// are skipped and a blank query matches every entry.
        /// </summary>
        private bool MatchesSearch(JObject entry)
        {
            var query = search.Text.Trim();
            if (query.Length == 0) return true;
            return new[] { (string)entry["term"], (string)entry["id"], (string)entry["definition"] }
                .Concat(((entry["aliases"] as JArray) ?? new JArray()).Select(a => a.Type == JTokenType.String ? (string)a : (string)a["text"]))
                .Any(value => value != null && value.IndexOf(query, StringComparison.OrdinalIgnoreCase) >= 0);
        }
        private void RefreshList(JObject select = null)
        {
            // Because selected is cleared here, callers must apply the form first or edits to the
            // selected entry are lost. loading keeps SelectionChanged from firing while rows
            // change.
            loading = true;selected = null;list.Items.Clear();foreach (JObject e in entries) if (MatchesSearch(e)) list.Items.Add(new Row { Value = e });
            // select is compared by reference; if it is null or filtered out, the first visible
            // row is chosen, or none.
            list.SelectedItem = list.Items.Cast<Row>().FirstOrDefault(x => x.Value == select) ?? list.Items.Cast<Row>().FirstOrDefault();
            // The empty-state text tells an empty glossary apart from a search with no matches and
            // shows only when no rows are listed.
            loading = false; emptyState.Text = entries.Count == 0 ? "Your terms will appear here.\nChoose Add term or open a glossary." : "No matching terms.\nTry a different search."; emptyState.Visibility = list.Items.Count == 0 ? Visibility.Visible : Visibility.Collapsed; LoadFields(); UpdateStatus();
        }
        private void SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // selected still points at the previous entry here, so its fields are applied before
            // LoadFields switches to the new one. Items.Refresh updates a renamed row's caption.
            if (loading) return;ApplyFields();LoadFields();list.Items.Refresh();
        }
        private void LoadFields()
        {
            loading = true;selected = (list.SelectedItem as Row)?.Value;
            term.Text = (string)selected?["term"] ?? ""; id.Text = (string)selected?["id"] ?? ""; definition.Text = (string)selected?["definition"] ?? "";
            aliases.Text = string.Join(Environment.NewLine, ((selected?["aliases"] as JArray) ?? new JArray()).Select(a => a.Type == JTokenType.String ? (string)a : (string)a["text"]));
            related.Text = string.Join(Environment.NewLine, ((selected?["seeAlso"] as JArray) ?? new JArray()).Select(a => (string)a));
            caseSensitive.IsChecked = (bool?)selected?["caseSensitive"] ?? false;
            // All editors are disabled when nothing is selected.
            foreach (var c in new Control[] { term, id, aliases, definition, related }) c.IsEnabled = selected != null; caseSensitive.IsEnabled = selected != null; removeButton.IsEnabled = selected != null;
            loading = false;
        }
        private void AddTerm()
        {
            ApplyFields();ClearSearch();
            // The search is cleared first so the new entry is visible. The id is "term-" plus the
            // first eight hex digits of a new GUID.
            var e = new JObject { ["id"] = "term-" + Guid.NewGuid().ToString("N").Substring(0, 8), ["term"] = "New term", ["definition"] = "" };
            entries.Add(e); RefreshList(e); MarkDirty(); term.Focus(); term.SelectAll();
        }
        private void RemoveTerm()
        {
            // Other entries' seeAlso lists that name this entry's id are left as they are.
            if (selected == null || MessageBox.Show(this, "Remove this term? References to its ID will not be changed.", "Glossary Manager", MessageBoxButton.YesNo) != MessageBoxResult.Yes) return;
            selected.Remove();selected = null;RefreshList();MarkDirty();
        }
        /// <summary>
        /// Returns true when clean. Otherwise No discards, Yes continues only if the save succeeds,
        /// and Cancel or closing the box returns false.
        /// </summary>
        private bool ConfirmDiscard() { return !dirty || MessageBox.Show(this, "Save changes to this glossary?", "Glossary Manager", MessageBoxButton.YesNoCancel, MessageBoxImage.Question) is MessageBoxResult r && (r == MessageBoxResult.No || (r == MessageBoxResult.Yes && Save(false))); }
        private static JObject Parse(string text)
        {
            // JObject.Parse requires a root object; the editor also needs an entries array whose
            // items are all objects.
            var document=JObject.Parse(text); if(!(document["entries"] is JArray children) || children.Any(e => !(e is JObject))) throw new FormatException("The editor expects a glossary object with an entries array of objects. Packaging can copy other formats unchanged.");
            foreach (JObject entry in children)
            {
                // term, id and definition may be absent, but when present they must be strings.
                foreach (string field in new[] { "term", "id", "definition" }) if (entry[field] != null && entry[field].Type != JTokenType.String) throw new FormatException(field + " must be text.");
                foreach (string field in new[] { "caseSensitive" }) if (entry[field] != null && entry[field].Type != JTokenType.Boolean) throw new FormatException(field + " must be true or false.");
                if (entry["seeAlso"] != null && (!(entry["seeAlso"] is JArray seeAlso) || seeAlso.Any(a => a.Type != JTokenType.String))) throw new FormatException("seeAlso must be an array of IDs.");
                // Each alias must be a string or an object whose text is a string, matching how
                // ApplyFields and LoadFields read them.
                if (entry["aliases"] != null && (!(entry["aliases"] is JArray aliases) || aliases.Any(a => a.Type != JTokenType.String && !(a is JObject alias && alias["text"]?.Type == JTokenType.String)))) throw new FormatException("aliases must contain text or objects with a text property.");
            }
            return document;
        }
        public bool LoadDraftJson(string json)
        {
            // Invalid text throws to the caller before any prompt. The draft has no filename and
            // is marked dirty, so it must be saved through the Save As dialog.
            var parsed=Parse(json); if(!ConfirmDiscard()) return false; ClearSearch(); document=parsed; entries=(JArray)document["entries"]; filename=null; dirty=true; RefreshList(); UpdateStatus(); return true;
        }
        private void Open()
        {
            if (!ConfirmDiscard()) return;
            var dialog = new Microsoft.Win32.OpenFileDialog { Filter = "Glossary JSON (*.json)|*.json|All files (*.*)|*.*" }; if (dialog.ShowDialog(this) != true) return;
            OpenPath(dialog.FileName);
        }
        private bool Save(bool saveAs)
        {
            // autoLink is removed from every in-memory entry before writing.
            ApplyFields(); foreach (JObject entry in entries) entry.Remove("autoLink"); var path = filename;
            if (saveAs || path == null)
            {
                var dialog = new Microsoft.Win32.SaveFileDialog { Filter = "Glossary JSON (*.json)|*.json", FileName = path == null ? "glossary.json" : Path.GetFileName(path), DefaultExt = ".json" }; if (dialog.ShowDialog(this) != true) return false; path = dialog.FileName;
            }
            // The document is written to a uniquely named file beside the target as UTF-8 without
            // BOM. File.Replace then swaps it in and keeps the previous file as ".bak", while a
            // new target is moved into place.
            var temp = path + "." + Guid.NewGuid().ToString("N") + ".tmp";
            // A false result on a cancelled dialog or write error lets ConfirmDiscard keep the
            // window open.
            try { File.WriteAllText(temp, document.ToString(Formatting.Indented), new System.Text.UTF8Encoding(false)); if (File.Exists(path)) File.Replace(temp, path, path + ".bak"); else File.Move(temp, path); filename = path; dirty = false; list.Items.Refresh(); UpdateStatus(); return true; }
            catch (Exception ex) { Error(ex); return false; } finally { if (File.Exists(temp)) File.Delete(temp); }
        }
        private void EditJson()
        {
            // Applied first so the editor starts from the current form values.
            ApplyFields();
            new GlossaryJsonEditor(document.ToString(Formatting.Indented), json =>
            {
                // Parse throws on text of the wrong shape before the document is touched; only a
                // successful parse replaces it and marks it dirty.
                var parsed=Parse(json);ClearSearch();document=parsed;entries=(JArray)document["entries"];RefreshList();MarkDirty();
            }) { Owner = this }.ShowDialog();
        }
        /// <summary>
        /// Shows only the exception message.
        /// </summary>
        private void Error(Exception ex) { MessageBox.Show(this, ex.Message, "Glossary Manager", MessageBoxButton.OK, MessageBoxImage.Error); }
    }
}
