/*
 * Stores how to reach one SQL-hosted content database: the connector server and catalog used for
 * access rights and the list of content databases, plus the content database's own server,
 * catalog, credentials and id. A reference is built either from a live SQLContentDatabase or from
 * its JSON entry, and ToJson writes the same keys the JSON constructor reads. GetDatabase
 * reconnects by validating the connector, reading the user's rights for DBId and building a new
 * SQLContentDatabase, reporting progress through LoadingInfo.Tasks. IsReferenceOf decides which
 * stored reference stands for a given database.
 */
using Impression.DB;
using System;
using System.Collections.Generic;
using System.Windows;
using Newtonsoft.Json.Linq;
using Newtonsoft.Json;

namespace Impression.Components
{
    public class SQLContentDatabaseReference : DatabaseReference
    {
        protected internal SQLContentDatabaseReference(SQLContentDatabase database, string currentUser, string currentMachine) : base(database)
        {
            DBId = database.DBId;
            ContentDataSource = database.ContentDataSource;
            ContentCatalog = database.ContentCatalog;
            ContentUsername = database.ContentUsername;
            ContentPassword = database.ContentPassword;
            Description = database.Description;

            // Reads database.Connector without a null check, so the database must have a connector
            // here.
            ConnectorDataSource = database.Connector.ConnectorDataSource;
            ConnectorCatalog = database.Connector.ConnectorCatalog;
            ConnectorUsername = database.Connector.ConnectorUsername;
            ConnectorPassword = database.Connector.ConnectorPassword;
            EncryptConnection = database.Connector.EncryptConnection;
            TrustServerCertificate = database.Connector.TrustServerCertificate;

            // Kept so GetDatabase() can look up access rights for this user without the caller
            // passing them.
            CurrentUser = currentUser;
            CurrentMachine = currentMachine;
        }


        protected internal SQLContentDatabaseReference(JObject json, string currentUser, string currentMachine) : base(json)
        {
            // DBId is cast to int, so an entry without "dbid" fails here, while missing string
            // keys simply become null.
            DBId = (int)json["dbid"];
            ContentDataSource = (string)json["contentdatasource"];
            ContentCatalog = (string)json["contentcatalog"];
            ContentUsername = (string)json["contentusername"];
            ContentPassword = (string)json["contentpassword"];
            Description = (string)json["description"];

            ConnectorDataSource = (string)json["connectordatasource"];
            ConnectorCatalog = (string)json["connectorcatalog"];
            ConnectorUsername = (string)json["connectorusername"];
            ConnectorPassword = (string)json["connectorpassword"];
            // Entries missing these keys load as false.
            EncryptConnection = (bool?)json["encryptconnection"] ?? false;
            TrustServerCertificate = (bool?)json["trustservercertificate"] ?? false;

            CurrentUser = currentUser;
            CurrentMachine = currentMachine;
        }

        public int DBId { get; protected set; }
        public string ContentDataSource { get; protected set; }
        public string ContentCatalog { get; protected set; }
        public string ContentUsername { get; protected set; }
        public string ContentPassword { get; protected set; }
        public string Description { get; protected set; }

        public string ConnectorDataSource { get; protected set; }
        public string ConnectorCatalog { get; protected set; }
        public string ConnectorUsername { get; protected set; }
        public string ConnectorPassword { get; protected set; }
        public bool EncryptConnection { get; protected set; }
        public bool TrustServerCertificate { get; protected set; }

        public override DatabaseTypes DatabaseType { get; protected set; } = DatabaseTypes.SQL;

        protected internal string CurrentUser { get; set; }
        protected internal string CurrentMachine { get; set; }

        protected internal override JObject ToJson()
        {
            // Base fields are written first, and the keys added here mirror the JSON constructor
            // so Load can rebuild this reference.
            JObject results = base.ToJson();

            results["dbid"] = DBId;
            results["description"] = Description;
            results["contentdatasource"] = ContentDataSource;
            results["contentcatalog"] = ContentCatalog;
            results["contentusername"] = ContentUsername;
            results["contentpassword"] = ContentPassword;

            results["connectordatasource"] = ConnectorDataSource;
            results["connectorcatalog"] = ConnectorCatalog;
            results["connectorusername"] = ConnectorUsername;
            results["connectorpassword"] = ConnectorPassword;
            results["encryptconnection"] = EncryptConnection;
            results["trustservercertificate"] = TrustServerCertificate;

            return results;
        }

        /// <summary>
        /// A database matches when connector server, connector catalog, content server and content
        /// catalog are all equal ignoring case, so "SRV01" matches "srv01". DBId and credentials
        /// are not compared, and a database without a connector never matches.
        /// </summary>
        protected internal override bool IsReferenceOf(ContentDatabase database)
        {
            if (database == null)
                return false;

            if (!(database is SQLContentDatabase))
                return false;

            
            return
                (database as SQLContentDatabase).Connector != null &&
                (database as SQLContentDatabase).Connector.ConnectorDataSource.ToLower() == ConnectorDataSource.ToLower() &&
                (database as SQLContentDatabase).Connector.ConnectorCatalog.ToLower() == ConnectorCatalog.ToLower() &&
                (database as SQLContentDatabase).ContentDataSource.ToLower() == ContentDataSource.ToLower() &&
                (database as SQLContentDatabase).ContentCatalog.ToLower() == ContentCatalog.ToLower();
        }

        /// <summary>
        /// Applies the same four-field, case-insensitive test between references; a reference of
        /// any other type never matches.
        /// </summary>
        protected internal override bool IsReferenceOf(DatabaseReference reference)
        {
            if (reference == null)
                return false;

            if (!(reference is SQLContentDatabaseReference))
                return false;


            return
                (reference as SQLContentDatabaseReference).ConnectorDataSource.ToLower() == ConnectorDataSource.ToLower() &&
                (reference as SQLContentDatabaseReference).ConnectorCatalog.ToLower() == ConnectorCatalog.ToLower() &&
                (reference as SQLContentDatabaseReference).ContentDataSource.ToLower() == ContentDataSource.ToLower() &&
                (reference as SQLContentDatabaseReference).ContentCatalog.ToLower() == ContentCatalog.ToLower();
        }
        

        public override ContentDatabase GetDatabase()
        {
            return GetDatabase(CurrentUser, CurrentMachine);
        }

        /// <summary>
        /// Returns null after logging a status line when the connector fails validation or the
        /// access-rights lookup throws; on a connector failure the calling thread first waits one
        /// second. Title comes from the base reference.
        /// </summary>
        public SQLContentDatabase GetDatabase(string currentUser, string currentMachine)
        {
            LoadingInfo.Tasks.Add("Checking SQL Connector");

            SQLConnectorDatabase sqlConnector = new SQLConnectorDatabase(ConnectorDataSource, ConnectorCatalog, ConnectorUsername, ConnectorPassword, EncryptConnection, TrustServerCertificate);


            if (!ValidateConnector(sqlConnector))
            {
                LoadingInfo.Tasks.Add(LoadingInfo.StatusMessages.CONNECTOR_ERROR);
                System.Threading.Thread.Sleep(1000);

                return null;
            }


            DatabaseAccessRights accessType;
            try
            {
                // Rights are read again on every call, so a changed permission shows up the next
                // time the database is opened.
                accessType = sqlConnector.GetUserAccessRights(currentUser, DBId);
            }
            catch
            {
                LoadingInfo.Tasks.Add("Unable to read access rights.");

                return null;
            }

            return new SQLContentDatabase(sqlConnector, DBId, ContentCatalog, ContentUsername, ContentPassword, Title, Description, accessType);
        }

        /// <summary>
        /// True only when the connector validates and lists at least one accessible content
        /// database; a null connector gives false.
        /// </summary>
        public bool ValidateConnector(SQLConnectorDatabase connector)
        {
            if (connector == null)
                return false;

            if (!connector.Validate(true))
                return false;


            List<SQLConnectorDatabase.ContentDBQLDBRecord> accessible = connector.GetAccessibleContentDatabases();

            if (accessible.Count == 0)
            {
                connector.GetContentDatabases();

                return false;
            }

            return true;
        }

    }

}
