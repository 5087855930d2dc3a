/*
 * Describes one row of a report layout: a container of child elements with an optional separator
 * line, margins, and flags for keeping the row on one page, merging it with the previous row,
 * hiding it when all properties are empty, and fitting or randomizing its columns. Only
 * Description raises the shared layout-updated notification.
 */
using System.Windows.Media;

namespace ReportGenerator
{
	public class RowElement : iDocumentContainer
	{
		public ElementTypes Type { get; } = ElementTypes.Row;
		private DocumentFormatCollection _children = new DocumentFormatCollection();
		
		/// <summary>
		/// A fixed name with no setter, so every row reports the same name.
		/// </summary>
		public string PropertyName { get; } = "rowContainer";

		public int SeparatorThickness { get; set; } = 0;
		public Color SeparatorColor { get; set; } = Colors.Black;
		public bool UseSeparator { get; set; } = false;
		public bool MergePrevious { get; set; } = false;
		public bool KeepOnOnePage { get; set; } = false;
		public bool HideWhenAllPropertiesEmpty { get; set; } = false;
		public bool FitColumnsToContent { get; set; } = false;
		public bool RandomizeColumns { get; set; } = false;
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
				_description = value;
				Singleton.Instance.RaiseLayoutDataUpdated();
			}
		}
	}
}
