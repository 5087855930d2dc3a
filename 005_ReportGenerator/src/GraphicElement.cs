/*
 * Presents a graphic in the report layout as a bindable object: a file path plus a GraphicData
 * instance whose settings are exposed through forwarding properties. Most setters write into the
 * current GraphicData and raise PropertyChanged with the property's name, so bound views refresh.
 * The type, storyboard, asset and query setters write without raising it. Replacing
 * CurrentGraphicData swaps every forwarded value at once, but raises a notification only under its
 * own name.
 */
using Impression.Persistence;
using System.ComponentModel;

namespace ReportGenerator
{
	public class GraphicElement : iDocumentElement, INotifyPropertyChanged
    {
		public ElementTypes Type { get; } = ElementTypes.Graphic; // Graphic type
        public string FileUri { get; set; } = string.Empty; // Path to the graphic file
        private GraphicData _currentGraphicData = new GraphicData();
        /// <summary>
        /// The file path defaults to empty, which makes GraphicSource resolve to Property until a
        /// source is set explicitly.
        /// </summary>
        public GraphicElement(string fileUri = "")
        {
			FileUri = fileUri;
        }

        public GraphicData CurrentGraphicData
        {
            get { return _currentGraphicData; }
            set
            {
                _currentGraphicData = value;
                NotifyPropertyChanged("CurrentGraphicData");
            }
        }

        // Convenience properties to access CurrentGraphicData properties
        public PropertyTypes PropertyType
        {
            // These first four forwarders fall back to defaults when there is no data object and
            // ignore sets in that case. None of them raises a change notification.
            get { return _currentGraphicData?.PropertyType ?? PropertyTypes.None; }
            set
            {
                if (_currentGraphicData != null)
                    _currentGraphicData.PropertyType = value;
            }
        }

        public StoryboardPropertyTypes StoryboardPropertyType
        {
            get { return _currentGraphicData?.StoryboardPropertyType ?? StoryboardPropertyTypes.None; }
            set
            {
                if (_currentGraphicData != null)
                    _currentGraphicData.StoryboardPropertyType = value;
            }
        }

        public AssetPropertyTypes AssetPropertyType
        {
            get { return _currentGraphicData?.AssetPropertyType ?? AssetPropertyTypes.None; }
            set
            {
                if (_currentGraphicData != null)
                    _currentGraphicData.AssetPropertyType = value;
            }
        }
		public PropertyQuery PropertyQuery
		{
			// The getter yields null when there is no data object.
			get { return _currentGraphicData?.PropertyQuery ?? null; }
			set
			{
				if (_currentGraphicData != null)
					_currentGraphicData.PropertyQuery = value;
			}
		}

		public bool UseCustomDimensions
        {
            get { return _currentGraphicData?.UseCustomDimensions ?? false; }
            set
            {
                // Unlike the forwarders above, this setter and the later ones dereference the data
                // object directly, so CurrentGraphicData must be non-null when they are set.
                _currentGraphicData.UseCustomDimensions = value;
                NotifyPropertyChanged("UseCustomDimensions");
            }
        }

        public int CustomWidth
        {
            // Both dimension getters also need a non-null data object.
            get { return _currentGraphicData.CustomWidth; }
            set
            {
                _currentGraphicData.CustomWidth = value;
                NotifyPropertyChanged("CustomWidth");
            }
        }

        public int CustomHeight
        {
            get { return _currentGraphicData.CustomHeight; }
            set
            {
                _currentGraphicData.CustomHeight = value;
                NotifyPropertyChanged("CustomHeight");
            }
        }

        public GraphicHorizontalAlignment HorizontalAlignment
        {
            get { return _currentGraphicData?.HorizontalAlignment ?? GraphicHorizontalAlignment.Left; }
            set
            {
                _currentGraphicData.HorizontalAlignment = value;
                NotifyPropertyChanged("HorizontalAlignment");
            }
        }

        public GraphicVerticalAlignment VerticalAlignment
        {
            get { return _currentGraphicData?.VerticalAlignment ?? GraphicVerticalAlignment.Top; }
            set
            {
                _currentGraphicData.VerticalAlignment = value;
                NotifyPropertyChanged("VerticalAlignment");
            }
        }

        public int MarginLeft
        {
            get { return _currentGraphicData?.MarginLeft ?? 0; }
            set
            {
                _currentGraphicData.MarginLeft = value;
                NotifyPropertyChanged("MarginLeft");
            }
        }

        public int MarginTop
        {
            get { return _currentGraphicData?.MarginTop ?? 0; }
            set
            {
                _currentGraphicData.MarginTop = value;
                NotifyPropertyChanged("MarginTop");
            }
        }

        public int MarginRight
        {
            get { return _currentGraphicData?.MarginRight ?? 0; }
            set
            {
                _currentGraphicData.MarginRight = value;
                NotifyPropertyChanged("MarginRight");
            }
        }

        public int MarginBottom
        {
            get { return _currentGraphicData?.MarginBottom ?? 0; }
            set
            {
                _currentGraphicData.MarginBottom = value;
                NotifyPropertyChanged("MarginBottom");
            }
        }

        public bool HideWhenPropertyEmpty
        {
            get { return _currentGraphicData?.HideWhenPropertyEmpty ?? false; }
            set
            {
                _currentGraphicData.HideWhenPropertyEmpty = value;
                NotifyPropertyChanged("HideWhenPropertyEmpty");
            }
        }

        public bool HideColumnWhenPropertyEmpty
        {
            get { return _currentGraphicData?.HideColumnWhenPropertyEmpty ?? false; }
            set
            {
                _currentGraphicData.HideColumnWhenPropertyEmpty = value;
                NotifyPropertyChanged("HideColumnWhenPropertyEmpty");
            }
        }

        public bool HideAncestorWhenPropertyEmpty
        {
            get { return _currentGraphicData?.HideAncestorWhenPropertyEmpty ?? false; }
            set
            {
                _currentGraphicData.HideAncestorWhenPropertyEmpty = value;
                NotifyPropertyChanged("HideAncestorWhenPropertyEmpty");
            }
        }

        public GraphicSourceTypes GraphicSource
        {
            get
            {
                // Without a data object the source reads as Property.
                if (_currentGraphicData == null)
                    return GraphicSourceTypes.Property;

                // An explicitly stored source always wins.
                if (_currentGraphicData.GraphicSource.HasValue)
                    return _currentGraphicData.GraphicSource.Value;

                // Otherwise the source is inferred. It is Property when a property type is chosen
                // or there is no file path, and File only when the type is None and FileUri has
                // text, for example logo.png.
                return _currentGraphicData.PropertyType != PropertyTypes.None || string.IsNullOrWhiteSpace(FileUri)
                    ? GraphicSourceTypes.Property
                    : GraphicSourceTypes.File;
            }
            set
            {
                // Without a data object the set is ignored and no notification is raised.
                if (_currentGraphicData == null)
                    return;

                _currentGraphicData.GraphicSource = value;
                NotifyPropertyChanged("GraphicSource");
            }
        }

        public int CanvasScale
        {
            // The fallback of 2 matches the default held by GraphicData.
            get { return _currentGraphicData?.CanvasScale ?? 2; }
            set
            {
                _currentGraphicData.CanvasScale = value;
                NotifyPropertyChanged("CanvasScale");
            }
        }

		public event PropertyChangedEventHandler PropertyChanged;
		protected void NotifyPropertyChanged(string info)
		{
			// The null-conditional invoke means raising the event with no subscribers does
			// nothing.
			PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(info));
		}
		private string _description = string.Empty;
		public string Description
		{
			get
			{
				return _description;
			}
			set
			{
				// Both notifications fire after the new value is stored: the layout-wide update
				// first, then this object's own PropertyChanged.
				_description = value;
				Singleton.Instance.RaiseLayoutDataUpdated();
				this.NotifyPropertyChanged("Description");
			}
		}
    }
}
