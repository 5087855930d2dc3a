/*
 * Holds the settings of one graphic placement: which property or source supplies the image,
 * optional fixed dimensions, alignment, margins, rules for hiding the graphic or its column or
 * ancestor when the property is empty, and a canvas scale. Every property is a plain field wrapper
 * with no validation and no change notification. GraphicElement forwards to an instance of this
 * class and raises the notifications itself.
 */
namespace ReportGenerator
{
	public class GraphicData
	{
		// Properties for the GraphicElement
		private PropertyTypes _propertyType = PropertyTypes.None;
		private StoryboardPropertyTypes _storyboardPropertyType = StoryboardPropertyTypes.None;
		private AssetPropertyTypes _assetPropertyType = AssetPropertyTypes.None;
		/// <summary>
		/// Each instance starts with its own new query object rather than null, so readers need no
		/// null check unless a caller assigns null.
		/// </summary>
		private PropertyQuery _propertyQuery = new PropertyQuery();
		/// <summary>
		/// Custom width and height start at zero and are stored whether or not this flag is set.
		/// </summary>
		private bool _useCustomDimensions = false;
		private int _customWidth = 0;
		private int _customHeight = 0;
		private GraphicHorizontalAlignment _horizontalAlignment = GraphicHorizontalAlignment.Left;
		private GraphicVerticalAlignment _verticalAlignment = GraphicVerticalAlignment.Top;
		private int _marginLeft = 0;
		private int _marginTop = 0;
		private int _marginRight = 0;
		private int _marginBottom = 0;
		/// <summary>
		/// The three hide flags are independent and all default to off; nothing here enforces any
		/// combination of them.
		/// </summary>
		private bool _hideWhenPropertyEmpty = false;
		private bool _hideColumnWhenPropertyEmpty = false;
		private bool _hideAncestorWhenPropertyEmpty = false;
		/// <summary>
		/// Null means no source was chosen. GraphicElement then infers one from the property type
		/// and the file path.
		/// </summary>
		private GraphicSourceTypes? _graphicSource = null;
		private int _canvasScale = 2;  // Default: 2x scale for high quality

		public PropertyTypes PropertyType
		{
			get { return _propertyType; }
			set { _propertyType = value; }
		}

		public StoryboardPropertyTypes StoryboardPropertyType
		{
			get { return _storyboardPropertyType; }
			set { _storyboardPropertyType = value; }
		}

		public AssetPropertyTypes AssetPropertyType
		{
			get { return _assetPropertyType; }
			set { _assetPropertyType = value; }
		}

		public PropertyQuery PropertyQuery
		{
			get { return _propertyQuery; }
			set { _propertyQuery = value; }
		}

		public bool UseCustomDimensions
		{
			get { return _useCustomDimensions; }
			set { _useCustomDimensions = value; }
		}

		public int CustomWidth
		{
			get { return _customWidth; }
			set { _customWidth = value; }
		}

		public int CustomHeight
		{
			get { return _customHeight; }
			set { _customHeight = value; }
		}

		public GraphicHorizontalAlignment HorizontalAlignment
		{
			get { return _horizontalAlignment; }
			set { _horizontalAlignment = value; }
		}

		public GraphicVerticalAlignment VerticalAlignment
		{
			get { return _verticalAlignment; }
			set { _verticalAlignment = value; }
		}

		public int MarginLeft
		{
			get { return _marginLeft; }
			set { _marginLeft = value; }
		}

		public int MarginTop
		{
			get { return _marginTop; }
			set { _marginTop = value; }
		}

		public int MarginRight
		{
			get { return _marginRight; }
			set { _marginRight = value; }
		}

		public int MarginBottom
		{
			get { return _marginBottom; }
			set { _marginBottom = value; }
		}

		public bool HideWhenPropertyEmpty
		{
			get { return _hideWhenPropertyEmpty; }
			set { _hideWhenPropertyEmpty = value; }
		}

		public bool HideColumnWhenPropertyEmpty
		{
			get { return _hideColumnWhenPropertyEmpty; }
			set { _hideColumnWhenPropertyEmpty = value; }
		}

		public bool HideAncestorWhenPropertyEmpty
		{
			get { return _hideAncestorWhenPropertyEmpty; }
			set { _hideAncestorWhenPropertyEmpty = value; }
		}

		public GraphicSourceTypes? GraphicSource
		{
			get { return _graphicSource; }
			set { _graphicSource = value; }
		}

		public int CanvasScale
		{
			get { return _canvasScale; }
			set { _canvasScale = value; }
		}
	}
}
