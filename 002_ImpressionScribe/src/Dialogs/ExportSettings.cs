/*
 * Plain holder that carries the database, lesson, export path and selected maps between export
 * steps. The constructor sets only the database and lesson, so SelectedMaps starts null.
 */
using Impression.DB;
using Impression.Persistence;

namespace ImpressionScribe.Dialogs
{
    public class ExportSettings
    {
        public ContentDatabase Database;
        public Lesson Lesson;
        public string ExportPath = string.Empty;
        public LessonMapCollection SelectedMaps;

        public ExportSettings(ContentDatabase db, Lesson lesson)
        {
            this.Lesson = lesson;
            this.Database = db;
        }
    }
}
