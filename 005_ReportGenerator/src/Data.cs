/*
 * Models one report paragraph as free text plus a list of numbered value tokens such as
 * "%VALUE_1%", each paired with a ParagraphData that records the data kind, the property it refers
 * to and how its text is post-processed (rich-text removal, find/replace rules held as
 * TextReplacement items). ParagraphElement keeps one entry selected in CurrentParagraphData and
 * exposes that entry's settings through its own proxy properties, so an editor can bind to the
 * element while the user switches between tokens. PropertyQuery carries the lookup settings for a
 * token, and DocumentFormatCollection holds the ordered elements of a document layout.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;

namespace ReportGenerator
{
    /// <summary>
    /// A document element of paragraph type; its ParagraphData list and current selection are its
    /// only mutable state, and the proxy properties below read and write through the selection.
    /// </summary>
    public class ParagraphElement : iDocumentElement, INotifyPropertyChanged
    {
        public ElementTypes Type { get; } = ElementTypes.Paragraph;

        /// <summary>
        /// Exposed directly by the ParagraphDataCollection getter, so callers can add or remove
        /// entries without going through AddProperty and without any change notification.
        /// </summary>
        private List<ParagraphData> _paragraphDataCollection = new List<ParagraphData>();
        private string _additionalText = string.Empty;
        /// <summary>
        /// Null means nothing is selected: every proxy getter then returns a default value and
        /// every proxy setter does nothing.
        /// </summary>
        private ParagraphData _currentParagraphData;
        private string _description = string.Empty;
        private bool _hideWhenAnyPropertyEmpty;
        private bool _hideColumnWhenAnyPropertyEmpty;
        private bool _hideAncestorWhenAnyPropertyEmpty;
        private bool _useCustomSpacing;
        private int _spaceBefore;
        private int _spaceAfter;

        /// <summary>
        /// The optional argument defaults to an empty string, so a new element starts with no text
        /// and an empty token list.
        /// </summary>
        public ParagraphElement(string text = "")
        {
            this.Text = text;
        }

        public List<ParagraphData> ParagraphDataCollection
        {
            get
            {
                return this._paragraphDataCollection;
            }
        }

        public ParagraphData CurrentParagraphData {

            get
            {
                return this._currentParagraphData;
            }

            // The setter accepts any ParagraphData, including one that is not in the collection;
            // it only stores it and raises the notification.
            set
            {
                this._currentParagraphData = value;

                this.NotifyPropertyChanged("CurrentParagraphData");
            }
        }

        /// <summary>
        /// With no selection this reports None, while a freshly created ParagraphData reports Text,
        /// so the result differs between "nothing selected" and "new token selected".
        /// </summary>
        public DataTypes DataType {

            get
            {
                return this._currentParagraphData?.DataType ?? DataTypes.None;
            }

            // Writes through the proxies do not raise this element's PropertyChanged; the selected
            // ParagraphData raises its own event instead, which holds for each proxy except
            // PackagePropertyType and PropertyQuery.
            set
            {
                if (this._currentParagraphData != null)
                {
                    this._currentParagraphData.DataType = value;
                }
            }
        }

        public PropertyTypes PropertyType
        {
            get
            {
                return this._currentParagraphData?.PropertyType ?? PropertyTypes.None;
            }

            set
            {
                if (this._currentParagraphData != null)
                {
                    this._currentParagraphData.PropertyType = value;
                }
            }
        }

        public StoryboardPropertyTypes StoryboardPropertyType
        {
            get
            {
                return this._currentParagraphData?.StoryboardPropertyType ?? StoryboardPropertyTypes.None;
            }

            set
            {
                if (this._currentParagraphData != null)
                {
                    this._currentParagraphData.StoryboardPropertyType = value;
                }
            }
        }

        public AssetPropertyTypes AssetPropertyType
        {
            get
            {
                return this._currentParagraphData?.AssetPropertyType ?? AssetPropertyTypes.None;
            }

            set
            {
                if (this._currentParagraphData != null)
                {
                    this._currentParagraphData.AssetPropertyType = value;
                }
            }
        }

        /// <summary>
        /// The fallbacks Start and Title match the field defaults in ParagraphData, so these two
        /// proxies read the same with no selection as for a new token.
        /// </summary>
        public LocationPropertyTypes LocationPropertyType
        {
            get
            {
                return this._currentParagraphData?.LocationPropertyType ?? LocationPropertyTypes.Start;
            }

            set
            {
                if (this._currentParagraphData != null)
                {
                    this._currentParagraphData.LocationPropertyType = value;
                }
            }
        }

        public LocationDisplayTypes LocationDisplayType
        {
            get
            {
                return this._currentParagraphData?.LocationDisplayType ?? LocationDisplayTypes.Title;
            }

            set
            {
                if (this._currentParagraphData != null)
                {
                    this._currentParagraphData.LocationDisplayType = value;
                }
            }
        }
        public PackagePropertyTypes PackagePropertyType
        {
            get
            {
                return this._currentParagraphData?.PackagePropertyType ?? PackagePropertyTypes.None;
            }

            set
            {
                if (this._currentParagraphData != null)
                {
                    this._currentParagraphData.PackagePropertyType = value;
                }
            }
        }
        /// <summary>
        /// With no selection a new PropertyQuery is built on every read, and edits made to that
        /// returned object are not kept anywhere.
        /// </summary>
        public PropertyQuery PropertyQuery
        {
            get
            {
                return this._currentParagraphData?.PropertyQuery ?? new PropertyQuery();
            }

            set
            {
                if (this._currentParagraphData != null)
                {
                    this._currentParagraphData.PropertyQuery = value;
                }
            }
        }

        /// <summary>
        /// Backed by _additionalText; stored as given, null included, and raises no notification.
        /// </summary>
        public string Text
        {
            get
            {
                return this._additionalText;
            }

            set
            {
                this._additionalText = value;
            }
        }

        /// <summary>
        /// Each hide flag only stores its value and raises PropertyChanged under its own property
        /// name.
        /// </summary>
        public bool HideWhenAnyPropertyEmpty
        {
            get
            {
                return this._hideWhenAnyPropertyEmpty;
            }

            set
            {
                this._hideWhenAnyPropertyEmpty = value;
                this.NotifyPropertyChanged("HideWhenAnyPropertyEmpty");
            }
        }

        public bool HideColumnWhenAnyPropertyEmpty
        {
            get
            {
                return this._hideColumnWhenAnyPropertyEmpty;
            }

            set
            {
                this._hideColumnWhenAnyPropertyEmpty = value;
                this.NotifyPropertyChanged("HideColumnWhenAnyPropertyEmpty");
            }
        }


        public bool HideAncestorWhenAnyPropertyEmpty
        {
            get
            {
                return this._hideAncestorWhenAnyPropertyEmpty;
            }

            set
            {
                this._hideAncestorWhenAnyPropertyEmpty = value;
                this.NotifyPropertyChanged("HideAncestorWhenAnyPropertyEmpty");
            }
        }

        public bool UseCustomSpacing
        {
            get
            {
                return this._useCustomSpacing;
            }

            set
            {
                this._useCustomSpacing = value;
                this.NotifyPropertyChanged("UseCustomSpacing");
            }
        }

        /// <summary>
        /// Neither spacing value is range-checked, so zero and negative numbers are stored as
        /// given.
        /// </summary>
        public int SpaceBefore
        {
            get
            {
                return this._spaceBefore;
            }

            set
            {
                this._spaceBefore = value;
                this.NotifyPropertyChanged("SpaceBefore");
            }
        }

        public int SpaceAfter
        {
            get
            {
                return this._spaceAfter;
            }

            set
            {
                this._spaceAfter = value;
                this.NotifyPropertyChanged("SpaceAfter");
            }
        }

        /// <summary>
        /// The shared layout-updated event is raised first, then this element's own Description
        /// notification.
        /// </summary>
        public string Description
        {
            get
            {
                return this._description;
            }

            set
            {
                this._description = value;

                Singleton.Instance.RaiseLayoutDataUpdated();
                this.NotifyPropertyChanged("Description");
            }
        }

        public event PropertyChangedEventHandler PropertyChanged;

        protected void NotifyPropertyChanged(string info)
        {
            this.PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(info));
        }

        public void AddProperty()
        {
            // Tokens are numbered from the current count plus one, so an empty list gets
            // "%VALUE_1%" and a list of three gets "%VALUE_4%". If that token is already in use,
            // the number is raised until it is free.
            int number = this._paragraphDataCollection.Count + 1;
            // The match ignores case, so an existing "%value_4%" also blocks number 4; the loop
            // ends because the list is finite.
            while (this._paragraphDataCollection.Any(x => string.Equals(x.Token, string.Format("%VALUE_{0}%", number), StringComparison.OrdinalIgnoreCase)))
            {
                number++;
            }
            // The new entry starts with the ParagraphData defaults (Text data type, Start and
            // Title location settings) and is not made the current selection.
            this._paragraphDataCollection.Add(new ParagraphData(string.Format("%VALUE_{0}%", number)));
        }

        /// <summary>
        /// Clears the selection whenever prop is non-null, even if prop was not the selected entry
        /// or not in the list, and then raises CurrentParagraphData so bound views refresh.
        /// </summary>
        public void RemoveProperty(ParagraphData prop)
        {
            try
            {
                if (prop != null)
                {
                    this._currentParagraphData = null;
                    this._paragraphDataCollection.Remove(prop);
                    NotifyPropertyChanged("CurrentParagraphData");

                }
            }
            catch {}

        }

        /// <summary>
        /// Matches the token case-insensitively through ToLower and removes only the first match;
        /// the selection is left as it is and no notification is raised, so CurrentParagraphData
        /// can still point to the removed entry.
        /// </summary>
        public void RemoveProperty(String token)
        {
            try
            {
                if (token != null)
                {
                    // An entry whose Token is null makes ToLower throw here; the empty catch
                    // absorbs it and the list stays unchanged.
                    ParagraphData ppd = this._paragraphDataCollection.Find(x => x.Token.ToLower() == token.ToLower());
                    if (ppd != null)
                    {
                        this._paragraphDataCollection.Remove(ppd);
                    }
                }
            }
            catch { }
        }


        /// <summary>
        /// Returns the first entry whose token matches ignoring case, or null when none does; token
        /// must not be null, since this method has no try block around the ToLower call.
        /// </summary>
        public ParagraphData GetDataFromToken(string token)
        {
            ParagraphData p = this._paragraphDataCollection.Find(x => x.Token.ToLower() == token.ToLower());
            return p;

        }
    }


    /// <summary>
    /// One find/replace rule for a token's text; UseRegex marks whether Find is a pattern or
    /// literal text.
    /// </summary>
    public class TextReplacement : INotifyPropertyChanged
    {
        private string _find = string.Empty;
        private string _replace = string.Empty;
        private bool _useRegex;

        public string Find
        {
            get
            {
                return this._find;
            }
            set
            {
                // Null is stored as an empty string, so Find and Replace never return null.
                this._find = value ?? string.Empty;
                this.NotifyPropertyChanged("Find");
            }
        }
        public string Replace
        {
            get
            {
                return this._replace;
            }
            set
            {
                this._replace = value ?? string.Empty;
                this.NotifyPropertyChanged("Replace");
            }
        }
        public bool UseRegex
        {
            get
            {
                return this._useRegex;
            }
            set
            {
                this._useRegex = value;
                this.NotifyPropertyChanged("UseRegex");
            }
        }

        public event PropertyChangedEventHandler PropertyChanged;

        protected void NotifyPropertyChanged(string info)
        {
            this.PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(info));
        }
    }

    /// <summary>
    /// Settings for a single token; a new instance defaults to the Text data type, None for the
    /// property kinds, Start and Title for location, and an empty PropertyQuery.
    /// </summary>
    public class ParagraphData : INotifyPropertyChanged
    {
        string _token = string.Empty;
        bool _useFindReplace = false;
        DataTypes _dataType = DataTypes.Text;
        PropertyTypes _propertyType = PropertyTypes.None;
        StoryboardPropertyTypes _storyboardPropertyType = StoryboardPropertyTypes.None;
        AssetPropertyTypes _assetPropertyType = AssetPropertyTypes.None;
        LocationPropertyTypes _locationPropertyType = LocationPropertyTypes.Start;
        LocationDisplayTypes _locationDisplayType = LocationDisplayTypes.Title;
        PackagePropertyTypes _packagePropertyType = PackagePropertyTypes.None;
        PropertyQuery _propertyQuery = new PropertyQuery();
        bool _removeRichText = false;


        private ObservableCollection<TextReplacement> _textReplacements = new ObservableCollection<TextReplacement>();

        public ParagraphData(string token)
        {
            this.Token = token;
        }

        public string Token
        {
            get
            {
                return this._token;
            }
            set
            {
                this._token = value;
                // An empty property name in PropertyChangedEventArgs tells listeners that all
                // properties changed, so a binding re-reads every value after any of these
                // setters.
                this.NotifyPropertyChanged("");
            }
        }

        public DataTypes DataType
        {
            get
            {
                return this._dataType;
            }
            set
            {
                this._dataType = value;
                this.NotifyPropertyChanged("");
            }
        }

        public PropertyTypes PropertyType
        {
            get
            {
                return this._propertyType;
            }
            set
            {
                this._propertyType = value;
                this.NotifyPropertyChanged("");
            }
        }

        public StoryboardPropertyTypes StoryboardPropertyType
        {
            get
            {
                return this._storyboardPropertyType;
            }
            set
            {
                this._storyboardPropertyType = value;
                this.NotifyPropertyChanged("");
            }
        }

        public AssetPropertyTypes AssetPropertyType
        {
            get
            {
                return this._assetPropertyType;
            }
            set
            {
                this._assetPropertyType = value;
                this.NotifyPropertyChanged("");
            }
        }

        public LocationPropertyTypes LocationPropertyType
        {
            get
            {
                return this._locationPropertyType;
            }
            set
            {
                this._locationPropertyType = value;
                this.NotifyPropertyChanged("");
            }
        }

        public LocationDisplayTypes LocationDisplayType
        {
            get
            {
                return this._locationDisplayType;
            }
            set
            {
                this._locationDisplayType = value;
                this.NotifyPropertyChanged("");
            }
        }

        public PackagePropertyTypes PackagePropertyType
        {
            get
            {
                return this._packagePropertyType;
            }

            // This setter raises no notification, so bound views do not see the change until
            // another property raises the empty-name event.
            set
            {
                this._packagePropertyType = value;
            }

        }

        public PropertyQuery PropertyQuery
        {
            get
            {
                return this._propertyQuery;
            }
            // Stores the reference without notification; the default instance is created per
            // ParagraphData, so queries are not shared between tokens unless assigned.
            set
            {
                this._propertyQuery = value;
            }
        }


        public bool RemoveRichText
        {
            get
            {
                return this._removeRichText;
            }
            set
            {
                this._removeRichText = value;
                this.NotifyPropertyChanged("");
            }
        }
        public bool UseFindReplace
        {
            get
            {
                return this._useFindReplace;
            }
            set
            {
                this._useFindReplace = value;
                // Unlike the other setters, this one raises its notification under its own name.
                this.NotifyPropertyChanged("UseFindReplace");
            }
        }

        public ObservableCollection<TextReplacement> TextReplacements
        {
            get
            {
                return this._textReplacements;
            }
            set
            {
                // Null becomes a new empty collection; listeners attached to the previous
                // collection stay attached to that old instance.
                this._textReplacements = value ?? new ObservableCollection<TextReplacement>();
                this.NotifyPropertyChanged("TextReplacements");
            }
        }

        public event PropertyChangedEventHandler PropertyChanged;

        protected void NotifyPropertyChanged(string info)
        {
            this.PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(info));
        }

    }

    /// <summary>
    /// Lookup settings for a token; every member defaults to null except PropertyIndex, which is 1,
    /// and PropertyName, which is an empty string.
    /// </summary>
    public class PropertyQuery
    {
        public object PropertyIndex { get => _propertyIndex; set => _propertyIndex = value; }
        /// <summary>
        /// Typed as object, so it holds the boxed int 1 by default but can hold a value of any
        /// type.
        /// </summary>
        private object _propertyIndex = 1;

        public string ChildElementCollectionName { get; set; }

        public string ChildElementName { get; set; }

        public string ActionType { get; set; }
        public string PropertyName { get => _propertyName; set => _propertyName = value; }
        private string _propertyName = string.Empty;
        public string CanvasElementName { get; set; }
        public string ElementType { get; set; }
        public string WhereProperty { get; set; }
        public string WhereValue { get; set; }
        public bool StartsWith { get; set; }
    }


    /// <summary>
    /// An observable, ordered list of document elements with a display name.
    /// </summary>
    public class DocumentFormatCollection : ObservableCollection<iDocumentElement>
    {
        public string Name { get; set; }

        /// <summary>
        /// The base constructor copies the element references into a new list, so both collections
        /// share the same elements; Name is not copied and starts null.
        /// </summary>
        public DocumentFormatCollection(DocumentFormatCollection other)
            : base(other)
        {
        }

        public DocumentFormatCollection()
        {
        }

        /// <summary>
        /// True when at least one element is a PageBreakElement or a subclass of it; an empty
        /// collection gives false.
        /// </summary>
        public bool ContainsPageBreakElement()
        {
            return this.OfType<PageBreakElement>().Any();
        }
    }


    /// <summary>
    /// Static settable values shared by the whole process; Port defaults to 0 and both strings to
    /// null until assigned.
    /// </summary>
    class EnvironmentProps
    {
        public static int Port { get; set; }
        public static string Instanceid { get; set; }
        public static string Hwndparent { get; set; }
    }

    /// <summary>
    /// Declares no members apart from its parameterless constructor.
    /// </summary>
    public class LayoutSequenceData2
    {
        public LayoutSequenceData2() { }
    }

}
