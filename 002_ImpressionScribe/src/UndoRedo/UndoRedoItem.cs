/*
 * Holds one recorded edit for undo and redo: the property name, the value before and after, the
 * kind of change, and the editor, storyboard and collections it happened in. The constructor sets
 * every value once, and the protected setters leave later changes to derived classes.
 */
using System.Windows.Controls;
using Impression.Components;
using Impression.Editors.DataEditors;
using Impression.Persistence;

namespace ImpressionScribe.UndoRedo
{
    public class UndoRedoItem
    {
        /// <summary>
        /// The constructor runs after this initializer and assigns changedElement here, so passing
        /// null leaves this property null.
        /// </summary>
        public PersistedPropertiesCollection PPC { get; protected set; } = new PersistedPropertiesCollection("properties");
        public string PropertyName { get; protected set; }
        public object OriginalData { get; protected set; }
        public object ChangedData { get; protected set; }
        public DataChangeTypes ChangeType { get; protected set; }
        public IEditorControl Control { get; protected set; }
        public Storyboard Storyboard { get; protected set; }
        public object ControlContainer { get; protected set; }
        public ISequencerControl ParentSequencer { get; protected set; }
        public ChildElementCollection SourceCollection { get; protected set; }
        public StoryboardCollection Storyboards { get; protected set; }

        /// <summary>
        /// The last four context arguments are optional and stay null when the caller omits them.
        /// </summary>
        public UndoRedoItem(string propertyName, object originalData, object changedData, DataChangeTypes changeType, PersistedPropertiesCollection changedElement, IEditorControl control, Storyboard storyboard, object controlContainer = null, ISequencerControl parentSequencer = null, ChildElementCollection sourceCollection = null, StoryboardCollection storyboards = null)
        {
            PropertyName = propertyName;
            OriginalData = originalData;
            ChangedData = changedData;
            ChangeType = changeType;
            Control = control;
            Storyboard = storyboard;
            ControlContainer = controlContainer;
            PPC = changedElement;
            ParentSequencer = parentSequencer;
            SourceCollection = sourceCollection;
            Storyboards = storyboards;
        }
    }
}
