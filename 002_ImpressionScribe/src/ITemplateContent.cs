namespace ImpressionScribe
{
    /// <summary>
    /// One section of a storyboard template (layout, viewer HTML, styles, code) as an editor hands it
    /// over to be saved; ToString gives the text as it goes into the template.
    /// </summary>
    public interface ITemplateContent
    {
        string ToString();
    }
}
