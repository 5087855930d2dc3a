namespace Impression.Editors.MapEditors
{
    /// <summary>What the nodes of a map show.</summary>
    public enum LabelStyles
    {
        Title,
        Identifier,
        TitleIdentifier,
        IdentifierTitle
    }

    /// <summary>Ways an item moves in a map.</summary>
    public enum MoveTypes
    {
        DragDrop = -1,
        Up = 0,
        Down = 1,
        Indent = 2,
        Outdent = 3,
        NextRoot = 4,
        PreviousRoot = 5
    }

    /// <summary>What a map change did.</summary>
    public enum ChangeTypes
    {
        Add,
        Move,
        Delete
    }
}
