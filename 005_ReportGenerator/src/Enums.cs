namespace ReportGenerator
{
    #region Data management
    
    /// <summary>Connection kind - stored in project file for deserialization</summary>
    public enum DataTypes
    {
        /// <summary>default value, should never see this stored in a JSON file</summary>
        None,

        /// <summary>handle DB load</summary>
        Text,

        /// <summary>Asset additional handling</summary>
        Asset,

        /// <summary>Number value</summary>
        Number,

        /// <summary>On(True) off(False) value for exceptions field</summary>
        Boolean,

        /// <summary>location range to show changes in map</summary>
        Location,

        /// <summary>Package kind selection</summary>
        Package
    }

    /// <summary>Kind of PropertyReference (for handling highlights, etc)</summary>
    public enum StoryboardPropertyTypes
    {
        /// <summary>not set yet</summary>
        None,

        /// <summary>The title field of the storyboard</summary>
        Title,

        /// <summary>The identifier such as Map, Narration, Lesson Plan, etc.</summary>
        Identifier,

        /// <summary>Any generic property in the properties collection</summary>
        PropertyName
    }

    /// <summary>Type of PropertyReference (for handling highlights, etc)</summary>
    public enum PropertyTypes
    {
        /// <summary>not set yet</summary>
        None,

        /// <summary>Property defined at the lesson level</summary>
        Lesson,

        /// <summary>Property defined at the storyboard level</summary>
        Storyboard,

        /// <summary>Property defined at the common level</summary>
        Common,

        /// <summary>Property defined at the common level for a child type</summary>
        CommonChildren,

        /// <summary>Property defined at the specific level for a storyboard</summary>
        Specific,

        /// <summary>Text defined at the canvas level, must be group ISTextObject and Dictionary of Dictionary key by format.type and property to resolve </summary>
        CanvasText,

        /// <summary>Mapping canvas gprahics types key by object kind and layer to resolve</summary>
        CanvasGraphic,

        /// <summary>Mapping canvas action style type, must be ActionCanvasObject kind with instance casting and List of Dictionary key by Format.media to resolve</summary>
        CanvasAction
    }

    /// <summary>STI Property types (for handling highlights, etc)</summary>
    public enum LocationPropertyTypes
    {
        /// <summary>default value, should not be stored in JSON files</summary>
        None,

        /// <summary>defines the start of a STI</summary>
        Start,

        /// <summary>Defines the end of an STI.</summary>
        End
    }
    
    /// <summary>Enum for showing changes in commit view</summary>
    public enum ChangeTypes
    {
        /// <summary>Data element is added</summary>
        Add,

        /// <summary>Change the order of elements in collection</summary>
        Move,

        /// <summary>Data element removed</summary>
        Delete
    }

    /// <summary>Ways to move an element within the document tree</summary>
    public enum MoveTypes
    {
        /// <summary>Element moved by drag and drop</summary>
        DragDrop = -1,

        /// <summary>Move element up</summary>
        Up = 0,

        /// <summary>Move element down</summary>
        Down = 1,

        /// <summary>Indent element</summary>
        Indent = 2,

        /// <summary>Outdent element</summary>
        Outdent = 3,

        /// <summary>Move element to the next root</summary>
        NextRoot = 4,

        /// <summary>Move element to the previous root</summary>
        PreviousRoot = 5
    }

    /// <summary>
    /// Values for what an Asset Editor is supposed to be getting </summary>
    public enum AssetPropertyTypes
    {
        /// <summary>default value, Should not be used</summary>
        None,

        /// <summary>get Path value</summary>
        Path,

        /// <summary>get Description value</summary>
        Description,

        /// <summary>get Source value</summary>
        Source
    }

    /// <summary>
    /// Provie options for driving behavior of package properties GraphicSource determination </summary>    
    public enum PackagePropertyTypes
    {
        /// <summary>default package behavior, should not exist in JSON template</summary>
        None,

        /// <summary>get folder name for base directory to iterate size specific image folders</summary>
        Folder,

        /// <summary>get the FULL path including filename and extension for the image, throw exception if file not found</summary>
        AssetPath,

        /// <summary>gets the description assoicated with the asset</summary>
        AssetDescription,

        /// <summary>gets the GraphicSourceTypes to use for the associated asset</summary>
        AssetSource
    }
    #endregion Data management

    #region Document generation

    /// <summary>Types of Element to format</summary>
    public enum ElementTypes
    {
        /// <summary>container implementing iDocumentContainer</summary>
        Row,

        /// <summary>container implementing iDocumentContainer</summary>
        Column,

        /// <summary>contains one or more text things in Runs</summary>
        Paragraph,

        /// <summary>A graphic representing a mapping canvas or standalone image</summary>
        Graphic,

        /// <summary>Introduce a new dimension to page output</summary>
        PageBreak
    }

    /// <summary>
    /// Used to define the source for graphic universally used for design time image import and report compositing</summary>
    public enum GraphicSourceTypes
    {
        /// <summary>Populate the graphic from a PropertyName key</summary>
        Property,

        /// <summary>Populate the graphic from a valid Filename (absolute or relative)</summary>
        File,

        /// <summary>Get the graphic from the MappingCanvasViewWidget</summary>
        Canvas
    }

    /// <summary>
    /// Allow end-user preference for graphic repostiioning</summary>
    public enum GraphicHorizontalAlignment
    {
        /// <summary>default alignment very likely for non-Map graphic elements</summary>
        Left,

        /// <summary>default alignment should match the data grid for Map rendering</summary>
        Center,

        /// <summary>Only used if GraphicWidthPercentage is less than 100%</summary>
        Right
    }

    /// <summary>
    /// Allow end-user preference for graphic repostiioning</summary>
    public enum GraphicVerticalAlignment
    {
        /// <summary>default alignment should follow the generator margin byt is overridden by HorizontalGraphicAlignment</summary>
        Top,

        /// <summary>default alignment should match the data grid for Map rendering</summary>
        Center,

        /// <summary>Only used if GraphicWidthPercentage is less than 100%</summary>
        Bottom,

        /// <summary>Leaves the containing table cell's vertical alignment as it is</summary>
        None
    }

    /// <summary>
    /// Defines what properties from the JSON tables can be displayed in Location property</summary>
    public enum LocationDisplayTypes
    {
        /// <summary>defaults to title, should user of class not set this value</summary>
        Title,

        /// <summary>Display either the LocationIdentifier or building and floor</summary>
        Identifier,

        /// <summary>Display both</summary>
        Both
    }

    /// <summary>
    /// Defines the various vertical alignment of DocumentColumn widgets</summary>
    public enum ColumnVerticalAlignment
    {
        /// <summary>default behavior should not need to be changed</summary>
        Top,

        /// <summary>Rarely used, children display in center of containing TableRow</summary>
        Center,

        /// <summary>Rarely used, children display at bottom of containing TableRow</summary>
        Bottom
    }

    /// <summary>Define the supported ways to add page breaks</summary>
    public enum PageBreakRules
    {
        /// <summary>Use the PageBreakBefore flag on the IDocumentElement instances</summary>
        Manual,

        /// <summary>Apply a page break after the last element of a Storyboard instance</summary>
        AfterStoryboard
    }

    /// <summary>Where page numbers are printed</summary>
    public enum PageNumberLocations
    {
        /// <summary>Page numbers in the page header</summary>
        Header,

        /// <summary>Page numbers in the page footer</summary>
        Footer
    }

    /// <summary>Printed page orientation</summary>
    public enum PageOrientation
    {
        /// <summary>Portrait printing</summary>
        Portrait,

        /// <summary>Landscape printing</summary>
        Landscape
    }

    /// <summary>Supported paper sizes</summary>
    public enum PaperSizes
    {
        /// <summary>US Letter</summary>
        Letter,

        /// <summary>ISO A4</summary>
        A4
    }
    #endregion Document generation
    
    #region Control Events

    /// <summary>Tell paren when the action style changes on a mapping canvas element</summary>
    /// <param name="sender">Event sender</param>
    /// <param name="e">Arguments</param>
    public delegate void LayoutMapChangedEventHandler(object sender, System.EventArgs e);

    /// <summary>Event for doubl element changed - part of the MapEditor MapChanged event</summary>
    /// <returns>nothing</returns>
    /// <param name="sender">event sender - pass to event subscribers</param>
    /// <param name="e">MapChangedEventArgs</param>
    public delegate void MapChangedEventHandler(object sender, MapChangedEventArgs e);

    /// <summary>Provide ReportDesigner knowledge of MapDesigner changes to mapping canvas structure</summary>
    /// <param name="sender">Event sender</param>
    /// <param name="e">Arguments</param>
    public delegate void SelectionChangedEventHandler(object sender, System.Windows.RoutedPropertyChangedEventArgs<object> e);

    /// <summary>Tell the containing control that an element has been deleted</summary>
    /// <param name="sender">Event sender</param>
    /// <param name="e">DeleteElementEventargs</param>
    public delegate void ElementDeleteRequestEventHandler(object sender, ElementDeleteRequestEventArgs e);

    /// <summary>Tell the containing control that an element has been requested</summary>
    /// <param name="sender">Event sender</param>
    /// <param name="e">ElementRequestEventArgs</param>
    public delegate void ElementRequestEventHandler(object sender, ElementRequestEventArgs e);
    #endregion Control events
}
