using Impression.Persistence;

namespace Impression.Editors.DataEditors
{
    /// <summary>A control that edits data and reports its changes for undo and redo.</summary>
    public interface IEditorControl
    {
        event DataChangedEventHandler DataChanged;
        event PropertyFocusChangedEventHandler PropertyFocusChanged;
    }

    /// <summary>A control of a layout that edits one property of a property collection.</summary>
    public interface ILayoutControl : IEditorControl
    {
        string Caption { get; }
        string PropertyName { get; }
        PersistedPropertiesCollection Data { get; set; }

        /// <summary>Shows the property's current value from Data.</summary>
        void UpdateView();
    }

    /// <summary>A control that edits a sequence of child elements.</summary>
    public interface ISequencerControl : IEditorControl
    {
        string Caption { get; }

        /// <summary>The name of the sequence the items belong to.</summary>
        string PropertyName { get; }

        /// <summary>Shows one item again after its data changed elsewhere.</summary>
        void UpdateItem(ChildElement item);
    }

    /// <summary>A property value that points at another child element of the storyboard, by its id.</summary>
    public class ChildElementData
    {
        public ChildElementData(string targetID)
        {
            TargetID = targetID;
        }

        public string TargetID { get; set; }
    }

    /// <summary>A sequencer that plays its items against a media file.</summary>
    public interface IMediaSequencerControl : ISequencerControl
    {
        void UpdateSource(AssetData source);
    }
}
