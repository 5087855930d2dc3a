/*
 * Pairs a save location with its display caption; both start null.
 */
namespace ImpressionScribe.Dialogs
{
    public class SaveLocation
    {
        public string Location { get; set; }
        public string Caption { get; set; }

        public SaveLocation()
        {
        }
    }
}
