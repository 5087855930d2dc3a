/*
 * Turns editor data-change events and undo/redo steps into readable change-log entries. It keeps
 * them in a static per-lesson buffer until FlushPendingChangeLogsForLesson appends them to the
 * database's change logs. Edit events enter through AddPendingChangeLogEntry, which gets one
 * sentence per change type from BuildChangeDescription and GetOldNewTextForLog, helped by
 * BuildStandardPropertyChangeDescription, FormatValue and TruncateString for generic values. Undo
 * and redo enter through AddUndoRedoLogEntry, which builds its text from the supplied description
 * and then flushes at once. Both entry points read the current database and lesson from StateData,
 * so they must run while a lesson is loaded, and both resolve the user name the same way.
 */
using Impression.Components;
using Impression.DB;
using Impression.Editors;
using Impression.Editors.DataEditors;
using Impression.Persistence;
using ImpressionScribe.UndoRedo;
using ImpressionCanvas;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Media;

namespace ImpressionScribe {
    /// <summary>
    /// Pending change logs keyed by lesson id. Entries are buffered until the next save
    /// so undo/redo (which flushes immediately) and edit changes (which wait for save)
    /// both write to the same database-backed change-log table.
    /// </summary>
    internal static class ChangeLogManager {
        /// <summary>
        /// Keyed by LessonID, each list holds entries in the order they were added; a key is
        /// created on first use and removed only by a flush of that lesson, so entries for another
        /// lesson stay buffered until that lesson is flushed.
        /// </summary>
        private static readonly Dictionary<string, List<LessonChangeLogEntry>> _pendingChangeLogs
            = new Dictionary<string, List<LessonChangeLogEntry>>();

        /// <summary>
        /// Records one edit event for the current lesson without writing it to the database.
        /// Nothing is recorded when there is no database or lesson, when the lesson id is blank, or
        /// when the rendered description is blank, which includes every case where the formatter
        /// threw. The storyboard argument only fills the storyboard columns and may be null.
        /// </summary>
        public static void AddPendingChangeLogEntry(DataChangedEventArgs e, Storyboard storyboard) {
            ContentDatabase database = StateData.Database;
            Lesson lesson = StateData.Lesson;
            if (database == null || lesson == null)
                return;

            // A null id becomes empty, so the whitespace check below covers both null and blank
            // ids.
            string lessonId = lesson.LessonID ?? string.Empty;
            if (string.IsNullOrWhiteSpace(lessonId))
                return;

            // The user name falls back in order: the database's current user, then the current
            // machine, then the operating-system user name, each tried only when the one before is
            // null or whitespace.
            string user = database.CurrentUser;
            if (string.IsNullOrWhiteSpace(user))
                user = database.CurrentMachine;

            if (string.IsNullOrWhiteSpace(user))
                user = Environment.UserName;

            // An empty description is how the formatter signals an unrecognised payload or a
            // caught exception, so such changes are dropped here without any message.
            string description = BuildChangeDescription(e);
            if (string.IsNullOrWhiteSpace(description))
                return;

            // Storyboard columns default to "N/A" when no storyboard is given and also for each
            // individual null property, so an entry never carries null storyboard fields.
            string storyboardId = "N/A";
            string storyboardIdentifier = "N/A";
            string storyboardTitle = "N/A";
            if (storyboard != null) {
                storyboardId = storyboard.SBID ?? "N/A";
                storyboardIdentifier = storyboard.Identifier ?? "N/A";
                storyboardTitle = storyboard.Title ?? "N/A";
            }

            // ChangeType is stored as the enum's name, e.g. "CanvasPropertyChanged", and the
            // timestamp is local time taken when the event is recorded, not when it is later
            // saved.
            LessonChangeLogEntry entry = new LessonChangeLogEntry {
                Timestamp = DateTime.Now,
                User = user,
                ChangeType = e.ChangeType.ToString(),
                PropertyName = e.PropertyName,
                Description = description,
                StoryboardID = storyboardId,
                StoryboardIdentifier = storyboardIdentifier,
                StoryboardTitle = storyboardTitle
            };

            // The first entry for a lesson creates its list; later entries for the same lesson
            // append to it.
            if (!_pendingChangeLogs.TryGetValue(lessonId, out List<LessonChangeLogEntry> list)) {
                list = new List<LessonChangeLogEntry>();
                _pendingChangeLogs[lessonId] = list;
            }

            list.Add(entry);
        }

        /// <summary>Create a change-log entry for an undo/redo operation.</summary>
        public static void AddUndoRedoLogEntry(ImpressionScribe.UndoRedo.UndoRedoItem item, bool isUndo, ImpressionScribe.UndoRedo.UndoRedoDescription desc) {
            // Uses the same guards and user fallback as AddPendingChangeLogEntry, but never drops
            // the entry for a blank description, because the text always starts with the "Undo: "
            // or "Redo: " prefix.
            ContentDatabase database = StateData.Database;
            Lesson lesson = StateData.Lesson;
            if (database == null || lesson == null)
                return;

            string lessonId = lesson.LessonID ?? string.Empty;
            if (string.IsNullOrWhiteSpace(lessonId))
                return;

            string user = database.CurrentUser;
            if (string.IsNullOrWhiteSpace(user))
                user = database.CurrentMachine;

            if (string.IsNullOrWhiteSpace(user))
                user = Environment.UserName;

            string storyboardId = "N/A";
            string storyboardIdentifier = "N/A";
            string storyboardTitle = "N/A";
            // The item's own storyboard takes priority; the storyboard currently held in StateData
            // is used when the item has none, and "N/A" fills the columns when neither exists.
            Storyboard sb = item.Storyboard ?? StateData.Storyboard;
            if (sb != null) {
                storyboardId = sb.SBID ?? "N/A";
                storyboardIdentifier = sb.Identifier ?? "N/A";
                storyboardTitle = sb.Title ?? "N/A";
            }

            // Undo entries store only "Undo" or "Redo" as their ChangeType, unlike edit entries,
            // which store the DataChangeTypes name; the item's own change type appears only in the
            // fallback description.
            string changeType = isUndo ? "Undo" : "Redo";

            // Build a descriptive, human-readable change description from the rich description
            string description = isUndo ? "Undo: " : "Redo: ";
            // Action and ChangedData are joined with one space: Action "Delete" and ChangedData
            // "Button1" give "Undo: Delete Button1". A blank Action gives "Undo: Button1" because
            // the prefix already ends in a space, and with both blank the text is just "Undo: ".
            if (desc != null) {
                if (!string.IsNullOrWhiteSpace(desc.Action))
                    description += desc.Action;
                if (!string.IsNullOrWhiteSpace(desc.ChangedData)) {
                    if (!description.EndsWith(" ")) description += " ";
                    description += desc.ChangedData;
                }
            }
            else {
                // Fallback: short code-based description
                description += item.ChangeType.ToString() + " " + (item.PropertyName ?? string.Empty);
            }

            LessonChangeLogEntry entry = new LessonChangeLogEntry {
                Timestamp = DateTime.Now,
                User = user,
                ChangeType = changeType,
                PropertyName = item.PropertyName,
                Description = description,
                StoryboardID = storyboardId,
                StoryboardIdentifier = storyboardIdentifier,
                StoryboardTitle = storyboardTitle
            };

            // The entry goes into the same buffer that AddPendingChangeLogEntry fills, keyed by
            // the same lesson id.
            if (!_pendingChangeLogs.TryGetValue(lessonId, out List<LessonChangeLogEntry> list)) {
                list = new List<LessonChangeLogEntry>();
                _pendingChangeLogs[lessonId] = list;
            }

            // The flush that follows writes the whole pending list for this lesson, so edit
            // entries buffered earlier for it are written now as well, ahead of this undo or redo
            // entry.
            list.Add(entry);

            // Flush immediately — undo/redo changes should be visible right away,
            // without waiting for a lesson save.
            FlushPendingChangeLogsForLesson(lesson);
        }

        /// <summary>
        /// Returns the text produced by GetOldNewTextForLog for the event and also writes it to the
        /// console.
        /// </summary>
        private static string BuildChangeDescription(DataChangedEventArgs e) {
            System.Text.StringBuilder sb = new System.Text.StringBuilder();
            sb.Append(e.ChangeType);
            if (!string.IsNullOrWhiteSpace(e.PropertyName)) {
                sb.Append(" (");
                sb.Append(e.PropertyName);
                sb.Append(")");
            }

            GetOldNewTextForLog(e, out string desc);
            Console.WriteLine("Change log description: " + desc);

            return desc;
        }

        /// <summary>
        /// Maps each DataChangeTypes value to one sentence, reading OldData, NewData,
        /// ModifiedObject and PropertyName differently per case. Any exception is caught and yields
        /// an empty string, which callers treat as nothing to log; examples are a failed cast when
        /// a payload is not the type a case expects, or a null payload that a case dereferences.
        /// Some cases also return an empty string on purpose when they cannot find the object they
        /// need.
        /// </summary>
        private static void GetOldNewTextForLog(DataChangedEventArgs e, out string description) {
            try {
                object oldObj = e.OldData;
                object newObj = e.NewData;
                string oldText = null;
                string newText = null;

                // Suffix naming the parent sequencer, e.g. " in Seq1" when
                // ParentSequencer.PropertyName is "Seq1"; it is empty when there is no parent and
                // is appended only by the cases that use it.
                string where = e.ParentSequencer != null ? " in " + e.ParentSequencer.PropertyName : string.Empty;

                switch (e.ChangeType) {
                    case DataChangeTypes.Unknown:
                        description = "Unknown change.";
                        break;
                    case DataChangeTypes.Other:
                        description = "Other change.";
                        break;
                    // Both payloads are cast to Lesson, so any other type throws and the change is
                    // dropped; the logged text is the fixed sentence.
                    case DataChangeTypes.LessonChanged: {
                        oldText = ((Lesson)oldObj).ToXmlString(false, true);
                        newText = ((Lesson)newObj).ToXmlString(false, true);

                        description = "Lesson replaced.";
                        break;
                    }
                    case DataChangeTypes.LessonPropertyChanged: {
                        description = "Lesson updated.";
                        break;
                    }
                    // Logs the full XML of both storyboards, so this entry can be much longer than
                    // others; both payloads must be Storyboard objects or the change is dropped.
                    case DataChangeTypes.StoryboardChanged: {
                        oldText = ((Storyboard)oldObj).ToXmlString(true);
                        newText = ((Storyboard)newObj).ToXmlString(true);
                        description = "Storyboard changed.\nOld Storyboard:\n" + oldText + "\nNew Storyboard:\n" + newText;
                        break;
                    }
                    // Added, deleted and moved storyboards are all read from NewData and named by
                    // Identifier, falling back to SBID when Identifier is empty. For example, SBID
                    // "SB12", no Identifier and SBType "T1" give "Storyboard SB12 (T1) added.".
                    case DataChangeTypes.StoryboardAdded: {
                        Storyboard sb = newObj as Storyboard;
                        if (sb == null) { description = string.Empty; break; }
                        string id = string.IsNullOrEmpty(sb.Identifier) ? sb.SBID : sb.Identifier;
                        string type = sb.SBType;
                        description = "Storyboard " + id + " (" + type + ") added.";
                        break;
                    }
                    // As with the added case, the storyboard is read from NewData; a payload that
                    // is not a Storyboard yields an empty description, so the change is not
                    // logged.
                    case DataChangeTypes.StoryboardDeleted: {
                        Storyboard sb = newObj as Storyboard;
                        if (sb == null) { description = string.Empty; break; }
                        string id = string.IsNullOrEmpty(sb.Identifier) ? sb.SBID : sb.Identifier;
                        string type = sb.SBType;
                        description = "Storyboard " + id + " (" + type + ") deleted.";
                        break;
                    }
                    case DataChangeTypes.StoryboardMoved: {
                        Storyboard sb = newObj as Storyboard;
                        if (sb == null) { description = string.Empty; break; }
                        string id = string.IsNullOrEmpty(sb.Identifier) ? sb.SBID : sb.Identifier;
                        string type = sb.SBType;
                        description = "Storyboard " + id + " (" + type + ") moved.";
                        break;
                    }
                    // Storyboard property changes use the generic formatter with no prefix, so the
                    // text starts directly with the property name.
                    case DataChangeTypes.StoryboardPropertyChanged: {
                        description = BuildStandardPropertyChangeDescription(string.Empty, e.PropertyName, oldObj, newObj, where);
                        break;
                    }
                    // The sequencer item cases name the element from ModifiedObject and use
                    // PropertyName as the sequencer it belongs to, e.g. "Intro added to Items".
                    case DataChangeTypes.LessonSequencerItemAdded: {
                        ChildElement ce = e.ModifiedObject as ChildElement;
                        if (ce != null)
                            description = ce.Name + " added to " + e.PropertyName;
                        else
                            description = string.Empty;
                        break;
                    }
                    case DataChangeTypes.LessonSequencerItemDeleted: {
                        ChildElement ce = e.ModifiedObject as ChildElement;
                        if (ce != null)
                            description = ce.Name + " deleted from " + e.PropertyName;
                        else
                            description = string.Empty;
                        break;
                    }
                    case DataChangeTypes.LessonSequencerItemMoved: {
                        ChildElement ce = e.ModifiedObject as ChildElement;
                        if (ce != null)
                            description = ce.Name + " moved in " + e.PropertyName;
                        else
                            description = string.Empty;
                        break;
                    }
                    // Needs ModifiedObject and NewData both to be ChildElements; the text pairs
                    // the modified element's name with the new element's name, and anything else
                    // logs nothing.
                    case DataChangeTypes.LessonSequencerItemChanged: {
                        ChildElement ce = e.ModifiedObject as ChildElement;
                        if (ce != null) {
                            ChildElement newCe = newObj as ChildElement;
                            if (newCe != null)
                                description = ce.Name + " changed to \"" + newCe.Name + "\" in " + e.PropertyName;
                            else
                                description = string.Empty;
                        }
                        else {
                            description = string.Empty;
                        }
                        break;
                    }
                    // NewData is shown as an asset filename, as a start/end range for
                    // LocationData, or through ToString otherwise; a null NewData throws on
                    // ToString, which empties the description and drops the change.
                    case DataChangeTypes.RemediationChanged: {
                        string valueStr = newObj is AssetData asset ? asset.Filename : (newObj is LocationData location ? $"From: {location.StartPoint} to: {location.EndPoint}" : newObj.ToString());
                        description = "Remediation changed. " + e.PropertyName + " changed to \"" + valueStr + "\"";
                        break;
                    }
                    // The asset cases cast both payloads to AssetData and show blank values as
                    // "[empty]", e.g. a filename set for the first time reads: changed from
                    // "[empty]" to "intro.mp4".
                    case DataChangeTypes.AssetFilenameChanged: {
                        oldText = string.IsNullOrEmpty(((AssetData)oldObj).Filename) ? "[empty]" : ((AssetData)oldObj).Filename;
                        newText = string.IsNullOrEmpty(((AssetData)newObj).Filename) ? "[empty]" : ((AssetData)newObj).Filename;
                        description = "Asset filename changed from \"" + oldText + "\" to \"" + newText + "\"";
                        break;
                    }
                    case DataChangeTypes.AssetDescriptionChanged: {
                        oldText = string.IsNullOrEmpty(((AssetData)oldObj).Description) ? "[empty]" : ((AssetData)oldObj).Description;
                        newText = string.IsNullOrEmpty(((AssetData)newObj).Description) ? "[empty]" : ((AssetData)newObj).Description;
                        description = "Asset description changed from \"" + oldText + "\" to \"" + newText + "\"";
                        break;
                    }
                    case DataChangeTypes.AssetSourceChanged: {
                        oldText = string.IsNullOrEmpty(((AssetData)oldObj).Source) ? "[empty]" : ((AssetData)oldObj).Source;
                        newText = string.IsNullOrEmpty(((AssetData)newObj).Source) ? "[empty]" : ((AssetData)newObj).Source;
                        description = "Asset source changed from \"" + oldText + "\" to \"" + newText + "\"";
                        break;
                    }
                    // The location start and end cases accept null or non-LocationData payloads
                    // through as and ?., and show a missing point as "[empty]".
                    case DataChangeTypes.AssetLocationStartChanged: {
                        LocationData oldLoc = oldObj as LocationData;
                        LocationData newLoc = newObj as LocationData;
                        string oldStart = string.IsNullOrWhiteSpace(oldLoc?.StartPoint) ? "[empty]" : oldLoc.StartPoint;
                        string newStart = string.IsNullOrWhiteSpace(newLoc?.StartPoint) ? "[empty]" : newLoc.StartPoint;
                        description = e.PropertyName + " changed from \"" + oldStart + "\" to \"" + newStart + "\"" + where;
                        break;
                    }
                    case DataChangeTypes.AssetLocationEndChanged: {
                        LocationData oldLoc = oldObj as LocationData;
                        LocationData newLoc = newObj as LocationData;
                        string oldEnd = string.IsNullOrWhiteSpace(oldLoc?.EndPoint) ? "[empty]" : oldLoc.EndPoint;
                        string newEnd = string.IsNullOrWhiteSpace(newLoc?.EndPoint) ? "[empty]" : newLoc.EndPoint;
                        description = e.PropertyName + " changed from \"" + oldEnd + "\" to \"" + newEnd + "\"" + where;
                        break;
                    }
                    // Both payloads must be AssetData with MediaOptions set; otherwise the
                    // dereference throws and the description becomes empty.
                    case DataChangeTypes.AssetMediaOptionsCaptionsFile: {
                        oldText = string.IsNullOrEmpty(((AssetData)oldObj).MediaOptions.CaptionsFile) ? "[empty]" : ((AssetData)oldObj).MediaOptions.CaptionsFile;
                        newText = string.IsNullOrEmpty(((AssetData)newObj).MediaOptions.CaptionsFile) ? "[empty]" : ((AssetData)newObj).MediaOptions.CaptionsFile;
                        description = e.PropertyName + " changed from \"" + oldText + "\" to \"" + newText + "\"" + where;
                        break;
                    }
                    // A missing asset or MediaOptions counts as AutoPlay false, so a change from
                    // no options to disabled autoplay logs "False" to "False".
                    case DataChangeTypes.AssetMediaOptionsAutoplay: {
                        bool oldAuto = ((AssetData)oldObj)?.MediaOptions?.AutoPlay ?? false;
                        bool newAuto = ((AssetData)newObj)?.MediaOptions?.AutoPlay ?? false;
                        description = $"{e.PropertyName} changed from \"{oldAuto}\" to \"{newAuto}\"{where}";
                        break;
                    }
                    // Reads the same AssetData fields as the asset autoplay case and produces the
                    // same sentence shape.
                    case DataChangeTypes.PackageMediaOptionsAutoplay: {
                        bool oldAuto = ((AssetData)oldObj)?.MediaOptions?.AutoPlay ?? false;
                        bool newAuto = ((AssetData)newObj)?.MediaOptions?.AutoPlay ?? false;
                        description = $"{e.PropertyName} changed from \"{oldAuto}\" to \"{newAuto}\"{where}";
                        break;
                    }
                    // A missing side shows the width and height of a freshly constructed
                    // MediaOptions instead of failing.
                    case DataChangeTypes.AssetMediaOptionsDimensions: {
                        MediaOptions oldOpts = ((AssetData)oldObj)?.MediaOptions ?? new MediaOptions();
                        MediaOptions newOpts = ((AssetData)newObj)?.MediaOptions ?? new MediaOptions();
                        description = $"{e.PropertyName} dimensions changed from \"{oldOpts.Width} x {oldOpts.Height}\" to \"{newOpts.Width} x {newOpts.Height}\"{where}";
                        break;
                    }
                    case DataChangeTypes.StoryboardSequencerItemMoved: {
                        ChildElement ce = e.ModifiedObject as ChildElement;
                        if (ce != null)
                            description = ce.Name + " moved in " + e.PropertyName;
                        else
                            description = string.Empty;
                        break;
                    }
                    // Both sides must be strings: empty strings display as "[empty]", while a null
                    // or non-string on either side yields an empty description and the change is
                    // dropped.
                    case DataChangeTypes.PackageCommandLineChanged: {
                        string oldCmd = oldObj as string;
                        string newCmd = newObj as string;
                        if (oldCmd != null && newCmd != null) {
                            oldCmd = oldCmd.Length == 0 ? "[empty]" : oldCmd;
                            newCmd = newCmd.Length == 0 ? "[empty]" : newCmd;
                            description = "Command changed from \"" + oldCmd + "\" to \"" + newCmd + "\"";
                        }
                        else
                            description = string.Empty;
                        break;
                    }
                    case DataChangeTypes.PackageMediaOptionsChanged: {
                        description = BuildStandardPropertyChangeDescription(string.Empty, e.PropertyName, oldObj, newObj, where);
                        break;
                    }
                    // Same filename comparison as the asset filename case, worded for sequencer
                    // media; both payloads must be AssetData.
                    case DataChangeTypes.PackageMediaAssetChanged: {
                        oldText = string.IsNullOrEmpty(((AssetData)oldObj).Filename) ? "[empty]" : ((AssetData)oldObj).Filename;
                        newText = string.IsNullOrEmpty(((AssetData)newObj).Filename) ? "[empty]" : ((AssetData)newObj).Filename;
                        description = "Sequencer media filename changed from \"" + oldText + "\" to \"" + newText + "\"";
                        break;
                    }
                    // The purge count is the collection length, or 0 when NewData is not a
                    // StoryboardCollection; three purged storyboards log "3 storyboards purged".
                    case DataChangeTypes.ContentDatabasePurge: {
                        StoryboardCollection scPurged = newObj as StoryboardCollection;
                        int purgedCount = scPurged is null ? 0 : scPurged.Length;
                        description = string.Format("{0} storyboards purged", purgedCount);
                        break;
                    }
                    // The recovered count is the collection length minus one, so a collection of
                    // length 4 logs "3 storyboards recovered"; it is 0 when NewData is not a
                    // StoryboardCollection.
                    case DataChangeTypes.ContentDatabaseRecover: {
                        StoryboardCollection scRecovered = newObj as StoryboardCollection;
                        int recoveredCount = scRecovered is null ? 0 : scRecovered.Length - 1;
                        description = string.Format("{0} storyboards recovered", recoveredCount);
                        break;
                    }
                    // The map name is taken from NewData as a string for both added and deleted
                    // maps; any other payload leaves the name blank, but the entry is still
                    // logged.
                    case DataChangeTypes.ContentDatabaseMapAdded: {
                        description = "Lesson map added: " + ((newObj as string) ?? string.Empty);
                        break;
                    }
                    case DataChangeTypes.ContentDatabaseMapDeleted: {
                        description = "Lesson map deleted: " + ((newObj as string) ?? string.Empty);
                        break;
                    }
                    case DataChangeTypes.StoryboardsPasted: {
                        description = "Storyboards pasted.";
                        break;
                    }
                    // Values are shown raw through ToString, without FormatValue's truncation or
                    // "[empty]" markers, so a null value appears as empty quotes.
                    case DataChangeTypes.StoryboardElementPropertyChanged: {
                        ChildElement ce = e.ModifiedObject as ChildElement;
                        if (ce != null) {
                            string oldVal = oldObj is string? (string)oldObj : oldObj?.ToString();
                            string newVal = newObj is string? (string)newObj : newObj?.ToString();
                            description = $"{ce.Name} property: {e.PropertyName} changed from \"{oldVal}\" to \"{newVal}\"";
                        }
                        else
                            description = string.Empty;
                        break;
                    }
                    // Added and deleted canvas elements are read from NewData, not ModifiedObject;
                    // a non-element payload logs nothing.
                    case DataChangeTypes.CanvasElementAdded: {
                        ChildElement ce = newObj as ChildElement;
                        if (ce != null)
                            description = "Canvas element: \"" + ce.Name + "\" added.";
                        else
                            description = string.Empty;
                        break;
                    }
                    case DataChangeTypes.CanvasElementDeleted: {
                        ChildElement ce = newObj as ChildElement;
                        if (ce != null)
                            description = "Canvas element: \"" + ce.Name + "\" deleted.";
                        else
                            description = string.Empty;
                        break;
                    }
                    // The text starts with "Canvas Property changed." followed by the generic
                    // property sentence.
                    case DataChangeTypes.CanvasPropertyChanged: {
                        description = BuildStandardPropertyChangeDescription("Canvas Property changed.", e.PropertyName, oldObj, newObj, where);
                        break;
                    }
                    case DataChangeTypes.CanvasItemMoved: {
                        ChildElement ce = e.ModifiedObject as ChildElement;
                        if (ce != null)
                            description = "Canvas element: \"" + ce.Name + "\" moved in hierarchy.";
                        else
                            description = string.Empty;
                        break;
                    }
                    // Counts the moved elements by enumerating NewData; a payload of any other
                    // type counts as 0, and the entry is still logged.
                    case DataChangeTypes.CanvasElementsMoved: {
                        IEnumerable<CanvasElementChange> v = newObj as IEnumerable<CanvasElementChange>;
                        int count = v == null ? 0 : v.Count();
                        description = $"Canvas elements moved: {count}.";
                        break;
                    }
                    // Reads the "actionType" value from the old and new element and turns missing
                    // or whitespace values into "[empty]". When either side is not a ChildElement,
                    // a fixed "unhandled" text is logged, so the change is not dropped.
                    case DataChangeTypes.CanvasActionChanged: {
                        ChildElement oldCe = oldObj as ChildElement;
                        ChildElement newCe = newObj as ChildElement;
                        if (oldCe != null && newCe != null) {
                            string ceName = string.IsNullOrEmpty(oldCe.Name) ? "[unnamed]" : oldCe.Name;
                            string oldAct = oldCe.GetString("actionType", "[empty]");
                            string newAct = newCe.GetString("actionType", "[empty]");
                            oldAct = string.IsNullOrWhiteSpace(oldAct) ? "[empty]" : oldAct;
                            newAct = string.IsNullOrWhiteSpace(newAct) ? "[empty]" : newAct;
                            description = "Canvas actionType for " + ceName + " changed from \"" + oldAct + "\" to \"" + newAct + "\"";
                        }
                        else
                            description = "CanvasActionChanged unhandled.";
                        break;
                    }
                    // The four package cases need PackageData on both sides and otherwise log a
                    // non-empty "unhandled" text instead of dropping the change. The asset
                    // variants read Asset directly, so a package without an asset throws and
                    // empties the text.
                    case DataChangeTypes.PackageFolderChanged: {
                        PackageData oldPackage = oldObj as PackageData;
                        PackageData newPackage = newObj as PackageData;
                        if (oldPackage != null && newPackage != null) {
                            string oldFolder = string.IsNullOrWhiteSpace(oldPackage.FolderName) ? "[empty]" : oldPackage.FolderName;
                            string newFolder = string.IsNullOrWhiteSpace(newPackage.FolderName) ? "[empty]" : newPackage.FolderName;
                            description = e.PropertyName + " changed from \"" + oldFolder + "\" to \"" + newFolder + "\"" + where;
                        }
                        else
                            description = "PackageFolderChanged unhandled.";
                        break;
                    }
                    case DataChangeTypes.PackageAssetChanged: {
                        PackageData oldPackage = oldObj as PackageData;
                        PackageData newPackage = newObj as PackageData;
                        if (oldPackage != null && newPackage != null) {
                            string oldAsset = string.IsNullOrWhiteSpace(oldPackage.Asset.Filename) ? "[empty]" : oldPackage.Asset.Filename;
                            string newAsset = string.IsNullOrWhiteSpace(newPackage.Asset.Filename) ? "[empty]" : newPackage.Asset.Filename;
                            description = e.PropertyName + " asset changed from \"" + oldAsset + "\" to \"" + newAsset + "\"" + where;
                        }
                        else
                            description = "PackageAssetChanged unhandled.";
                        break;
                    }
                    case DataChangeTypes.PackageAssetDescriptionChanged: {
                        PackageData oldPackage = oldObj as PackageData;
                        PackageData newPackage = newObj as PackageData;
                        if (oldPackage != null && newPackage != null) {
                            string oldAssetDesc = string.IsNullOrWhiteSpace(oldPackage.Asset.Description) ? "[empty]" : oldPackage.Asset.Description;
                            string newAssetDesc = string.IsNullOrWhiteSpace(newPackage.Asset.Description) ? "[empty]" : newPackage.Asset.Description;
                            description = e.PropertyName + " asset description changed from \"" + oldAssetDesc + "\" to \"" + newAssetDesc + "\"" + where;
                        }
                        else
                            description = "PackageAssetDescriptionChanged unhandled.";
                        break;
                    }
                    case DataChangeTypes.PackageAssetSourceChanged: {
                        PackageData oldPackage = oldObj as PackageData;
                        PackageData newPackage = newObj as PackageData;
                        if (oldPackage != null && newPackage != null) {
                            string oldAssetSource = string.IsNullOrWhiteSpace(oldPackage.Asset.Source) ? "[empty]" : oldPackage.Asset.Source;
                            string newAssetSource = string.IsNullOrWhiteSpace(newPackage.Asset.Source) ? "[empty]" : newPackage.Asset.Source;
                            description = e.PropertyName + " asset source changed from \"" + oldAssetSource + "\" to \"" + newAssetSource + "\"" + where;
                        }
                        else
                            description = "PackageAssetSourceChanged unhandled.";
                        break;
                    }
                    // Heading changes need strings on both sides, and empty headings show as
                    // "[empty]"; otherwise the description is empty and nothing is logged.
                    case DataChangeTypes.StoryboardHeadingChanged: {
                        oldText = oldObj as string;
                        newText = newObj as string;
                        if (oldText != null && newText != null) {
                            oldText = oldText.Length == 0 ? "[empty]" : oldText;
                            newText = newText.Length == 0 ? "[empty]" : newText;
                            description = "Storyboard " + e.PropertyName + " changed from \"" + oldText + "\" to \"" + newText + "\"";
                        }
                        else
                            description = string.Empty;
                        break;
                    }
                    // Compares sequencer lengths to choose the wording: 3 items growing to 4 says
                    // "added new item", and any other result, including equal counts, says
                    // "removed item". Payloads that are not ChildElementCollections fall back to
                    // the generic property sentence.
                    case DataChangeTypes.LessonSequencerItemsTotal: {
                        ChildElementCollection oldSeq = oldObj as ChildElementCollection;
                        if (oldSeq != null) {
                            ChildElementCollection newSeq = newObj as ChildElementCollection;
                            if (newSeq != null) {
                                int oldCount = oldSeq.Length;
                                if (newSeq.Length > oldCount)
                                    description = "Lesson Sequencer: \"" + newSeq.Name + "\" changed. Sequencer: \"" + e.PropertyName + "\" added new item." + where;
                                else
                                    description = "Lesson Sequencer: \"" + newSeq.Name + "\" changed. Sequencer: \"" + e.PropertyName + "\" removed item." + where;
                            }
                            else
                                description = BuildStandardPropertyChangeDescription("Lesson Property changed.", e.PropertyName, oldObj, newObj, where);
                        }
                        else
                            description = BuildStandardPropertyChangeDescription("Lesson Property changed.", e.PropertyName, oldObj, newObj, where);
                        break;
                    }
                    // Change types without their own case are still logged, using their enum name
                    // in "Changed <name>.".
                    default:
                        description = string.Format("Changed {0}.", e.ChangeType);
                        break;
                }
            }
            catch {
                // An empty result makes AddPendingChangeLogEntry discard the change, so a failure
                // while formatting never reaches the log or the caller.
                description = string.Empty;
            }
        }

        /// <summary>
        /// Renders any value for the generic property sentence. Null and empty strings become
        /// "[empty]", strings and ToString output are cut at 200 characters, assets show their
        /// filename and a 60-character description, colors show their HTML string, and fonts show
        /// family, size, weight and style.
        /// </summary>
        private static string FormatValue(object value) {
            if (value == null) return "[empty]";
            string s = value as string;
            if (s != null) {
                if (s.Length == 0) return "[empty]";
                return TruncateString(s, 200);
            }
            AssetData asset = value as AssetData;
            if (asset != null) {
                string fn = string.IsNullOrWhiteSpace(asset.Filename) ? "[none]" : asset.Filename;
                // An asset with filename "a.png" and description "Logo" renders "Asset: a.png –
                // Logo"; a blank filename shows "[none]" and a blank description adds nothing.
                string d = string.IsNullOrWhiteSpace(asset.Description) ? string.Empty : " – " + TruncateString(asset.Description, 60);
                return $"Asset: {fn}{d}";
            }
            ColorData color = value as ColorData;
            if (color != null) {
                // Any exception while reading HTMLString becomes "Color [invalid]" instead of
                // emptying the whole description.
                try {
                    return $"Color {color.HTMLString}";
                } catch {
                    return "Color [invalid]";
                }
            }
            FontData font = value as FontData;
            if (font != null) {
                string name = string.IsNullOrWhiteSpace(font.FamilyName) ? "[default]" : font.FamilyName;
                string weight = font.FontWeight.ToString();
                string style = font.FontStyle.ToString();
                // The size uses the 0.# format, so 12 shows as "12pt" and 10.5 as "10.5pt"; a
                // blank family name shows "[default]".
                return string.Format("Font: {0}, {1:0.#}pt, {2}, {3}", name, font.EmSize, weight, style);
            }
            // Fallback: use ToString if meaningful
            string fallback = value.ToString();
            // A type whose ToString returns null or empty still shows "[empty]".
            if (string.IsNullOrEmpty(fallback)) return "[empty]";
            return TruncateString(fallback, 200);
        }

        /// <summary>
        /// Null and empty strings are returned as given; a 250-character string with limit 200
        /// becomes its first 200 characters plus one ellipsis character, 201 in all.
        /// </summary>
        private static string TruncateString(string s, int maxLength) {
            if (string.IsNullOrEmpty(s)) return s;
            if (s.Length <= maxLength) return s;
            return s.Substring(0, maxLength) + "…"; // add ellipsis for readability
        }

        private static string HighlightAddedText(string oldText, string newText) {
            if (string.IsNullOrEmpty(newText)) return newText ?? string.Empty;
            if (string.IsNullOrEmpty(oldText)) return "**" + newText + "**";

            int start = 0;
            while (start < oldText.Length && start < newText.Length && oldText[start] == newText[start]) start++;

            int end = 0;
            while (end < oldText.Length - start && end < newText.Length - start && oldText[oldText.Length - 1 - end] == newText[newText.Length - 1 - end]) end++;

            string prefix = newText.Substring(0, start);
            string middle = newText.Substring(start, newText.Length - start - end);
            string suffix = newText.Substring(newText.Length - end);

            if (string.IsNullOrEmpty(middle)) return newText;

            return prefix + "**" + middle + "**" + suffix;
        }

        /// <summary>
        /// Produces prefix, property, old and new values, then the parent suffix. For example,
        /// prefix "Canvas Property changed.", property Width, values 10 and 20 and parent " in
        /// Seq1" give: Canvas Property changed. Width changed from "10" to "20" in Seq1. A null or
        /// empty prefix adds nothing, and trailing spaces on a prefix are trimmed before one space
        /// is added.
        /// </summary>
        private static string BuildStandardPropertyChangeDescription(string changePrefix, string propertyName, object oldObj, object newObj, string parentInfo) {
            string prefix = string.IsNullOrEmpty(changePrefix) ? string.Empty : changePrefix.TrimEnd() + " ";

            // Special-case LocationData comparison (name or hyperlink changes)
            if (oldObj is LocationData || newObj is LocationData) {
                // When either side is LocationData, only the JumpPoint values are shown; a missing
                // location or blank JumpPoint appears as "[empty]".
                LocationData oldLoc = oldObj as LocationData;
                LocationData newLoc = newObj as LocationData;
                string oldName = string.IsNullOrWhiteSpace(oldLoc?.JumpPoint) ? "[empty]" : oldLoc.JumpPoint;
                string newName = string.IsNullOrWhiteSpace(newLoc?.JumpPoint) ? "[empty]" : newLoc.JumpPoint;
                return prefix + propertyName + " changed from \"" + oldName + "\" to \"" + newName + "\"" + parentInfo;
            }
            else {
                // All other values go through FormatValue, so long strings are truncated and nulls
                // appear as "[empty]".
                string oldText = FormatValue(oldObj);
                string newText = FormatValue(newObj);
                return prefix + propertyName + " changed from \"" + oldText + "\" to \"" + newText + "\"" + parentInfo;
            }
        }


        /// <summary>
        /// Writes the lesson's pending entries in one AppendLessonChangeLogs call and then drops
        /// them. When the lesson is null, the database or its ChangeLogs is missing, or the lesson
        /// id is blank, nothing is written and any entries stay buffered. A lesson with no list or
        /// an empty list also returns early.
        /// </summary>
        public static void FlushPendingChangeLogsForLesson(Lesson lesson) {
            if (lesson == null)
                return;

            ContentDatabase database = StateData.Database;
            if (database == null || database.ChangeLogs == null)
                return;

            string lessonId = lesson.LessonID ?? string.Empty;
            if (string.IsNullOrWhiteSpace(lessonId))
                return;

            if (!_pendingChangeLogs.TryGetValue(lessonId, out List<LessonChangeLogEntry> list) || list.Count == 0)
                return;

            // A failed append is shown in a message box rather than thrown, and the buffer is
            // still cleared afterwards, so those entries are not retried on the next flush.
            try {
                database.ChangeLogs.AppendLessonChangeLogs(lesson, list);
            }
            catch (Exception ex) {
                System.Windows.MessageBox.Show("Error modifying change logs.\n" + ex.Message);
            }

            _pendingChangeLogs.Remove(lessonId);
        }
    }
}
