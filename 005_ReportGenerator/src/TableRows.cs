namespace ReportGenerator
{
    /// <summary>Row of the graphic table</summary>
    public struct GraphicTableRow
    {
        /// <summary>
        /// Plain value type with public fields; copies do not share changes, and unset strings are
        /// null.
        /// </summary>
        public string PropertyName;
        public string Filename;
        public string Description;
        public string Notes;
    }

    /// <summary>Row of the text table</summary>
    public struct TextTableRow
    {
        public string PropertyName;
        public string Text;
    }
}
