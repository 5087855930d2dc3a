namespace ImpressionScribe
{
    // The handlers of the events whose arguments are declared in App.xaml.cs and ApplicationLoader.cs.
    public delegate void ApplicationLoadedEventHandler(object sender, DatabaseLoadStatusEventArgs e);
    public delegate void MDBLoadedEventHandler(object sender, DatabaseLoadStatusEventArgs e);
    public delegate void TemplateChangedEventHandler(object sender, TemplateChangedEventArgs e);
    public delegate void TemplateLoadMesssageEventHandler(object sender, TemplateLoadMesssageChangedEventArgs e);
    public delegate void LessonChangedEventHandler(object sender, LessonChangedEventArgs e);
    public delegate void LessonMapChangedEventHandler(object sender, LessonMapChangedEventArgs e);
    public delegate void CommonLayoutChangedEventHandler(object sender, CommonLayoutChangedEventArgs e);
    public delegate void CommonPropertiesChangedEventHandler(object sender, CommonPropertiesChangedEventArgs e);
    public delegate void StoryboardCollectionChangedEventHandler(object sender, StoryboardCollectionChangedEventArgs e);
    public delegate void StoryboardLayoutConversionStartEventHandler(object sender, StoryboardLayoutConversionStartEventArgs e);
    public delegate void StoryboardLayoutConversionCompleteEventHandler(object sender, StoryboardLayoutConversionCompleteEventArgs e);
    public delegate void DatabaseConversionCompleteEventHandler(object sender, DatabaseConversionCompleteEventArgs e);
    public delegate void StoryboardDataConversionStatusEventHandler(object sender, StoryboardConversionStatusEventArgs e);
    public delegate void StoryboardDataConversionCompleteEventHandler(object sender, StoryboardDataConversionCompleteEventArgs e);
    public delegate void EditorSaveRequestEventHandler(object sender, EditorSaveRequestEventArgs e);
}
