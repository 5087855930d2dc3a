using System.Data.Common;
using System.IO;
using Impression.Database.SQLite;

namespace Impression.DB
{
    /// <summary>
    /// A project kept in one file (named .mdb): a SQLite database at that path. A new project's
    /// file is a copy of the empty template; its tables are made when it is first validated.
    /// The user of a file project has every right.
    /// </summary>
    public class MDBContentDatabase : ContentDatabase
    {
        public MDBContentDatabase(string filename) : this(filename, null, null) { }

        public MDBContentDatabase(string filename, string currentUser, string currentMachine) : base(currentUser, currentMachine)
        {
            Filename = filename ?? "";
        }

        public string Filename { get; private set; }

        public string DirectoryName { get { return Path.GetDirectoryName(Filename); } }

        /// <summary>The course title, or the file's name when none is stored or the file can't be read.</summary>
        public override string Title
        {
            get
            {
                try
                {
                    string title = File.Exists(Filename) ? Course.StoredTitle() : null;
                    if (!string.IsNullOrEmpty(title)) return title;
                }
                catch (DbException) { }
                return Path.GetFileNameWithoutExtension(Filename);
            }
        }

        public override DatabaseTypes DatabaseType { get { return DatabaseTypes.Mdb; } }

        public override DatabaseAccessRights AccessRights { get { return DatabaseAccessRights.Administrator; } }

        protected internal override DbConnection OpenConnection() { return SqliteFiles.Open(Filename); }

        protected override string Identity { get { return Path.GetFullPath(Filename); } }
    }
}
