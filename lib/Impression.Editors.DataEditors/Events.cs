using System;
using Impression.Components;
using Impression.Persistence;

namespace Impression.Editors.DataEditors
{
    public delegate void DataChangedEventHandler(object sender, DataChangedEventArgs e);
    public delegate void PropertyFocusChangedEventHandler(object sender, PropertyFocusChangedEventArgs e);
    public delegate void StoryboardDataChangedEventHandler(object sender, StoryboardDataChangedEventArgs e);
    public delegate void CommandRequestEventHandler(object sender, CommandRequestEventArgs e);

    /// <summary>
    /// An editor changed data: the property, its new and old value, and what kind of change it
    /// was. The optional parts tell where the change was made: the object that holds the changed
    /// value (sender), the collection it lives in (owner) and the sequencer that shows it (parent).
    /// </summary>
    public class DataChangedEventArgs : EventArgs
    {
        public DataChangedEventArgs(string propertyName, object newData, object oldData, DataChangeTypes changeType, object sender = null, ChildElementCollection owner = null, ISequencerControl parent = null)
        {
            PropertyName = propertyName;
            NewData = newData;
            OldData = oldData;
            ChangeType = changeType;
            ModifiedObject = sender;
            SourceCollection = owner;
            ParentSequencer = parent;
        }

        public string PropertyName { get; }
        public object NewData { get; }
        public object OldData { get; }
        public DataChangeTypes ChangeType { get; }
        public object ModifiedObject { get; }
        public ChildElementCollection SourceCollection { get; }
        public ISequencerControl ParentSequencer { get; }
    }

    /// <summary>
    /// The user moved into a property of an editor: its name, the collection holding it, the
    /// child element it belongs to (if any) and the kind of content ("text", "graphic", "audio",
    /// "video"). Receivers may fill in the collection and the content type.
    /// </summary>
    public class PropertyFocusChangedEventArgs : EventArgs
    {
        public PropertyFocusChangedEventArgs(string propertyName, PersistedPropertiesCollection ppc, string childElementName = null, string contentType = null)
        {
            PropertyName = propertyName;
            PPC = ppc;
            ChildElementName = childElementName;
            ContentType = contentType;
        }

        public string PropertyName { get; }
        public PersistedPropertiesCollection PPC { get; set; }
        public string ChildElementName { get; }
        public string ContentType { get; set; }
    }

    /// <summary>A storyboard's own data (title, identifier) was changed in the storyboard editor.</summary>
    public class StoryboardDataChangedEventArgs : EventArgs
    {
        public StoryboardDataChangedEventArgs(Storyboard sb, string propertyName, object newData, object oldData)
        {
            SB = sb;
            PropertyName = propertyName;
            NewData = newData;
            OldData = oldData;
        }

        public Storyboard SB { get; }
        public string PropertyName { get; }
        public object NewData { get; }
        public object OldData { get; }
    }

    /// <summary>An editor asks its host to run a command (by name) on a property.</summary>
    public class CommandRequestEventArgs : EventArgs
    {
        public CommandRequestEventArgs(string command, string propertyName)
        {
            Command = command;
            PropertyName = propertyName;
        }

        public string Command { get; }
        public string PropertyName { get; }
    }

    /// <summary>Which kind of content an assistant shows for the focused property.</summary>
    public enum ViewStates
    {
        Unknown,
        Text,
        Graphic,
        Audio,
        Video
    }
}
