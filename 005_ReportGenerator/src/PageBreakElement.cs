namespace ReportGenerator
{
	/// <summary>
	/// A page break in the layout: ReportDocument writes a paragraph holding a page break where it
	/// stands. It has no settings of its own. Setting Description raises the layout-updated event.
	/// </summary>
	public class PageBreakElement : iDocumentElement
	{
		public ElementTypes Type { get; } = ElementTypes.PageBreak;
		private string _description = string.Empty;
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
