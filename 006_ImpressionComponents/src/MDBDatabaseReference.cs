/*
 * Identifies an MDB content database by its file name. It writes that name into the base
 * reference's JSON under "filename", reads it back, compares references by it, and reopens the
 * database from it.
 */
using System;

using Impression.DB;

using Newtonsoft.Json.Linq;

namespace Impression.Components
{
    public class MDBDatabaseReference : DatabaseReference
    {
        public override DatabaseTypes DatabaseType { get; protected set; }

        public String Filename { get; protected set; }

        protected internal MDBDatabaseReference(MDBContentDatabase database) : base(database)
        {
            this.Filename = database.Filename;
        }

        protected internal MDBDatabaseReference(JObject json) : base(json)
        {
            this.Filename = (String)json["filename"];
        }

        protected internal override JObject ToJson()
        {
            JObject jo = base.ToJson();
            jo["filename"] = Filename;
            return jo;
        }

        protected internal override Boolean IsReferenceOf(ContentDatabase database)
        {
            // Both names are lowercased before comparing, so "C:\Data\A.mdb" and "c:\data\a.mdb"
            // count as the same database. A database of any other type never matches.
            return ( (database != null) &&
                     (database is MDBContentDatabase) &&
                     ((database as MDBContentDatabase).Filename.ToLower() == Filename.ToLower()) );
        }

        protected internal override Boolean IsReferenceOf(DatabaseReference reference)
        {
            return ((reference != null) &&
                     (reference is MDBDatabaseReference) &&
                     ((reference as MDBDatabaseReference).Filename.ToLower() == Filename.ToLower()));
        }

        public override ContentDatabase GetDatabase()
        {
            // Each call creates a new MDBContentDatabase from the stored file name; no instance is
            // cached.
            return new MDBContentDatabase(Filename);
        }
    }
}
