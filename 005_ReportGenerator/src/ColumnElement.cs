/*
 * Describes one column of a report layout: a container whose Children collection holds nested
 * document elements, with a width, a vertical alignment, per-side border and margin values, and
 * background and border colours kept as hex strings. Only Description notifies anyone when it
 * changes. Every other setting is a plain auto-property read by whatever renders the layout.
 */
using Impression.Persistence;

namespace ReportGenerator
{
	public class ColumnElement : iDocumentContainer
    {
        public ElementTypes Type { get; } = ElementTypes.Column; // Column type
        public string PropertyName { get; set; } = string.Empty; // Used for searching
        private DocumentFormatCollection _children = new DocumentFormatCollection();
        public int Width { get; set; } = 0;
        public ColumnVerticalAlignment VerticalAlignment { get; set; }
        public bool ShowBorders { get; set; } = false;
        public int BorderLeft { get; set; } = 0;
        public int BorderTop { get; set; } = 0;
        public int BorderRight { get; set; } = 0;
        public int BorderBottom { get; set; } = 0;
        public string BackgroundColor { get; set; } = "#FFFFFF"; // Default white background
        public string BorderColor { get; set; } = "#000000"; // Default black border

        public int MarginLeft { get; set; } = 0;
        public int MarginTop { get; set; } = 0;
        public int MarginRight { get; set; } = 0;
        public int MarginBottom { get; set; } = 0;

		private string _description = string.Empty;
		public DocumentFormatCollection Children { get { return _children; } }
		public string Description 
		{ 
			get
			{
				return _description;
			}
			set
			{ 
				// The text is stored before the shared layout-updated notification is raised, so
				// listeners already see the new description when they redraw.
				_description = value;
				Singleton.Instance.RaiseLayoutDataUpdated();
			}
		}
    }
}
