/*
 * Turns the shared undo and redo history into user actions and readable descriptions. ProcessUndo
 * and ProcessRedo look at the top command of the static UndoRedoStack and may ask the user to
 * confirm when that command belongs to a storyboard other than the one open in StateData. They
 * then take the matching UndoDescription or RedoDescription, run the stack operation, and either
 * write a change-log entry or show a warning. The two description properties build their text by
 * testing, in a fixed order, the item's container panel, then its ChangeType, then the runtime
 * type of the stored value. GetControlCaption, GetChildElementTitle and GetStoryboard supply the
 * names, and for the restored value undo text mostly reads ChangedData while redo text mostly
 * reads OriginalData.
 */
using Impression.Components;
using Impression.Editors.DataEditors;
using Impression.Editors.DataEditors.UserControls;
using Impression.Persistence;
using ImpressionCanvas;
using ImpressionScribe.UndoRedo;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Windows;

namespace ImpressionScribe.UndoRedo
{
    /// <summary>
    /// Instances only carry the property-change event; the undo and redo work is done through
    /// static members, so every caller works on the one history held in UndoRedoStack.
    /// </summary>
    class UndoRedoProcessor : INotifyPropertyChanged
    {
        /// <summary>
        /// The single history read by ProcessUndo, ProcessRedo and both description properties.
        /// None of them keeps its own reference, so assigning a new stack to this public field
        /// switches all of them to it at once.
        /// </summary>
        public static UndoRedoStack<UndoRedoItem> UndoRedoStack = new UndoRedoStack<UndoRedoItem>();

        /// <summary>
        /// Instance event; the static members of this class do not raise it.
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Raises PropertyChanged for the named property on this instance. The null-conditional
        /// call makes it a no-op when nothing is subscribed.
        /// </summary>
        protected void NotifyPropertyChanged(string info)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(info));
        }

        /// <summary>
        /// Picks the label shown before the property name in the "Revert {caption} ({property})"
        /// texts. A layout control's caption is tried before a sequencer control's, and a caption
        /// that is null or whitespace falls through to the next test. Colons at either end are cut,
        /// so "Volume:" becomes "Volume". With no usable caption the item's PropertyName is used,
        /// and "Property" when that is blank.
        /// </summary>
        private static string GetControlCaption(UndoRedoItem undoRedoItem)
        {
            // The null-conditional means a null item fails both control tests instead of throwing,
            // and it then reaches the PropertyName fallback below.
            if (undoRedoItem?.Control is ILayoutControl && !string.IsNullOrWhiteSpace((undoRedoItem.Control as ILayoutControl).Caption))
            {
                return (undoRedoItem.Control as ILayoutControl).Caption.Trim(new[] { ':' });
            }
            else if (undoRedoItem?.Control is ISequencerControl && !string.IsNullOrWhiteSpace((undoRedoItem.Control as ISequencerControl).Caption))
            {
                return (undoRedoItem.Control as ISequencerControl).Caption.Trim(new[] { ':' });
            }
            else
            {
                // For a null item, undoRedoItem?.PropertyName is null, which counts as whitespace,
                // so "Property" is returned and the right-hand PropertyName read is never reached.
                return (string.IsNullOrWhiteSpace(undoRedoItem?.PropertyName)) ? "Property" : undoRedoItem.PropertyName;
            }
        }

        /// <summary>
        /// Undoes the top command of the shared history, asking first when it was recorded on a
        /// storyboard other than the open one. The description is captured before Undo runs because
        /// both read the top of UndoStack. A successful undo of a DataUpdateCommand is written to
        /// the change log with the undo flag set, and an unsuccessful one produces a warning box.
        /// </summary>
        public static void ProcessUndo()
        {
            // Stays null when the top command is not a DataUpdateCommand. In that case no prompt
            // is shown and Undo still runs, but no log entry is written even on success.
            DataUpdateCommand command = null;
            DataUpdateCommand cmd = UndoRedoStack.UndoStack.Peek() as DataUpdateCommand;
            if (cmd!=null)
            {
                command = cmd;
                // The prompt is only considered when the item, its storyboard and the open
                // StateData storyboard all exist and their SBID values differ. A change with no
                // storyboard, or one undone while no storyboard is open, goes straight through.
                if (command.Item?.Storyboard!=null && StateData.Storyboard!=null && command.Item.Storyboard.SBID != StateData.Storyboard.SBID)
                {
                    // Storyboard-level operations (paste, new, restore, delete, purge and move)
                    // skip the prompt even when the SBIDs differ. Every other change type recorded
                    // on a different storyboard needs the user's OK first.
                    if(command.Item.ChangeType != DataChangeTypes.PasteStoryboards &&
                        command.Item.ChangeType != DataChangeTypes.NewStoryboard &&
                        command.Item.ChangeType != DataChangeTypes.RestoreStoryboards &&
                        command.Item.ChangeType != DataChangeTypes.DeleteStoryboard &&
                        command.Item.ChangeType != DataChangeTypes.PurgeStoryboards &&
                        command.Item.ChangeType != DataChangeTypes.MoveStoryboard)
                    {
                        // Cancel abandons the whole request: nothing is undone, logged or shown
                        // after this.
                        if (MessageBox.Show("An Undo request was made on another Storyboard.  Select OK to accept this change.", "Undo Request", MessageBoxButton.OKCancel, MessageBoxImage.Question) == MessageBoxResult.Cancel)
                        {
                            return;
                        }
                    }
                }
            }
            
            // Read before Undo runs, so the text comes from the same top-of-stack command that
            // Undo is about to act on. Reading it afterwards would depend on what Undo left on
            // UndoStack.
            UndoRedoDescription undoRedoDescription = UndoDescription;
            // The stack reports success as a bool, and that result alone chooses between the
            // logging branch and the warning branch.
            bool successful = UndoRedoStack.Undo();

            // All four conditions must hold for logging. A null description, from an empty history
            // or a top command that is not a DataUpdateCommand, skips the log entry even though
            // the undo worked.
            if (successful && command != null && command.Item != null && undoRedoDescription != null)
            {
                // true marks this entry as an undo; ProcessRedo passes false for the same call.
                ChangeLogManager.AddUndoRedoLogEntry(command.Item, true, undoRedoDescription);
            }
            else if (!successful)
            {
                // Reached only when Undo returned false. A successful undo that missed one of the
                // logging conditions falls through both branches and does nothing more.
                System.Windows.MessageBox.Show(
                    "The undo command could not be completed. The command was kept in the undo history so you can try again after correcting the issue.",
                    "Undo Error",
                    System.Windows.MessageBoxButton.OK,
                    System.Windows.MessageBoxImage.Warning);
            }
        }

        /// <summary>
        /// Redo counterpart of ProcessUndo, working on RedoStack. It differs in two ways: every
        /// change made on another storyboard is confirmed, storyboard-level operations included,
        /// and the failure warning includes the change type and the command's FailureReason.
        /// </summary>
        public static void ProcessRedo()
        {
            DataUpdateCommand command = null;
            // Stays null when the top redo command is not a DataUpdateCommand. Then no prompt
            // appears, Redo still runs, and nothing is logged.
            DataUpdateCommand cmd = UndoRedoStack.RedoStack.Peek() as DataUpdateCommand;
            if (cmd != null)
            {
                command = cmd;
                // Same storyboard comparison as in ProcessUndo, but with no change-type exemption.
                // Redoing a storyboard paste or delete made on another storyboard therefore also
                // asks.
                if (command.Item?.Storyboard != null && StateData.Storyboard != null && command.Item.Storyboard.SBID != StateData.Storyboard.SBID)
                {
                    // Cancel returns before Redo is called, so the history is not touched by this
                    // method and nothing is logged.
                    if (MessageBox.Show("A Redo request was made on another Storyboard.  Select OK to accept this change.", "Redo Request", MessageBoxButton.OKCancel, MessageBoxImage.Question) == MessageBoxResult.Cancel)
                    {
                        return;
                    }
                }
            }

            // Captured before Redo so that the logged text describes the command about to be
            // redone rather than whatever RedoStack holds afterwards.
            UndoRedoDescription undoRedoDescription = RedoDescription;            
            bool successful = UndoRedoStack.Redo();

            // Logging needs a successful redo of a DataUpdateCommand that carries an item, plus a
            // non-null description.
            if (successful && command != null && command.Item != null && undoRedoDescription != null)
            {
                // false marks the log entry as a redo.
                ChangeLogManager.AddUndoRedoLogEntry(command.Item, false, undoRedoDescription);
            }
            else if (!successful)
            {
                // When command or its item is null, the change line ends empty because
                // concatenating a null ChangeType adds nothing. The reason line falls back to the
                // fixed text whenever FailureReason is null, including for a non-null command.
                // Example: a DataUpdateCommand with a null FailureReason shows that fixed text.
                string message =
                    "The redo command could not be completed. The command was kept in the redo history so you can try again after correcting the issue.\n\n" +
                    "Change: " + command?.Item?.ChangeType + "\n" +
                    "Reason: " + (command?.FailureReason ?? "No command was available to redo.");

                // Shown only on failure. A successful redo that misses a logging condition shows
                // nothing.
                System.Windows.MessageBox.Show(
                    message,
                    "Redo Error",
                    System.Windows.MessageBoxButton.OK,
                    System.Windows.MessageBoxImage.Warning);
            }
        }



        /// <summary>
        /// Builds the text for the command on top of UndoStack, and ProcessUndo passes that text to
        /// the change log. It returns null when the history is empty or the top command is not a
        /// DataUpdateCommand. Otherwise the first constructor argument carries the storyboard
        /// label, and Action and ChangedData are filled by the first matching branch below. A
        /// branch that assigns neither leaves the values produced by the constructor call.
        /// </summary>
        public static UndoRedoDescription UndoDescription
        {
            get
            {
                UndoRedoDescription undoRedoDescription = null;

                try
                {
                    // An empty history yields null, and callers must allow for that; ProcessUndo
                    // then skips logging.
                    if (UndoRedoStack.UndoCount == 0)
                    {
                        return undoRedoDescription;
                    }

                    // A top command that is not a DataUpdateCommand skips every branch and leaves
                    // the result null.
                    DataUpdateCommand command = UndoRedoStack.UndoStack.Peek() as DataUpdateCommand;
                    if (command != null)
                    {
                        // Every branch below reads this one item: its container, change type,
                        // property name, control and stored values.
                        UndoRedoItem undo = command.Item;

                        // Without a storyboard the description is built from three empty strings,
                        // so changes not tied to a storyboard carry no label.
                        if (undo.Storyboard == null)
                        {
                            undoRedoDescription = new UndoRedoDescription("", "", "");
                        }
                        else
                        {
                            // Storyboard label: "Identifier : Title" when an identifier exists,
                            // otherwise just the title, or "[Unknown]" when the title is null.
                            // Example: identifier "S12" with title "Welcome" gives "S12 :
                            // Welcome", while an empty identifier with the same title gives
                            // "Welcome".
                            string sb = !string.IsNullOrEmpty(undo.Storyboard?.Identifier ?? "") ? undo.Storyboard.Identifier + " : " + undo.Storyboard.Title : (undo.Storyboard?.Title ?? "[Unknown]");

                            // The storyboard is non-null in this branch, so the first argument is
                            // the label, or an empty string when the label itself came out empty.
                            undoRedoDescription = new UndoRedoDescription(undo.Storyboard != null ? (!string.IsNullOrEmpty(sb) ? sb : "") : "", "", "");
                        }




                        // Branch order matters. The two panel checks run before any ChangeType
                        // test, so a change made in the remediation panel or the common properties
                        // panel is worded by panel rules whatever its ChangeType. Only when
                        // neither panel matches do the ChangeType branches apply, and after them
                        // the tests on the value's own type.
                        if (undo.ControlContainer is RemediationAndFeedbackPanel)
                        {
                            string propName = string.Empty;

                            // Property names are matched case-insensitively through ToLower, and a
                            // name that is not listed gets the label "Unknown". A null
                            // PropertyName throws here and ends in the catch block's generic text.
                            switch (undo.PropertyName.ToLower())
                            {
                                case "isassessment":
                                    propName = "Is assessment question";
                                    break;
                                case "remediationrange":
                                    propName = "Remediation";
                                    break;
                                case "remedmessagecorrect":
                                    propName = "Correct feedback";
                                    break;
                                case "remednarrationcorrect":
                                    propName = "Correct feedback narration";
                                    break;
                                case "remedmessageincorrect":
                                    propName = "Incorrect feedback";
                                    break;
                                case "remednarrationincorrect":
                                    propName = "Incorrect feedback narration";
                                    break;
                                case "remediationtype":
                                    propName = "Remediation and feedback options";
                                    break;
                                case "remedmessagesomecorrect":
                                    propName = "Some correct";
                                    break;
                                case "remednarrationsomecorrect":
                                    propName = "Some correct narration";
                                    break;
                                default:
                                    propName = "Unknown";
                                    break;
                            }


                            // The Action is built from the friendly label before the value is
                            // examined, so it is set even when the value matches none of the cases
                            // below.
                            undoRedoDescription.Action = string.Format("Revert \"{0}\" back to: ", propName);



                            // The value restored by the undo is read from ChangedData. A bool
                            // becomes "True" or "False" through bool.ToString; comparing it with
                            // true does not alter it.
                            switch (undo.ChangedData)
                            {
                                case bool d:
                                    undoRedoDescription.ChangedData = (d==true).ToString();
                                    break;
                                default:
                                    // Strings are compared in lower case against
                                    // semicolon-terminated part names and shown as plain words.
                                    if (undo.ChangedData is string changedText)
                                    {
                                        switch (changedText.ToLower())
                                        {
                                            // All four spellings of the two parts together, in
                                            // either order and with or without the space, read as
                                            // both parts.
                                            case "storyboard range; custom messages;":
                                            case "custom messages; storyboard range;":
                                            case "storyboard range;custom messages;":
                                            case "custom messages;storyboard range;":
                                                undoRedoDescription.ChangedData = "feedback and remediation";
                                                break;
                                            // With only the range part left, the wording depends
                                            // on the previous value in OriginalData. Example:
                                            // OriginalData "Storyboard range; custom messages;"
                                            // lowers to the combined form and gives "feedback".
                                            // Anything else, including a null OriginalData that
                                            // becomes an empty string, gives "remediation". Only
                                            // the spaced, range-first combined form is recognised
                                            // in this inner test.
                                            case "storyboard range;":
                                                switch (undo?.OriginalData?.ToString()?.ToLower() ?? string.Empty)
                                                {
                                                    case "storyboard range; custom messages;":
                                                        undoRedoDescription.ChangedData = "feedback";
                                                        break;
                                                    case "custom messages;":
                                                    default:
                                                        undoRedoDescription.ChangedData = "remediation";
                                                        break;
                                                }
                                                break;
                                            // Converse of the range-only case: coming from the
                                            // spaced combined form the text is "remediation", and
                                            // from anything else it is "feedback".
                                            case "custom messages;":
                                                switch (undo?.OriginalData?.ToString()?.ToLower() ?? string.Empty)
                                                {
                                                    case "storyboard range; custom messages;":
                                                        undoRedoDescription.ChangedData = "remediation";
                                                        break;
                                                    case "custom messages;":
                                                    default:
                                                        undoRedoDescription.ChangedData = "feedback";
                                                        break;
                                                }
                                                break;
                                            default:
                                                // Any other string is shown as it is. For the
                                                // remediation type property a blank value reads
                                                // "None"; for every other property it reads
                                                // "[EMPTY]". The PropertyName is lowered again here,
                                                // so it is compared the same way as in the label
                                                // switch.
                                                if (undo.PropertyName.ToLower() =="remediationtype")
                                                {
                                                    undoRedoDescription.ChangedData = string.IsNullOrWhiteSpace(undo.ChangedData as string) ? "None" : undo.ChangedData as string;
                                                }
                                                else
                                                {
                                                    undoRedoDescription.ChangedData = string.IsNullOrWhiteSpace(undo.ChangedData as string) ? "[EMPTY]" : undo.ChangedData as string;
                                                }
                                                
                                                break;
                                        }
                                    }
                                    else if (undo.ChangedData is AssetData asset)
                                    {
                                        // Asset values show their file name, or "[EMPTY]" when the
                                        // name is null or empty.
                                        undoRedoDescription.ChangedData = undo.ChangedData != null && !string.IsNullOrEmpty(asset.Filename) ? asset.Filename : "[EMPTY]";
                                    }
                                    else if (undo.ChangedData is LocationData location)
                                    {
                                        // Location values show the titles of both ends'
                                        // storyboards, each looked up by ID in the loaded lesson.
                                        // Example: ends resolving to "Intro" and "Quiz" give
                                        // "From: Intro | To Quiz", and an end for which
                                        // GetStoryboard returns null shows "(NONE)". Any other
                                        // value type leaves ChangedData as constructed.
                                        Storyboard startStoryboard = GetStoryboard(location.StartPoint);
                                        Storyboard endStoryboard = GetStoryboard(location.EndPoint);
                                        string startTitle = startStoryboard != null ? startStoryboard.Title : "(NONE)";
                                        string endTitle = endStoryboard != null ? endStoryboard.Title : "(NONE)";
                                        undoRedoDescription.ChangedData = string.Format("From: {0} | To {1}", startTitle, endTitle);
                                    }
                                    break;
                            }
                        }
                        else if (undo.ControlContainer is CommonPropertiesPanel)
                        {
                            // Each common-panel property gets its own Action text, matched on the
                            // lowered PropertyName. An unlisted name falls to the generic "Revert
                            // back to: " with the value's ToString, or an empty string when the
                            // value is null.
                            switch (undo.PropertyName.ToLower())
                            {
                                case "classification":
                                    undoRedoDescription.Action = "Revert Clasification back to: ";
                                    // Text properties are shown through ToString, with "[EMPTY]"
                                    // for a null or empty value.
                                    undoRedoDescription.ChangedData = string.IsNullOrEmpty(undo.ChangedData?.ToString()) ? "[EMPTY]" : undo.ChangedData.ToString();
                                    break;
                                case "studenttext":
                                    undoRedoDescription.Action = "Revert Student Text back to: ";
                                    undoRedoDescription.ChangedData = string.IsNullOrEmpty(undo.ChangedData?.ToString()) ? "[EMPTY]" : undo.ChangedData.ToString();
                                    break;
                                case "studentdirections":
                                    undoRedoDescription.Action = "Revert Student Directions back to: ";
                                    undoRedoDescription.ChangedData = string.IsNullOrEmpty(undo.ChangedData?.ToString()) ? "[EMPTY]" : undo.ChangedData.ToString();
                                    break;
                                case "narrationfile":
                                    undoRedoDescription.Action = "Revert Narration File back to: ";
                                    // The narration file shows the asset's file name. A value that
                                    // is not AssetData, null included, reads "[EMPTY]", the same
                                    // as an empty file name.
                                    undoRedoDescription.ChangedData = undo.ChangedData is AssetData ad ? (string.IsNullOrEmpty(ad.Filename) ? "[EMPTY]" : ad.Filename) : "[EMPTY]";
                                    break;
                                case "autoadvancewhen":
                                    undoRedoDescription.Action = "Revert Auto-advance back to: ";
                                    // A value that is not a bool, null included, is shown as
                                    // "false" rather than left blank.
                                    undoRedoDescription.ChangedData = undo.ChangedData is bool b ? b.ToString() : "false";
                                    break;
                                case "nextbuttonenabled":
                                    undoRedoDescription.Action = "Revert Next Button Enabled back to: ";
                                    string nextButtonSetting = "[EMPTY]";
                                    // Button settings are matched as lowered keywords ending in a
                                    // semicolon. Example: "WhenComplete;" lowers to
                                    // "whencomplete;" and shows "Enabled When Complete". A null
                                    // value becomes an empty string and, like any unlisted
                                    // keyword, keeps "[EMPTY]".
                                    switch (undo.ChangedData?.ToString().ToLower()??string.Empty)
                                    {
                                        case "always;":
                                            nextButtonSetting = "Always Enabled";
                                            break;
                                        case "never;":
                                            nextButtonSetting = "Never Enabled";
                                            break;
                                        case "whencomplete;":
                                            nextButtonSetting = "Enabled When Complete";
                                            break;
                                    }
                                    undoRedoDescription.ChangedData = nextButtonSetting;
                                    break;
                                case "backbuttonenabled":
                                    undoRedoDescription.Action = "Revert Back Button Enabled back to: ";
                                    string backButtonSetting = "[EMPTY]";
                                    // Same keyword mapping as for the next button, applied to the
                                    // back button setting.
                                    switch (undo.ChangedData?.ToString().ToLower() ?? string.Empty)
                                    {
                                        case "always;":
                                            backButtonSetting = "Always Enabled";
                                            break;
                                        case "never;":
                                            backButtonSetting = "Never Enabled";
                                            break;
                                        case "whencomplete;":
                                            backButtonSetting = "Enabled When Complete";
                                            break;
                                    }
                                    undoRedoDescription.ChangedData = backButtonSetting;
                                    break;
                                default:
                                    undoRedoDescription.Action = "Revert back to: ";
                                    undoRedoDescription.ChangedData = undo.ChangedData?.ToString() ?? string.Empty;
                                    break;
                            }
                        }
                        else if (undo.ChangeType == DataChangeTypes.NewLessonDataChange)
                        {
                            // Lesson-wide updates get a fixed Action and keep the ChangedData
                            // produced by the constructor.
                            undoRedoDescription.Action = "Undo update Lesson.";
                        }
                        else if (undo.ChangeType == DataChangeTypes.UpdateStoryboardData)
                        {
                            undoRedoDescription.Action = string.Format("Undo change Storyboard: ", undo.PropertyName);
                            // A Storyboard value is named by its title; any other value shows
                            // "[Unknown]".
                            undoRedoDescription.ChangedData = undo.ChangedData is Storyboard sb ? sb.Title : "[Unknown]";
                        }
                        else if (undo.ChangeType == DataChangeTypes.IdentifierTitleChange)
                        {
                            // Only a PropertyName of "title", in any letter case, is worded as a
                            // title change; every other name is worded as an identifier change. A
                            // null PropertyName throws and lands in the catch block.
                            undoRedoDescription.Action = string.Format("Undo {0} change", undo.PropertyName.ToLower() == "title" ? "Storyboard Title" : "Storyboard Identifier");
                        // The undo text runs from ChangedData to OriginalData. ChangedData shows
                        // "[Empty]" when null or empty, and OriginalData shows "[Empty]" when its
                        // text is empty. Example: ChangedData "Intro" with OriginalData "Welcome"
                        // gives "From: Intro To: Welcome". RedoDescription prints the pair the
                        // other way round.
                        undoRedoDescription.ChangedData = string.Format("From: {0} To: {1}", string.IsNullOrEmpty(undo.ChangedData?.ToString())? "[Empty]" : undo.ChangedData.ToString(), string.IsNullOrEmpty(undo.OriginalData.ToString())? "[Empty]" : undo.OriginalData.ToString());
                        }
                        else if (undo.ChangeType == DataChangeTypes.DeleteStoryboard)
                        {
                            // Named after the storyboard being restored. With no storyboard on the
                            // item, the Action is "Undo " followed by the PropertyName.
                            undoRedoDescription.Action = undo.Storyboard == null ? ("Undo " + undo.PropertyName) : string.Format("Undelete Storyboard: {0}", undo.Storyboard.Title);
                            undoRedoDescription.ChangedData = "";
                        }
                        else if (undo.ChangeType == DataChangeTypes.MoveStoryboard)
                        {
                            // A move uses the same fallback as a delete when the item has no
                            // storyboard, and ChangedData is cleared.
                            undoRedoDescription.Action = undo.Storyboard == null ? ("Undo " + undo.PropertyName) : string.Format("Undo move Storyboard: {0}", undo.Storyboard.Title);
                            undoRedoDescription.ChangedData = "";
                        }
                        else if (undo.ChangeType == DataChangeTypes.SeqFileChange)
                        {
                            undoRedoDescription.Action = "Undo Sequencer media file change.";
                            undoRedoDescription.ChangedData = "";
                        }
                        else if (undo.ChangeType == DataChangeTypes.PurgeStoryboards)
                        {
                            StoryboardCollection purged = undo.ChangedData as StoryboardCollection;
                            // The count is taken with LINQ Count over the StoryboardCollection
                            // held in ChangedData. Example: three purged storyboards give "Undo
                            // Purge 3 deleted storyboards".
                            undoRedoDescription.Action = string.Format("Undo Purge {0} deleted storyboards", purged.Count());
                        }
                        else if (undo.ChangeType == DataChangeTypes.NewStoryboard)
                        {
                            Storyboard sb = undo.Storyboard;
                            // The identifier is wrapped in braces after the title. Example: title
                            // "Quiz" with identifier "Q1" gives "Undo Add Quiz {Q1}". Without an
                            // identifier the Action is "Undo Add Quiz " with a trailing space, and
                            // a null storyboard shows "[Unknown]".
                            undoRedoDescription.Action = string.Format("Undo Add {0} {1}", sb?.Title ?? "[Unknown]", string.IsNullOrEmpty(sb?.Identifier) ? "" : "{" + sb.Identifier + "}");
                        }
                        else if (undo.ChangeType == DataChangeTypes.PasteStoryboards)
                        {
                            undoRedoDescription.Action = "Undo Paste storyboard(s)";
                        }
                        else if (undo.ChangeType == DataChangeTypes.CanvasElementOrderChange)
                        {
                            undoRedoDescription.Action = "Undo Canvas Element order change";
                            // The element name comes from PPC when it is a ChildElement. The
                            // pattern is tested twice, once to see whether the name is empty and
                            // once to read it, so a missing element and an element with an empty
                            // name both show "[Unknown]". Example: an element named "Logo" gives "
                            // ( Logo )".
                            undoRedoDescription.ChangedData = string.Format(" ( {0} )", string.IsNullOrEmpty(undo?.PPC as ChildElement is ChildElement ce ? ce.Name : "[Unknown]") ? "[Unknown]" : (undo?.PPC as ChildElement is ChildElement names ? names.Name : "[Unknown]"));
                        }
                        else if (undo.ChangeType == DataChangeTypes.BulkCanvasMove)
                        {
                            // The number of moved elements is the count of the CanvasElementChange
                            // sequence in OriginalData, or 0 when it holds something else.
                            // Example: 3 moves give "Undo Move 3 Canvas Elements", 1 gives "Undo
                            // Move 1 Canvas Element", and 0 takes the plural form.
                            int moveCount = undo.OriginalData is IEnumerable<CanvasElementChange> moves ? moves.Count() : 0;
                            undoRedoDescription.Action = string.Format("Undo Move {0} Canvas Element{1}", moveCount, moveCount == 1 ? "" : "s");
                        }
                        else if (undo.ChangeType == DataChangeTypes.CanvasElementChange)
                        {
                            undoRedoDescription.Action = "Undo Canvas Element change";
                            // Uses the same two-pass name lookup on PPC, followed by the property
                            // name. Example: element "Logo" and property "Width" give " (Name
                            // Logo) [Property: Width]".
                            undoRedoDescription.ChangedData = string.Format(" (Name {0}) [Property: {1}]", string.IsNullOrEmpty(undo?.PPC as ChildElement is ChildElement nameCmd ? nameCmd.Name : "[Unknown]") ? "[Unknown]" : (undo?.PPC as ChildElement is ChildElement n ? n.Name : "[Unknown]"), undo.PropertyName);
                        }
                        else if (undo.ChangeType == DataChangeTypes.AddToCanvas)
                        {
                            undoRedoDescription.Action = "Undo Add Canvas Element";
                            // For an added element the name is read from OriginalData instead of
                            // PPC, using the same two-pass test.
                            undoRedoDescription.ChangedData = string.Format(" ( {0} )", string.IsNullOrEmpty(undo?.OriginalData as ChildElement is ChildElement names ? names.Name : "[Unknown]") ? "[Unknown]" : (undo?.OriginalData as ChildElement is ChildElement n ? n.Name : "[Unknown]"));
                        }
                        else if (undo.ChangeType == DataChangeTypes.DeleteCanvasElement)
                        {
                            undoRedoDescription.Action = "Undo Delete Canvas Element";
                            // For a deleted element the name is read from ChangedData.
                            undoRedoDescription.ChangedData = string.Format(" ( {0} )", string.IsNullOrEmpty(undo?.ChangedData as ChildElement is ChildElement ce ? ce.Name : "[Unknown]") ? "[Unknown]" : (undo?.ChangedData as ChildElement is ChildElement names ? names.Name : "[Unknown]"));
                        }
                        else if (undo.ChangeType == DataChangeTypes.CanvasElementDataChange)
                        {
                            undoRedoDescription.Action = "Undo Canvas Element Data change";
                            // Data changes name the element held in PPC, the same way order
                            // changes do.
                            undoRedoDescription.ChangedData = string.Format(" ( {0} )", string.IsNullOrEmpty(undo?.PPC as ChildElement is ChildElement ch ? ch.Name : "[Unknown]") ? "[Unknown]" : (undo?.PPC as ChildElement is ChildElement names ? names.Name : "[Unknown]"));
                        }
                        else if (undo.ChangeType == DataChangeTypes.ChildElementActionChange)
                        {
                            undoRedoDescription.Action = "Undo Change Canvas Element Action:";
                            // Both ends show the element's "ActionType" entry, read with GetString
                            // using "(None)" as its second argument. A value that is not a
                            // ChildElement reads "(None)" directly. The text runs from
                            // ChangedData's action to OriginalData's.
                            undoRedoDescription.ChangedData = string.Format("From: {0} To: {1}", (undo?.ChangedData as ChildElement is ChildElement cm ? cm.GetString("ActionType", "(None)") : "(None)"), (undo?.OriginalData as ChildElement is ChildElement ct ? ct.GetString("ActionType", "(None)") : "(None)"));
                        }
                        else if (undo.ChangeType == DataChangeTypes.LessonDataChange)
                        {
                            undoRedoDescription.Action = "Undo Lesson Data change";
                            // Lesson data changes only name the property; the value itself is not
                            // shown.
                            undoRedoDescription.ChangedData = "Property name : " + undo?.PropertyName;
                        }
                        else if (undo.ChangeType == DataChangeTypes.PackageFolderChange)
                        {
                            // Package changes fill in the text only when ChangedData is
                            // PackageData. Otherwise Action and ChangedData keep the values from
                            // the constructor.
                            if (undo.ChangedData is PackageData pdfolc)
                            {
                                // GetControlCaption supplies the caption of the edited control,
                                // and the raw PropertyName follows in brackets. Example: caption
                                // "Package:" with property "Folder" gives "Revert Package (Folder)
                                // Package folder back to: ".
                                undoRedoDescription.Action = string.Format("Revert {0} ({1}) Package folder back to: ", GetControlCaption(undo), undo.PropertyName);
                                undoRedoDescription.ChangedData = undo.ChangedData != null && !string.IsNullOrEmpty(pdfolc.FolderName) ? pdfolc.FolderName : "[EMPTY]";
                            }
                        }
                        else if (undo.ChangeType == DataChangeTypes.PackageFileChange)
                        {
                            if (undo.ChangedData is PackageData pdfilc)
                            {
                                undoRedoDescription.Action = string.Format("Revert {0} ({1}) File back to: ", GetControlCaption(undo), undo.PropertyName);
                                // File, description and source changes each show one field of the
                                // package's Asset, with "[EMPTY]" when that field is null or
                                // empty.
                                undoRedoDescription.ChangedData = !string.IsNullOrEmpty(pdfilc.Asset.Filename) ? pdfilc.Asset.Filename : "[EMPTY]";
                            }
                        }
                        else if (undo.ChangeType == DataChangeTypes.PackageFileDescriptionChange)
                        {
                            if (undo.ChangedData is PackageData pdfilc)
                            {
                                undoRedoDescription.Action = string.Format("Revert {0} ({1}) File Description back to: ", GetControlCaption(undo), undo.PropertyName);
                                undoRedoDescription.ChangedData = !string.IsNullOrEmpty(pdfilc.Asset.Description) ? pdfilc.Asset.Description : "[EMPTY]";
                            }
                        }
                        else if (undo.ChangeType == DataChangeTypes.PackageFileSourceChange)
                        {
                            if (undo.ChangedData is PackageData pdfilc)
                            {
                                undoRedoDescription.Action = string.Format("Revert {0} ({1}) File Source back to: ", GetControlCaption(undo), undo.PropertyName);
                                undoRedoDescription.ChangedData = !string.IsNullOrEmpty(pdfilc.Asset.Source) ? pdfilc.Asset.Source : "[EMPTY]";
                            }
                        }
                        else if (undo.ChangeType == DataChangeTypes.CommonDataChange)
                        {
                            undoRedoDescription.Action = "Undo Common Data change";
                            undoRedoDescription.ChangedData = "Property name : " + undo?.PropertyName;
                        }
                        else if (undo.ChangeType == DataChangeTypes.AddMap)
                        {
                            undoRedoDescription.Action = "Undo add Lesson Map";
                            undoRedoDescription.ChangedData = "Map name : " + (undo?.PropertyName ?? "[unknown]");
                        }
                        else if (undo.ChangeType == DataChangeTypes.DeleteMap)
                        {
                            undoRedoDescription.Action = "Undo delete Lesson Map";
                            undoRedoDescription.ChangedData = "Map name : " + (undo?.PropertyName ?? "[unknown]");
                        } 
                        else if (undo.ChangedData is string str)
                        {
                            // From this point the ChangeType-specific branches are finished and
                            // the value's own type chooses the wording. Type patterns never match
                            // null, so a null ChangedData passes every test here and below and
                            // keeps the constructed text. A type change on a child element gets
                            // the word "Type" in its Action.
                            if (undo.ChangeType == DataChangeTypes.ChildElementTypeChange)
                            {
                                // Both string forms show "[EMPTY]" for an empty string.
                                undoRedoDescription.Action = string.Format("Revert {0} ({1}) Type back to: ", GetControlCaption(undo), undo.PropertyName);
                                undoRedoDescription.ChangedData = string.IsNullOrEmpty(str) ? "[EMPTY]" : str;
                            }
                            else
                            {
                                undoRedoDescription.Action = string.Format("Revert {0} ({1}) back to: ", GetControlCaption(undo), undo.PropertyName);
                                undoRedoDescription.ChangedData = string.IsNullOrEmpty(str) ? "[EMPTY]" : str;
                            }
                        }
                        else if (undo.ChangedData is AssetData ad)
                        {
                            // Asset values are described by the field that the ChangeType names:
                            // description, notes (read from the asset's Source), captions file,
                            // autoplay, loop or dimensions. Any other change type shows the file
                            // name.
                            if (undo.ChangeType == DataChangeTypes.StoryboardFileDescriptionChange)
                            {
                                undoRedoDescription.Action = string.Format("Revert {0} ({1}) Description back to: ", GetControlCaption(undo), undo.PropertyName);
                                undoRedoDescription.ChangedData = undo.ChangedData != null && !string.IsNullOrEmpty(ad.Description) ? ad.Description : "[EMPTY]";
                            }
                            else if (undo.ChangeType == DataChangeTypes.StoryboardFileNotesChange)
                            {
                                undoRedoDescription.Action = string.Format("Revert {0} ({1}) Notes back to: ", GetControlCaption(undo), undo.PropertyName);
                                undoRedoDescription.ChangedData = undo.ChangedData != null && !string.IsNullOrEmpty(ad.Source) ? ad.Source : "[EMPTY]";
                            }
                            else if (undo.ChangeType == DataChangeTypes.StoryboardCaptionsFileChange)
                            {
                                undoRedoDescription.Action = string.Format("Revert {0} ({1}) Captions back to: ", GetControlCaption(undo), undo.PropertyName);
                                // Captions, autoplay and loop need MediaOptions. Without it,
                                // captions read "[EMPTY]" and the two flags read "false".
                                undoRedoDescription.ChangedData = undo.ChangedData != null && ad.MediaOptions != null && !string.IsNullOrEmpty(ad.MediaOptions.CaptionsFile) ? (ad.MediaOptions.CaptionsFile) : "[EMPTY]";
                            }
                            else if (undo.ChangeType == DataChangeTypes.NarrationAutoplayChange)
                            {
                                undoRedoDescription.Action = string.Format("Revert {0} ({1}) Autoplay back to: ", GetControlCaption(undo), undo.PropertyName);
                                undoRedoDescription.ChangedData = undo.ChangedData != null && ad.MediaOptions != null ? ad.MediaOptions.AutoPlay.ToString() : "false";
                            }
                            else if (undo.ChangeType == DataChangeTypes.NarrationLoopChange)
                            {
                                undoRedoDescription.Action = string.Format("Revert {0} ({1}) Loop back to: ", GetControlCaption(undo), undo.PropertyName);
                                undoRedoDescription.ChangedData = undo.ChangedData != null && ad.MediaOptions != null ? ad.MediaOptions.Loop.ToString() : "false";
                            }
                            else if (undo.ChangeType == DataChangeTypes.AssetSizeChange)
                            {
                                undoRedoDescription.Action = string.Format("Revert {0} ({1}) dimensions back to: ", GetControlCaption(undo), undo.PropertyName);
                                // Dimensions read "Width x Height" from MediaOptions. Example: 640
                                // and 480 give "640 x 480"; without MediaOptions the text is "0 x
                                // 0".
                                undoRedoDescription.ChangedData = ad.MediaOptions != null ? string.Format("{0} x {1}", ad.MediaOptions.Width, ad.MediaOptions.Height) : "0 x 0";
                            }
                            else
                            {
                                undoRedoDescription.Action = string.Format("Revert {0} ({1}) back to: ", GetControlCaption(undo), undo.PropertyName);
                                undoRedoDescription.ChangedData = undo.ChangedData != null && !string.IsNullOrEmpty(ad.Filename) ? ad.Filename : "[EMPTY]";
                            }
                        }
                        else
                        {
                            // The remaining value types are chosen by pattern matching on
                            // ChangedData. A type that has no case here leaves Action and
                            // ChangedData as constructed.
                            switch (undo.ChangedData)
                            {
                                case bool boolVal:
                                    undoRedoDescription.Action = string.Format("Revert {0} ({1}) back to: ", GetControlCaption(undo), undo.PropertyName);
                                    undoRedoDescription.ChangedData = boolVal.ToString();
                                    break;
                                case ChildElementData ce:
                                    {
                                        undoRedoDescription.Action = string.Format("Revert {0} ({1}) back to: ", GetControlCaption(undo), undo.PropertyName);
                                        // A ChildElementData value is shown as the name of the
                                        // child element in the item's storyboard whose ID equals
                                        // its TargetID. An empty TargetID or a failed lookup shows
                                        // "[NONE]".
                                        undoRedoDescription.ChangedData = string.IsNullOrEmpty(ce.TargetID) ? "[NONE]" : GetChildElementTitle(undo.Storyboard, ce.TargetID);
                                    }
                                    break;
                                case ColorData cd:
                                    undoRedoDescription.Action = string.Format("Revert {0} ({1}) back to: ", GetControlCaption(undo), undo.PropertyName);
                                    // Colours are shown by their HTMLString exactly as stored.
                                    undoRedoDescription.ChangedData = cd.HTMLString;
                                    break;
                                case FontData fd:
                                    undoRedoDescription.Action = string.Format("Revert {0} ({1}) back to: ", GetControlCaption(undo), undo.PropertyName);
                                    // Font text reads "Family[ Style][ Weight] Sizept Colour".
                                    // Style and weight are left out when their string forms equal
                                    // the Normal values. Example: "Arial", italic, bold, size 12
                                    // give "Arial Italic Bold 12pt " followed by the colour's hex
                                    // string; with normal style and weight the text is "Arial 12pt
                                    // " and the colour.
                                    undoRedoDescription.ChangedData = string.Format("{0}{1}{2} {3}pt {4}", fd.FamilyName,
                                        fd.FontStyle.ToString() == FontStyles.Normal.ToString() ? "" : " " + fd.FontStyle.ToString(),
                                        fd.FontWeight.ToString() == FontWeights.Normal.ToString() ? "" : " " + fd.FontWeight.ToString(),
                                        fd.EmSize,
                                        fd.FontColor.ToHexString());
                                    break;
                                case System.Drawing.Rectangle r:

                                    undoRedoDescription.Action = string.Format("Revert {0} ({1}) back to: ", GetControlCaption(undo), undo.PropertyName);
                                    // The editing control decides which rectangle fields are
                                    // shown: a position control shows left and top, an offset
                                    // shows X and Y, and a size control shows width and height.
                                    // For any control not listed the Action is already set but
                                    // ChangedData keeps its constructed value.
                                    if (undo.Control is PositionControl)
                                    {
                                        undoRedoDescription.ChangedData = string.Format("Left: {0};  Top: {1}", r.Left, r.Top);
                                    }
                                    else if (undo.Control is Offset)
                                    {
                                        undoRedoDescription.ChangedData = string.Format("X: {0};  Y: {1}", r.X, r.Y);
                                    }
                                    else if (undo.Control is RectangleControl)
                                    {
                                        undoRedoDescription.ChangedData = string.Format("Left: {0};  Right: {1}; Width: {2}; Height: {3}", r.Left, r.Top, r.Width, r.Height);
                                    }
                                    else if (undo.Control is SizeControl)
                                    {
                                        undoRedoDescription.ChangedData = string.Format("Width: {0};  Height: {1}", r.Width, r.Height);
                                    }
                                    break;
                                case LocationData ld:
                                    // For location values the ChangeType picks the point. An
                                    // EndPoint change is worded with the start point's storyboard
                                    // and a StartPoint change with the end point's, matching the
                                    // Action texts, and any other type shows the start point's
                                    // storyboard. When GetStoryboard returns null, for example
                                    // with no lesson loaded, the text is "(NONE)".
                                    if (undo.ChangeType == DataChangeTypes.EndPoint)
                                    {
                                        undoRedoDescription.Action = string.Format("Revert {0} ({1}) Start Point back to: ", GetControlCaption(undo), undo.PropertyName);
                                        Storyboard sb = GetStoryboard(ld.StartPoint);
                                        undoRedoDescription.ChangedData = sb != null ? sb.Title : "(NONE)";
                                    }
                                    else if (undo.ChangeType == DataChangeTypes.StartPoint)
                                    {
                                        undoRedoDescription.Action = string.Format("Revert {0} ({1}) End Point back to: ", GetControlCaption(undo), undo.PropertyName);
                                        Storyboard sb = GetStoryboard(ld.EndPoint);
                                        undoRedoDescription.ChangedData = sb != null ? sb.Title : "(NONE)";
                                    }
                                    else
                                    {
                                        undoRedoDescription.Action = string.Format("Revert {0} ({1}) back to: ", GetControlCaption(undo), undo.PropertyName);
                                        Storyboard sb = GetStoryboard(ld.StartPoint);
                                        undoRedoDescription.ChangedData = sb != null ? sb.Title : "(NONE)";
                                    }
                                    break;
                                case ChildElementCollection ccNode:
                                    // Collection values are worded by the list operation in
                                    // ChangeType. Where the item's name is shown it is read from
                                    // PPC, and it comes out blank when PPC is not a ChildElement,
                                    // because string.Format prints null as empty.
                                    if (undo.ChangeType == DataChangeTypes.AddOperation)
                                    {
                                        undoRedoDescription.Action = string.Format("Undo Add Item in {0} ({1})", GetControlCaption(undo), undo.PropertyName);
                                        undoRedoDescription.ChangedData = "";
                                    }
                                    else if (undo.ChangeType == DataChangeTypes.DeleteOperation)
                                    {
                                        undoRedoDescription.Action = string.Format("Undo Delete Item: \"{0}\" in {1} ({2})", (undo.PPC as ChildElement)?.Name, GetControlCaption(undo), undo.PropertyName);
                                        undoRedoDescription.ChangedData = "";
                                    }
                                    else if (undo.ChangeType == DataChangeTypes.MoveOperation)
                                    {
                                        undoRedoDescription.Action = string.Format("Undo Move Item: \"{0}\" in {1} ({2})", (undo.PPC as ChildElement)?.Name, GetControlCaption(undo), undo.PropertyName);
                                    }
                                    else if (undo.ChangeType == DataChangeTypes.ChangeOperation)
                                    {
                                        // For a changed item, the other name is the one on the
                                        // element in the ChangedData collection whose ID equals
                                        // PPC's ID. When PPC is not a ChildElement, the ID of a
                                        // new ChildElement("element", "") is compared instead. The
                                        // first match wins, so with duplicate IDs the earliest
                                        // element is shown.
                                        ChildElement ccOld = (undo.ChangedData as ChildElementCollection).Where(x => x.ID == ((undo.PPC as ChildElement) ?? new ChildElement("element", "")).ID).FirstOrDefault();

                                        undoRedoDescription.Action = string.Format("Undo Change Item: \"{0}\" To: \"{1}\" in {2} ({3})", (undo.PPC as ChildElement)?.Name, ccOld.Name, GetControlCaption(undo), undo.PropertyName);
                                        undoRedoDescription.ChangedData = "";
                                    }
                                    else
                                    {
                                        undoRedoDescription.Action = string.Format("Revert {0} ({1}) back to: ", GetControlCaption(undo), undo.PropertyName);
                                        // Other collection changes show the collection's own Name.
                                        undoRedoDescription.ChangedData = ccNode == null ? "[NONE]" : ccNode.Name;
                                    }
                                    break;
                                case ChildElement ccTest:
                                    // A ChildElement value only produces text for a position
                                    // change, showing its "position" entry read with GetInt and 0
                                    // as the second argument. Other change types keep the
                                    // constructed values.
                                    if (undo.ChangeType == DataChangeTypes.ChildElementPositionChange)
                                    {
                                        undoRedoDescription.Action = string.Format("Revert {0} Position back to: {1}", undo.PropertyName, ccTest.GetInt("position", 0));
                                    }
                                    break;
                            }
                        }




                        
                    }
                }
                catch
                {
                    // Any exception while the text is being built, such as a null PropertyName
                    // reaching ToLower, is caught here. The storyboard label is kept if it was
                    // already built, and the text falls back to "Undo Change" with an empty
                    // ChangedData, so the getter returns a description instead of throwing.
                    undoRedoDescription = undoRedoDescription ?? new UndoRedoDescription("", "", "");
                    undoRedoDescription.Action = "Undo Change";
                    undoRedoDescription.ChangedData = "";
                }

                return undoRedoDescription;
            }
        }

        /// <summary>
        /// Redo counterpart of UndoDescription, reading the top of RedoStack. Its branches mirror
        /// the undo branches but mostly take the value from OriginalData, and its generic fallback
        /// Action is "Redo Change". It returns null for an empty redo history or a top command that
        /// is not a DataUpdateCommand.
        /// </summary>
        public static UndoRedoDescription RedoDescription
        {
            get
            {
                UndoRedoDescription undoRedoDescription = null;

                try
                {

                    // An empty redo history yields null, and ProcessRedo then writes no log entry.
                    if (UndoRedoStack.RedoCount == 0)
                    {
                        return undoRedoDescription;
                    }                    

                    // A top command of any other type skips every branch and leaves the result
                    // null.
                    DataUpdateCommand command = UndoRedoStack.RedoStack.Peek() as DataUpdateCommand;
                    if (command != null)
                    {
                        UndoRedoItem undo = command.Item;

                        if (undo.Storyboard == null)
                        {
                            undoRedoDescription = new UndoRedoDescription("", "", "");
                        }
                        else
                        {
                            // Same storyboard label rule as for undo, for example "S12 : Welcome".
                            string sb = !string.IsNullOrEmpty(undo.Storyboard?.Identifier ?? "") ? undo.Storyboard.Identifier + " : " + undo.Storyboard.Title : (undo.Storyboard?.Title ?? "[Unknown]");

                            undoRedoDescription = new UndoRedoDescription(undo.Storyboard != null ? (!string.IsNullOrEmpty(sb) ? sb : "") : "", "", "");

                        }


                        // As in UndoDescription, the panel checks come first, but here the value
                        // shown comes from OriginalData.
                        if (undo.ControlContainer is RemediationAndFeedbackPanel)
                        {
                            string propName = string.Empty;

                            switch (undo.PropertyName.ToLower())
                            {
                                case "isassessment":
                                    propName = "Is assessment question";
                                    break;
                                case "remediationrange":
                                    propName = "Remediation";
                                    break;
                                case "remedmessagecorrect":
                                    propName = "Correct feedback";
                                    break;
                                case "remednarrationcorrect":
                                    propName = "Correct feedback narration";
                                    break;
                                case "remedmessageincorrect":
                                    propName = "Incorrect feedback";
                                    break;
                                case "remednarrationincorrect":
                                    propName = "Incorrect feedback narration";
                                    break;
                                case "remediationtype":
                                    propName = "Remediation and feedback options";
                                    break;
                                case "remedmessagesomecorrect":
                                    propName = "Some correct";
                                    break;
                                case "remednarrationsomecorrect":
                                    propName = "Some correct narration";
                                    break;
                                default:
                                    propName = "Unknown";
                                    break;
                            }


                            undoRedoDescription.Action = string.Format("Revert \"{0}\" back to: ", propName);


                            // A bool in OriginalData shows as "True" or "False".
                            switch (undo.OriginalData)
                            {
                                case bool d:
                                    undoRedoDescription.ChangedData = (d==true).ToString();
                                    break;
                                default:
                                    if (undo.OriginalData is string originalText)
                                    {
                                        switch (originalText.ToLower())
                                        {
                                            case "storyboard range; custom messages;":
                                            case "custom messages; storyboard range;":
                                            case "storyboard range;custom messages;":
                                            case "custom messages;storyboard range;":
                                                undoRedoDescription.ChangedData = "feedback and remediation";
                                                break;
                                            // The nested tests read OriginalData again, which is
                                            // the same value as originalText. As a result
                                            // "storyboard range;" always ends at "remediation"
                                            // here, and "custom messages;" always ends at
                                            // "feedback".
                                            case "storyboard range;":
                                                switch (undo.OriginalData?.ToString().ToLower() ?? string.Empty)
                                                {
                                                    case "storyboard range; custom messages;":
                                                        undoRedoDescription.ChangedData = "feedback";
                                                        break;
                                                    case "custom messages;":
                                                    default:
                                                        undoRedoDescription.ChangedData = "remediation";
                                                        break;
                                                }
                                                break;
                                            case "custom messages;":
                                                switch (undo.OriginalData?.ToString().ToLower() ?? string.Empty)
                                                {
                                                    case "storyboard range; custom messages;":
                                                        undoRedoDescription.ChangedData = "remediation";
                                                        break;
                                                    case "custom messages;":
                                                    default:
                                                        undoRedoDescription.ChangedData = "feedback";
                                                        break;
                                                }
                                                break;
                                            default:
                                                if (undo.PropertyName.ToLower() == "remediationtype")
                                                {
                                                    undoRedoDescription.ChangedData = string.IsNullOrWhiteSpace(undo.OriginalData as string) ? "None" : undo.OriginalData as string;
                                                }
                                                else
                                                {
                                                    undoRedoDescription.ChangedData = string.IsNullOrWhiteSpace(undo.OriginalData as string) ? "[EMPTY]" : undo.OriginalData as string;
                                                }
                                                break;
                                        }


                                        // For string values, this line replaces the friendly
                                        // Action set above with one that names the raw
                                        // PropertyName. Example: a property "RemediationType"
                                        // gives "Revert Remediation property: RemediationType back
                                        // to: ". Asset and location values keep the friendly
                                        // Action.
                                        undoRedoDescription.Action = string.Format("Revert Remediation property: {0} back to: ", undo.PropertyName);
                                    }
                                    else if (undo.OriginalData is AssetData asset)
                                    {
                                        // Asset and location values are shown as in
                                        // UndoDescription, but read from OriginalData.
                                        undoRedoDescription.ChangedData = undo.OriginalData != null && !string.IsNullOrEmpty(asset.Filename) ? asset.Filename : "[EMPTY]";
                                    }
                                    else if (undo.OriginalData is LocationData location)
                                    {
                                        Storyboard startStoryboard = GetStoryboard(location.StartPoint);
                                        Storyboard endStoryboard = GetStoryboard(location.EndPoint);
                                        string startTitle = startStoryboard != null ? startStoryboard.Title : "(NONE)";
                                        string endTitle = endStoryboard != null ? endStoryboard.Title : "(NONE)";
                                        undoRedoDescription.ChangedData = string.Format("From: {0} | To {1}", startTitle, endTitle);
                                    }
                                    break;
                            }
                        }
                        else if (undo.ControlContainer is CommonPropertiesPanel)
                        {
                            // Same common-panel wording as for undo, with the value taken from
                            // OriginalData.
                            switch (undo.PropertyName.ToLower())
                            {
                                case "classification":
                                    undoRedoDescription.Action = "Revert Clasification back to: ";
                                    undoRedoDescription.ChangedData = string.IsNullOrEmpty(undo.OriginalData?.ToString()) ? "[EMPTY]" : undo.OriginalData?.ToString();
                                    break;
                                case "studenttext":
                                    undoRedoDescription.Action = "Revert Student Text back to: ";
                                    undoRedoDescription.ChangedData = string.IsNullOrEmpty(undo.OriginalData?.ToString()) ? "[EMPTY]" : undo.OriginalData.ToString();
                                    break;
                                case "studentdirections":
                                    undoRedoDescription.Action = "Revert Student Directions back to: ";
                                    undoRedoDescription.ChangedData = string.IsNullOrEmpty(undo.OriginalData?.ToString()) ? "[EMPTY]" : undo.OriginalData.ToString();
                                    break;
                                case "narrationfile":
                                    undoRedoDescription.Action = "Revert Narration File back to: ";
                                    undoRedoDescription.ChangedData = undo.OriginalData is AssetData ad ? (string.IsNullOrEmpty(ad.Filename) ? "[EMPTY]" : ad.Filename) : "[EMPTY]";
                                    break;
                                case "autoadvancewhen":
                                    undoRedoDescription.Action = "Revert Auto-advance back to: ";
                                    undoRedoDescription.ChangedData = undo.OriginalData is bool b ? b.ToString() : "false";
                                    break;
                                case "nextbuttonenabled":
                                    undoRedoDescription.Action = "Revert Next Button Enabled back to: ";
                                    string nextButtonSetting = "[EMPTY]";
                                    // Same keyword mapping as for undo. Example: "Never;" shows
                                    // "Never Enabled", and null or an unlisted keyword keeps
                                    // "[EMPTY]".
                                    switch (undo.OriginalData?.ToString().ToLower() ?? string.Empty)
                                    {
                                        case "always;":
                                            nextButtonSetting = "Always Enabled";
                                            break;
                                        case "never;":
                                            nextButtonSetting = "Never Enabled";
                                            break;
                                        case "whencomplete;":
                                            nextButtonSetting = "Enabled When Complete";
                                            break;
                                    }
                                    undoRedoDescription.ChangedData = nextButtonSetting;
                                    break;
                                case "backbuttonenabled":
                                    undoRedoDescription.Action = "Revert Back Button Enabled back to: ";
                                    string backButtonSetting = "[EMPTY]";
                                    switch (undo.OriginalData?.ToString().ToLower() ?? string.Empty)
                                    {
                                        case "always;":
                                            backButtonSetting = "Always Enabled";
                                            break;
                                        case "never;":
                                            backButtonSetting = "Never Enabled";
                                            break;
                                        case "whencomplete;":
                                            backButtonSetting = "Enabled When Complete";
                                            break;
                                    }
                                    undoRedoDescription.ChangedData = backButtonSetting;
                                    break;
                                default:
                                    undoRedoDescription.Action = "Revert back to: ";
                                    undoRedoDescription.ChangedData = undo.OriginalData?.ToString() ?? "";
                                    break;
                            }
                        }
                        else if (undo.ChangeType == DataChangeTypes.NewLessonDataChange)
                        {
                            undoRedoDescription.Action = "Redo update Lesson.";
                        }
                        else if (undo.ChangeType == DataChangeTypes.UpdateStoryboardData)
                        {
                            undoRedoDescription.Action = string.Format("Redo change Storyboard: ", undo.PropertyName);
                            // The storyboard title is taken from OriginalData here.
                            undoRedoDescription.ChangedData = undo.OriginalData is Storyboard sb ? sb.Title : "[Unknown]";
                        }
                        else if (undo.ChangeType == DataChangeTypes.IdentifierTitleChange)
                        {
                            undoRedoDescription.Action = string.Format("Redo {0} change", undo.PropertyName.ToLower() == "title" ? "Storyboard Title" : "Storyboard Identifier");
                        // The redo text runs from OriginalData to ChangedData, the reverse of the
                        // undo text, and either side shows "[Empty]" when null or empty. Example:
                        // OriginalData "Intro" with ChangedData "Welcome" gives "From: Intro To:
                        // Welcome".
                        undoRedoDescription.ChangedData = string.Format("From: {0} To: {1}", string.IsNullOrEmpty(undo.OriginalData?.ToString())? "[Empty]" : undo.OriginalData.ToString(), string.IsNullOrEmpty(undo.ChangedData?.ToString())? "[Empty]" : undo.ChangedData.ToString());
                        }
                        else if (undo.ChangeType == DataChangeTypes.DeleteStoryboard)
                        {
                            // A redone delete adds the identifier in brackets after the title.
                            // Example: "Quiz" with identifier "Q1" gives "Redo delete Storyboard:
                            // Quiz  (Q1)" with two spaces, because both the format string and the
                            // bracket text supply one. Without an identifier the text ends in a
                            // single trailing space.
                            undoRedoDescription.Action = undo.Storyboard == null ? ("Redo " + undo.PropertyName) : string.Format("Redo delete Storyboard: {0} {1}", undo.Storyboard.Title, string.IsNullOrEmpty(undo.Storyboard.Identifier)?"":string.Format(" ({0})", undo.Storyboard.Identifier));
                            undoRedoDescription.ChangedData = "";
                        }
                        else if (undo.ChangeType == DataChangeTypes.MoveStoryboard)
                        {
                            undoRedoDescription.Action = undo.Storyboard == null ? ("Redo " + undo.PropertyName) : string.Format("Redo move Storyboard: {0}", undo.Storyboard.Title);
                        undoRedoDescription.ChangedData = "";
                        }
                        else if (undo.ChangeType == DataChangeTypes.SeqFileChange)
                        {
                            undoRedoDescription.Action = "Redo Sequencer media file change.";
                            undoRedoDescription.ChangedData = "";
                        }
                        else if (undo.ChangeType == DataChangeTypes.PurgeStoryboards)
                        {
                            StoryboardCollection purged = undo.ChangedData as StoryboardCollection;
                            // As in the undo text, the purge count comes from the collection in
                            // ChangedData.
                            undoRedoDescription.Action = string.Format("Redo Purge {0} deleted storyboards", purged.Count());
                        }
                        else if (undo.ChangeType == DataChangeTypes.NewStoryboard)
                        {
                            Storyboard sb = undo.Storyboard;
                            // Example: title "Quiz" with identifier "Q1" gives "Redo Add Quiz
                            // {Q1}".
                            undoRedoDescription.Action = string.Format("Redo Add {0} {1}", sb?.Title ?? "[Unknown]", string.IsNullOrEmpty(sb?.Identifier)? "" : "{"+ sb.Identifier + "}");
                        }
                        else if (undo.ChangeType == DataChangeTypes.PasteStoryboards)
                        {
                            undoRedoDescription.Action = "Redo Paste Storyboard(s) ";
                        }
                        else if (undo.ChangeType == DataChangeTypes.CanvasElementOrderChange)
                        {
                            undoRedoDescription.Action = "Redo Canvas Element order change";
                            undoRedoDescription.ChangedData = string.Format(" ( {0} )", string.IsNullOrEmpty(undo?.PPC as ChildElement is ChildElement ce ? ce.Name : "[Unknown]") ? "[Unknown]" : (undo?.PPC as ChildElement is ChildElement names ? names.Name : "[Unknown]"));
                        }
                        else if (undo.ChangeType == DataChangeTypes.BulkCanvasMove)
                        {
                            // The moved-element count is read from OriginalData for both redo and
                            // undo, so the two texts give the same number.
                            int moveCount = undo.OriginalData is IEnumerable<CanvasElementChange> moves ? moves.Count() : 0;
                            undoRedoDescription.Action = string.Format("Redo Move {0} Canvas Element{1}", moveCount, moveCount == 1 ? "" : "s");
                        }
                        else if (undo.ChangeType == DataChangeTypes.CanvasElementChange)
                        {
                            undoRedoDescription.Action = "Redo Canvas Element change";
                            undoRedoDescription.ChangedData = string.Format(" (Name {0}) [Property: {1}]", string.IsNullOrEmpty(undo?.PPC as ChildElement is ChildElement nameCmd ? nameCmd.Name : "[Unknown]") ? "[Unknown]" : (undo?.PPC as ChildElement is ChildElement n ? n.Name : "[Unknown]"), undo.PropertyName);
                        }
                        else if (undo.ChangeType == DataChangeTypes.AddToCanvas)
                        {
                            undoRedoDescription.Action = "Redo Add Canvas Element";
                            undoRedoDescription.ChangedData = string.Format(" ( {0} )", string.IsNullOrEmpty(undo?.OriginalData as ChildElement is ChildElement names ? names.Name : "[Unknown]") ? "[Unknown]" : (undo?.OriginalData as ChildElement is ChildElement n ? n.Name : "[Unknown]"));
                        }
                        else if (undo.ChangeType == DataChangeTypes.DeleteCanvasElement)
                        {
                            undoRedoDescription.Action = "Redo Delete Canvas Element";
                            undoRedoDescription.ChangedData = string.Format(" ( {0} )", string.IsNullOrEmpty(undo?.ChangedData as ChildElement is ChildElement ce ? ce.Name : "[Unknown]") ? "[Unknown]" : (undo?.ChangedData as ChildElement is ChildElement names ? names.Name : "[Unknown]"));
                        }
                        else if (undo.ChangeType == DataChangeTypes.CanvasElementDataChange)
                        {
                            undoRedoDescription.Action = "Redo Canvas Element Data change";
                            undoRedoDescription.ChangedData = string.Format(" ( {0} )", string.IsNullOrEmpty(undo?.PPC as ChildElement is ChildElement ch ? ch.Name : "[Unknown]") ? "[Unknown]" : (undo?.PPC as ChildElement is ChildElement names ? names.Name : "[Unknown]"));
                        }
                        else if (undo.ChangeType == DataChangeTypes.ChildElementActionChange)
                        {
                            undoRedoDescription.Action = "Redo Change Canvas Element Action:";
                            // The action pair is printed in the same order as in the undo text,
                            // from ChangedData's ActionType to OriginalData's.
                            undoRedoDescription.ChangedData = string.Format("From: {0} To: {1}", (undo?.ChangedData as ChildElement is ChildElement cm ? cm.GetString("ActionType", "(None)") : "(None)"), (undo?.OriginalData as ChildElement is ChildElement ct ? ct.GetString("ActionType", "(None)") : "(None)"));
                        }
                        else if (undo.ChangeType == DataChangeTypes.LessonDataChange)
                        {
                            undoRedoDescription.Action = "Redo Lesson Data change";
                            undoRedoDescription.ChangedData = "Property name : " + undo?.PropertyName;
                        }
                        else if (undo.ChangeType == DataChangeTypes.PackageFolderChange)
                        {
                            // Package changes here require PackageData in OriginalData. Any other
                            // value keeps the constructed text.
                            if (undo.OriginalData is PackageData pdfolc)
                            {
                                undoRedoDescription.Action = string.Format("Revert {0} ({1}) Package folder back to: ", GetControlCaption(undo), undo.PropertyName);
                                undoRedoDescription.ChangedData = undo.OriginalData != null && !string.IsNullOrEmpty(pdfolc.FolderName) ? pdfolc.FolderName : "[EMPTY]";
                            }
                        }
                        else if (undo.ChangeType == DataChangeTypes.PackageFileChange)
                        {
                            if (undo.OriginalData is PackageData pdfilc)
                            {
                                undoRedoDescription.Action = string.Format("Revert {0} ({1}) File back to: ", GetControlCaption(undo), undo.PropertyName);
                                undoRedoDescription.ChangedData = undo.OriginalData != null && !string.IsNullOrEmpty(pdfilc.Asset.Filename) ? pdfilc.Asset.Filename : "[EMPTY]";
                            }
                        }
                        else if (undo.ChangeType == DataChangeTypes.PackageFileDescriptionChange)
                        {
                            if (undo.OriginalData is PackageData pdfilc)
                            {
                                undoRedoDescription.Action = string.Format("Revert {0} ({1}) File Description back to: ", GetControlCaption(undo), undo.PropertyName);
                                undoRedoDescription.ChangedData = undo.OriginalData != null && !string.IsNullOrEmpty(pdfilc.Asset.Description) ? pdfilc.Asset.Description : "[EMPTY]";
                            }
                        }
                        else if (undo.ChangeType == DataChangeTypes.PackageFileSourceChange)
                        {
                            if (undo.OriginalData is PackageData pdfilc)
                            {
                                undoRedoDescription.Action = string.Format("Revert {0} ({1}) File Source back to: ", GetControlCaption(undo), undo.PropertyName);
                                undoRedoDescription.ChangedData = undo.OriginalData != null && !string.IsNullOrEmpty(pdfilc.Asset.Source) ? pdfilc.Asset.Source : "[EMPTY]";
                            }
                        }
                        else if (undo.ChangeType == DataChangeTypes.CommonDataChange)
                        {
                            undoRedoDescription.Action = "Redo Common Data change";
                            undoRedoDescription.ChangedData = "Property name : " + undo?.PropertyName;
                        }
                        else if (undo.ChangeType == DataChangeTypes.AddMap)
                        {
                            undoRedoDescription.Action = "Redo add Lesson Map";
                            undoRedoDescription.ChangedData = "Map name : " + (undo?.PropertyName ?? "[unknown]");
                        }
                        else if (undo.ChangeType == DataChangeTypes.DeleteMap)
                        {
                            undoRedoDescription.Action = "Redo delete Lesson Map";
                            undoRedoDescription.ChangedData = "Map name : " + (undo?.PropertyName ?? "[unknown]");
                        }
                        else if (undo.OriginalData is string str)
                        {
                            // A null OriginalData matches none of the type tests from here on and
                            // keeps the constructed text. A type change on a child element gets
                            // "Type" in its Action.
                            if (undo.ChangeType == DataChangeTypes.ChildElementTypeChange)
                            {
                                undoRedoDescription.Action = string.Format("Revert {0} ({1}) Type back to: ", GetControlCaption(undo), undo.PropertyName);
                                undoRedoDescription.ChangedData = string.IsNullOrEmpty(str) ? "[EMPTY]" : str;
                            }
                            else
                            {
                                undoRedoDescription.Action = string.Format("Revert {0} ({1}) back to: ", GetControlCaption(undo), undo.PropertyName);
                                undoRedoDescription.ChangedData = string.IsNullOrEmpty(str) ? "[EMPTY]" : str;
                            }
                        }
                        else if (undo.OriginalData is AssetData ad)
                        {
                            // Asset descriptions choose the field by ChangeType, as in
                            // UndoDescription, using the asset held in OriginalData.
                            if (undo.ChangeType == DataChangeTypes.StoryboardFileDescriptionChange)
                            {
                                undoRedoDescription.Action = string.Format("Revert {0} ({1}) Description back to: ", GetControlCaption(undo), undo.PropertyName);
                                undoRedoDescription.ChangedData = undo.OriginalData != null && !string.IsNullOrEmpty(ad.Description) ? ad.Description : "[EMPTY]";
                            }
                            else if (undo.ChangeType == DataChangeTypes.StoryboardFileNotesChange)
                            {
                                undoRedoDescription.Action = string.Format("Revert {0} ({1}) Notes back to: ", GetControlCaption(undo), undo.PropertyName);
                                undoRedoDescription.ChangedData = undo.OriginalData != null && !string.IsNullOrEmpty(ad.Source) ? ad.Source : "[EMPTY]";
                            }
                            else if (undo.ChangeType == DataChangeTypes.StoryboardCaptionsFileChange)
                            {
                                undoRedoDescription.Action = string.Format("Revert {0} ({1}) Captions back to: ", GetControlCaption(undo), undo.PropertyName);
                                undoRedoDescription.ChangedData = undo.ChangedData != null && ad.MediaOptions != null && !string.IsNullOrEmpty(ad.MediaOptions.CaptionsFile) ? (ad.MediaOptions.CaptionsFile) : "[EMPTY]";
                            }
                            else if (undo.ChangeType == DataChangeTypes.NarrationAutoplayChange)
                            {
                                undoRedoDescription.Action = string.Format("Revert {0} ({1}) Autoplay back to: ", GetControlCaption(undo), undo.PropertyName);
                                undoRedoDescription.ChangedData = undo.ChangedData != null && ad.MediaOptions != null ? ad.MediaOptions.AutoPlay.ToString() : "false";
                            }
                            else if (undo.ChangeType == DataChangeTypes.NarrationLoopChange)
                            {
                                undoRedoDescription.Action = string.Format("Revert {0} ({1}) Loop back to: ", GetControlCaption(undo), undo.PropertyName);
                                undoRedoDescription.ChangedData = undo.ChangedData != null && ad.MediaOptions != null ? ad.MediaOptions.Loop.ToString() : "false";
                            }
                            else if (undo.ChangeType == DataChangeTypes.AssetSizeChange)
                            {
                                undoRedoDescription.Action = string.Format("Revert {0} ({1}) dimensions back to: ", GetControlCaption(undo), undo.PropertyName);
                                undoRedoDescription.ChangedData = ad.MediaOptions != null ? string.Format("{0} x {1}", ad.MediaOptions.Width, ad.MediaOptions.Height) : "0 x 0";
                            }
                            else
                            {
                                undoRedoDescription.Action = string.Format("Revert {0} ({1}) back to: ", GetControlCaption(undo), undo.PropertyName);
                                undoRedoDescription.ChangedData = undo.OriginalData != null && !string.IsNullOrEmpty(ad.Filename) ? ad.Filename : "[EMPTY]";
                            }
                        }
                        else
                        {
                            // Final type switch on OriginalData. Unlike the undo version it has no
                            // ChildElement case, so such values go to the default branch along
                            // with any other unmatched value.
                            switch (undo.OriginalData)
                            {
                                case bool boolVal:
                                    undoRedoDescription.Action = string.Format("Revert {0} ({1}) back to: ", GetControlCaption(undo), undo.PropertyName);
                                    undoRedoDescription.ChangedData = boolVal.ToString();
                                    break;
                                case ChildElementData ce:
                                    {
                                        undoRedoDescription.Action = string.Format("Revert {0} ({1}) back to: ", GetControlCaption(undo), undo.PropertyName);
                                        undoRedoDescription.ChangedData = string.IsNullOrEmpty(ce.TargetID) ? "[NONE]" : GetChildElementTitle(undo.Storyboard, ce.TargetID);
                                    }
                                    break;
                                case ColorData cd:
                                    undoRedoDescription.Action = string.Format("Revert {0} ({1}) back to: ", GetControlCaption(undo), undo.PropertyName);
                                    undoRedoDescription.ChangedData = cd.HTMLString;
                                    break;
                                case FontData fd:
                                    undoRedoDescription.Action = string.Format("Revert {0} ({1}) back to: ", GetControlCaption(undo), undo.PropertyName);
                                    // Same font wording as for undo: style and weight are left out
                                    // when they are Normal.
                                    undoRedoDescription.ChangedData = string.Format("{0}{1}{2} {3}pt {4}", fd.FamilyName,
                                        fd.FontStyle.ToString() == FontStyles.Normal.ToString() ? "" : " " + fd.FontStyle.ToString(),
                                        fd.FontWeight.ToString() == FontWeights.Normal.ToString() ? "" : " " + fd.FontWeight.ToString(),
                                        fd.EmSize,
                                        fd.FontColor.ToHexString());
                                    break;
                                case System.Drawing.Rectangle r:
                                    undoRedoDescription.Action = string.Format("Revert {0} ({1}) back to: ", GetControlCaption(undo), undo.PropertyName);
                                    if (undo.Control is PositionControl)
                                    {
                                        undoRedoDescription.ChangedData = string.Format("Left: {0};  Top: {1}", r.Left, r.Top);
                                    }
                                    else if (undo.Control is Offset)
                                    {
                                        undoRedoDescription.ChangedData = string.Format("X: {0};  Y: {1}", r.X, r.Y);
                                    }
                                    else if (undo.Control is RectangleControl)
                                    {
                                        undoRedoDescription.ChangedData = string.Format("Left: {0};  Right: {1}; Width: {2}; Height: {3}", r.Left, r.Top, r.Width, r.Height);
                                    }
                                    else if (undo.Control is SizeControl)
                                    {
                                        undoRedoDescription.ChangedData = string.Format("Width: {0};  Height: {1}", r.Width, r.Height);
                                    }
                                    break;
                                case LocationData ld:
                                    if (undo.ChangeType == DataChangeTypes.EndPoint)
                                    {
                                        undoRedoDescription.Action = string.Format("Revert {0} ({1}) Start Point back to: ", GetControlCaption(undo), undo.PropertyName);
                                        Storyboard sb = GetStoryboard(ld.StartPoint);
                                        undoRedoDescription.ChangedData = sb != null ? sb.Title : "(NONE)";
                                    }
                                    else if (undo.ChangeType == DataChangeTypes.StartPoint)
                                    {
                                        undoRedoDescription.Action = string.Format("Revert {0} ({1}) End Point back to: ", GetControlCaption(undo), undo.PropertyName);
                                        Storyboard sb = GetStoryboard(ld.EndPoint);
                                        undoRedoDescription.ChangedData = sb != null ? sb.Title : "(NONE)";
                                    }
                                    else
                                    {
                                        undoRedoDescription.Action = string.Format("Revert {0} ({1}) back to: ", GetControlCaption(undo), undo.PropertyName);
                                        Storyboard sb = GetStoryboard(ld.StartPoint);
                                        undoRedoDescription.ChangedData = sb != null ? sb.Title : "(NONE)";
                                    }
                                    break;
                                case ChildElementCollection ccNode:
                                    if (undo.ChangeType == DataChangeTypes.AddOperation)
                                    {
                                        undoRedoDescription.Action = string.Format("Redo Add Item in {0} ({1})", GetControlCaption(undo), undo.PropertyName);
                                        undoRedoDescription.ChangedData = "";
                                    }
                                    else if (undo.ChangeType == DataChangeTypes.DeleteOperation)
                                    {
                                        undoRedoDescription.Action = string.Format("Redo Delete Item: \"{0}\" in {1} ({2})", (undo.PPC as ChildElement)?.Name, GetControlCaption(undo), undo.PropertyName);
                                        undoRedoDescription.ChangedData = "";
                                    }
                                    else if (undo.ChangeType == DataChangeTypes.MoveOperation)
                                    {
                                        undoRedoDescription.Action = string.Format("Redo Move Item: \"{0}\" in {1} ({2})", (undo.PPC as ChildElement)?.Name, GetControlCaption(undo), undo.PropertyName);
                                    }
                                    else if (undo.ChangeType == DataChangeTypes.ChangeOperation)
                                    {
                                        // The other name is taken from the first element in the
                                        // OriginalData collection that has PPC's ID.
                                        ChildElement ccOld = (undo.OriginalData as ChildElementCollection).Where(x => x.ID == ((undo.PPC as ChildElement) ?? new ChildElement("element", "")).ID).FirstOrDefault();

                                        undoRedoDescription.Action = string.Format("Redo Change Item: \"{0}\" To: \"{1}\" in {2} ({3})", (undo.PPC as ChildElement)?.Name, ccOld.Name, GetControlCaption(undo), undo.PropertyName);
                                        undoRedoDescription.ChangedData = "";
                                    }
                                    else
                                    {
                                        undoRedoDescription.Action = string.Format("Revert {0} ({1}) back to: ", GetControlCaption(undo), undo.PropertyName);
                                        undoRedoDescription.ChangedData = ccNode == null ? "[NONE]" : ccNode.Name;
                                    }
                                    break;
                                default:
                                    // The default branch handles values that are not collections.
                                    // For a change operation, the new name is looked up by PPC's
                                    // ID in the ChangedData collection, and the old name is read
                                    // from OriginalData as a ChildElement, which is blank when it
                                    // is not one.
                                    if (undo.ChangeType == DataChangeTypes.ChangeOperation)
                                    {
                                        ChildElement ccNew = (undo.ChangedData as ChildElementCollection).Where(x => x.ID == ((undo.PPC as ChildElement) ?? new ChildElement("element", "")).ID).FirstOrDefault();

                                        undoRedoDescription.Action = string.Format("Redo Change Item: \"{0}\" To: \"{1}\" in {2} ({3})", ccNew.Name, (undo.OriginalData as ChildElement)?.Name, GetControlCaption(undo), undo.PropertyName);
                                        undoRedoDescription.ChangedData = "";
                                    }
                                    else if (undo.ChangeType == DataChangeTypes.ChildElementPositionChange)
                                    {
                                        // A position change shows the "position" entry of the
                                        // element in OriginalData, read with GetInt and 0 as the
                                        // second argument.
                                        undoRedoDescription.Action = string.Format("Revert {0} Position back to: {1}", undo.PropertyName, (undo.OriginalData as ChildElement).GetInt("position", 0));
                                    }
                                    break;
                            }
                        }
                        
                        
                    }
                }
                catch
                {
                    // Exceptions are handled as in UndoDescription, with "Redo Change" as the
                    // generic Action and the storyboard label kept if it was built.
                    undoRedoDescription = undoRedoDescription ?? new UndoRedoDescription("", "", "");
                    undoRedoDescription.Action = "Redo Change";
                    undoRedoDescription.ChangedData = "";
                }

                return undoRedoDescription;
            }
        }




        public void UpdateDescription()
        {
        }


        /// <summary>
        /// Resolves a child element ID to its display name by scanning the storyboard's Children in
        /// order and returning the first element with that ID. IDs are compared as exact,
        /// case-sensitive strings. A null storyboard, or no match, gives "[NONE]". Example:
        /// children "c1" named "Title" and "c2" named "Body" map "c2" to "Body" and "C2" to
        /// "[NONE]".
        /// </summary>
        private static string GetChildElementTitle(Storyboard sb, string ceid)
        {
            if (sb == null)
            {
                return "[NONE]";
            }

            foreach(ChildElement ce in sb.Children)
            {
                if (ce.ID == ceid)
                {
                    return ce.Name;
                }
            }

            return "[NONE]";
        }


        /// <summary>
        /// Looks up a storyboard by ID through the loaded lesson's Storyboards indexer. With no
        /// lesson loaded it returns null, and every caller then shows "(NONE)".
        /// </summary>
        private static Storyboard GetStoryboard(string sbid)
        {
            return (StateData.Lesson == null) ? (null) : StateData.Lesson.Storyboards[sbid];            
        }
        


    }
}
