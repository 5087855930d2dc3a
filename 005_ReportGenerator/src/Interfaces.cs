namespace ReportGenerator
{
    #region Document generation
    
    /// <summary>Describe an element of the configuration utility UI</summary>
    public interface iDocumentElement
    {
        /// <summary>Get value identifying the contained type of iDocumentElement</summary>
        ElementTypes Type { get; }

        /// <summary>Gets/sets the text string describing the element</summary>
        /// <remarks>Must implement property changed notification</remarks>
        string Description { get; set; }
    }

    /// <summary>Describe an element beneath a row, column or table in the configuration utility widget</summary>
    public interface iDocumentContainer : iDocumentElement
    {
        /// <summary>Gets instance of DocumentFormatCollection</summary>
        DocumentFormatCollection Children { get; }
    }

    /// <summary>Marks the editor controls that MainWindow shows for a selected layout element</summary>
    public interface IDocumentElementEditor
    {
    }
    #endregion Document generation
}
