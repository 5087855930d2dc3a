namespace Impression.DB
{
    /// <summary>Kinds of project database. Callers name the two stores differently (Mdb, MDB and
    /// Impression2 for the file project; SqlServer and SQL): the names are aliases of one value.</summary>
    public enum DatabaseTypes
    {
        Unknown = 0,
        Mdb = 1,
        MDB = Mdb,
        SqlServer = 2,
        SQL = SqlServer,
        Impression2 = Mdb,
        Invalid = 3
    }

    /// <summary>What a user may do in a project database, in rising order.</summary>
    public enum DatabaseAccessRights
    {
        None = 0,
        ReadOnly = 1,
        ReadWrite = 2,
        Administrator = 3,
        Superuser = 4
    }

    /// <summary>Kinds of lesson lock. The read kinds (ReadLesson, ReadOnly, ViewLesson,
    /// LaunchLesson) are one value, as are the edit kinds (EditLesson, Editor, Impression: the
    /// authoring program's own edit lock).</summary>
    public enum LessonLockTypes
    {
        ReadLesson = 0,
        ReadOnly = ReadLesson,
        ViewLesson = ReadLesson,
        LaunchLesson = ReadLesson,
        EditLesson = 1,
        Editor = EditLesson,
        Impression = EditLesson,
        Administrator = 2,
        Closed = 3,
        LMS = 4,
        ContentServer = 5
    }
}
