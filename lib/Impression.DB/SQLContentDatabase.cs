/*
 * Connects to a content catalog whose details come from a connector record, opening PostgreSQL
 * connections with the connector's encryption and timeout settings. The access rights are fixed
 * when the object is built.
 */
using System.Data.Common;
using Impression.DB.Tools;

namespace Impression.DB
{
    /// <summary>A project kept in a content database on the server that a connector lists.</summary>
    public class SQLContentDatabase : ContentDatabase
    {
        private readonly DatabaseAccessRights _rights;

        /// <summary>
        /// A null connector is tolerated here, giving null user and machine names and an empty data
        /// source. Null strings become empty.
        /// </summary>
        public SQLContentDatabase(SQLConnectorDatabase connector, int dbId, string catalog, string username, string password, string title, string description, DatabaseAccessRights accessRights)
            : base(connector?.CurrentUser, connector?.CurrentMachine)
        {
            Connector = connector;
            Record = new SQLConnectorDatabase.ContentDBQLDBRecord
            {
                DBId = dbId, Catalog = catalog ?? "", DataSource = connector?.ConnectorDataSource ?? "", Username = username ?? "",
                Password = password ?? "", Title = title ?? "", Description = description ?? ""
            };
            _rights = accessRights;
        }

        /// <summary>
        /// Keeps the connector's record object itself, without copying it.
        /// </summary>
        internal SQLContentDatabase(SQLConnectorDatabase connector, SQLConnectorDatabase.ContentDBQLDBRecord record, DatabaseAccessRights accessRights)
            : base(connector.CurrentUser, connector.CurrentMachine)
        {
            Connector = connector;
            Record = record;
            _rights = accessRights;
        }

        internal SQLConnectorDatabase.ContentDBQLDBRecord Record { get; private set; }

        public SQLConnectorDatabase Connector { get; private set; }
        public int DBId { get { return Record.DBId; } }
        public string ContentCatalog { get { return Record.Catalog; } }
        /// <summary>
        /// An empty record data source falls back to the connector's.
        /// </summary>
        public string ContentDataSource { get { return string.IsNullOrEmpty(Record.DataSource) ? Connector.ConnectorDataSource : Record.DataSource; } }
        public string ContentUsername { get { return Record.Username; } }
        public string ContentPassword { get { return Record.Password; } }
        public string Description { get { return Record.Description; } }

        public override string Title { get { return Record.Title; } }

        public override DatabaseTypes DatabaseType { get { return DatabaseTypes.SqlServer; } }

        /// <summary>
        /// The rights as looked up when the object was made; later grants do not change them.
        /// </summary>
        public override DatabaseAccessRights AccessRights { get { return _rights; } }

        protected internal override DbConnection OpenConnection()
        {
            return PostgresConnections.Open(PostgresConnections.ConnectionString(ContentDataSource, ContentCatalog, ContentUsername, ContentPassword,
                Connector.EncryptConnection, Connector.TrustServerCertificate, SQLConnectorDatabase.DefaultConnectTimeoutSeconds));
        }

        /// <summary>
        /// For example, "dbhost,5432|course1". The data source is the one connections really use,
        /// after the fallback.
        /// </summary>
        protected override string Identity { get { return ContentDataSource + "|" + ContentCatalog; } }
    }
}
