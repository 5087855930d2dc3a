/*
 * Settings shared across the import steps: the database, the current lesson and the lesson to
 * import, the source path, ID-generation and milestone flags, the chosen method and location, the
 * selected maps, mismatched classifications, and the owning wizard. Defaults turn both ID options
 * on and the milestone off, with method Unknown and location NA. ImportLesson and SelectedMaps
 * start null.
 */
using System.Collections.Generic;
using Impression.DB;
using Impression.Persistence;
using Impression.Editors.DataEditors;

namespace ImpressionScribe.Dialogs
{
    public class ImportSettings
    {
        public ContentDatabase Database;
        public Lesson CurrentLesson;
        public Lesson ImportLesson;
        public string LessonPath = string.Empty;
        public bool GenerateSBIDs = true;
        public bool GenerateIdentifiers = true;
        public bool CreateMilestone = false;
        public ImportMethods ImportMethod = ImportMethods.Unknown;
        public ImportLocations ImportLocation = ImportLocations.NA;
        public LessonMapCollection SelectedMaps;
        public List<string> MismatchedClassifications = new List<string>();
        public ImportExportWizard importExportWizard;

        public ImportSettings(ContentDatabase db, Lesson lesson, ImportExportWizard importExportWizard)
        {
            this.CurrentLesson = lesson;
            this.Database = db;
            this.importExportWizard = importExportWizard;
        }
    }
}
