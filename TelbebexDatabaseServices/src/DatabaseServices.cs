/*
 * Creates and upgrades SQL Server databases for one product and a shared catalog database. All the
 * SQL it runs comes from scripts embedded as manifest resources in the executing assembly.
 * ValidateCatalogVersion brings the catalog up to catalogVersion and, on first setup, creates a
 * default database. CreateNewDatabase asks a catalog stored procedure for an empty database, then
 * loads tables and stored procedures into it. ValidateDatabaseVersion moves a database's stored
 * version through per-release update scripts up to productVersion and records it in the catalog.
 * Failures come back as enum results plus an out message instead of exceptions.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Globalization;
using System.Linq;
using System.Reflection;

namespace Telbebex.Database.Services
{
    /// <summary>
    /// Outcome of CreateNewDatabase; DatabaseExists is kept apart from Failed so callers can treat
    /// an existing name differently from an error.
    /// </summary>
    public enum CreateDatabaseResult {Success, DatabaseExists, Failed}
    /// <summary>
    /// Outcome of both validate methods: NoChange when the stored version equals the expected one,
    /// an Incompatible value when the stored version sorts higher, Success after an upgrade or
    /// first-time creation.
    /// </summary>
    public enum ValidateDatabaseResult
    {
        Success,
        NoChange,
        Failed,
        IncompatibleDatabaseVersion,
        IncompatibleCatalogVersion
    }

    public class DatabaseServices
    {
        public const int productID = 3; //InvoicePro = 3
        /// <summary>
        /// Written into every new database and used as the final step of the upgrade chain; it is
        /// compared as a string, so every version must keep the same zero-padded "x.yy.zzz" shape
        /// for ordering to work.
        /// </summary>
        public const string productVersion = "1.02.007";
        public const string catalogVersion = "1.02";

        /// <summary>
        /// Login for product databases; the catalog* fields hold a separate login used only for the
        /// catalog connections in UpdateCatalogInfo and ValidateCatalogVersion.
        /// </summary>
        public string server;
        public string user;
        public string password;
        public string catalogServer;
        public string catalogUser;
        public string catalogPassword;
        public CultureInfo culture;

        /// <summary>
        /// Uses one login for both product databases and the catalog by copying the main
        /// credentials into the catalog fields.
        /// </summary>
        public DatabaseServices(string Server, string User, string Password, CultureInfo Culture)
        {
            this.server = Server;
            this.user = User;
            this.password = Password;
            this.culture = Culture;
            this.catalogServer = this.server;
            this.catalogUser = this.user;
            this.catalogPassword = this.password;
        }

        /// <summary>
        /// Chains to the four-argument constructor first and then overwrites the catalog fields, so
        /// the catalog can live on another server or use another login.
        /// </summary>
        public DatabaseServices(string Server, string User, string Password,
                                string CatalogServer, string CatalogUser, string CatalogPassword,
                                CultureInfo Culture):
                                this(Server, User, Password, Culture)
        {
            this.catalogServer = CatalogServer;
            this.catalogUser = CatalogUser;
            this.catalogPassword = CatalogPassword;
        }

        #region private methods
        /// <summary>
        /// Opens the caller's connection and leaves it open on success, because CreateNewDatabase
        /// then switches that same connection to the new database.
        /// </summary>
        private CreateDatabaseResult CreateEmptyDatabase(string databaseName, string companyName, SqlConnection connection, out string message)
        {
            message = "";

            using (SqlCommand cmd = new SqlCommand())
            {
                cmd.Connection = connection;

                try
                {
                    cmd.Connection.Open();

                    //Creates empty database
                    cmd.CommandType = CommandType.StoredProcedure;
                    cmd.CommandText = "[dbo].[spCreateDatabase]";
                    cmd.Parameters.Add("@DatabaseName", SqlDbType.NVarChar, 128);
                    cmd.Parameters["@DatabaseName"].Value = databaseName;
                    cmd.Parameters.Add("@CompanyName", SqlDbType.NVarChar, 255);
                    cmd.Parameters["@CompanyName"].Value = companyName;
                    cmd.Parameters.Add("@ProductID", SqlDbType.Int);
                    cmd.Parameters["@ProductID"].Value = productID;
                    cmd.Parameters.Add("@ProductVersion", SqlDbType.NVarChar, 20);
                    cmd.Parameters["@ProductVersion"].Value = productVersion;

                    cmd.ExecuteNonQuery();
                }
                catch (SqlException ex)
                {
                    // A SqlException raised with number 50000 is what the stored procedure reports
                    // for an existing name; no message is set in that case. Any other SqlException
                    // becomes Failed with its text, and non-SQL exceptions are not caught here.
                    if (ex.Number == 50000)  //DatabaseExists
                        return CreateDatabaseResult.DatabaseExists;
                    else
                    {
                        message = ex.Message;
                        return CreateDatabaseResult.Failed;
                    }
                }
            }

            return CreateDatabaseResult.Success;
        }

        /// <summary>
        /// Expects an open connection already switched to the new database. It runs the table
        /// script, then every stored-procedure script. The databaseName argument is not read.
        /// </summary>
        private bool CreateDatabaseStructure(string databaseName, string companyName, SqlConnection connection, out string message)
        {
            message = "";

            using (SqlCommand cmd = new SqlCommand())
            {
                cmd.Connection = connection;
                string path = "Telbebex.Database.Services.SQL.InvoiceProDatabase.spInvoiceProCreateTables.sql";
                string sqlCreate = GetSqlStatementResource(path);
                if (sqlCreate == null)
                {
                    message = "Missing resource: " + path;
                    return false;
                }

                // These parameters stay on the command for every GO-separated batch of the table
                // script, so each batch is sent with all four values.
                cmd.Parameters.Add("@CompanyName", SqlDbType.NVarChar, 255);
                cmd.Parameters["@CompanyName"].Value = companyName;
                cmd.Parameters.Add("@Culture", SqlDbType.NVarChar, 10);
                cmd.Parameters["@Culture"].Value = culture.TwoLetterISOLanguageName;
                cmd.Parameters.Add("@productID", SqlDbType.Int);
                cmd.Parameters["@productID"].Value = productID;
                cmd.Parameters.Add("@databaseVersion", SqlDbType.NVarChar, 20);
                cmd.Parameters["@databaseVersion"].Value = productVersion;

                if (!ExecuteSqlCommand(cmd, sqlCreate, out message))
                {
                    Console.WriteLine(message);
                    return false;
                }

                // Cleared so the stored-procedure scripts run without the parameters meant for the
                // table script.
                cmd.Parameters.Clear();

                //Create stored procedures
                if (!ExecuteBatch("Telbebex.Database.Services.SQL.InvoiceProDatabase.Stored_Procedures", cmd, out message))
                    return false;
            }

            return true;
        }

        /// <summary>
        /// Sets the catalog row's Version to productVersion for rows whose Name matches
        /// databaseName or whose Code matches remoteDBCode. Rows already at that version are left
        /// untouched, so a repeated call changes nothing.
        /// </summary>
        private bool UpdateCatalogInfo(string databaseName, string remoteDBCode, out string message)
        {
            message = "";

            string connectionString = String.Format("Data Source={0};Initial Catalog=TelbebexDatabasesCatalog;user id={1};password={2}", catalogServer, catalogUser, catalogPassword);
            using (SqlConnection connection = new SqlConnection(connectionString))
            {
                using (SqlCommand cmd = new SqlCommand())
                {
                    cmd.Connection = connection;

                    try
                    {
                        cmd.Connection.Open();

                        string sql = @"UPDATE TelbebexDatabasesCatalog.dbo.TelbebexDatabases 
                                                 SET [Version]=@Version 
                                                 WHERE ([Name]=@Name OR [Code]=@Code) AND [Version]<>@Version";

                        cmd.CommandText = sql;
                        cmd.Parameters.Add("@Version", SqlDbType.NVarChar).Value = productVersion;
                        // A null name or code becomes an empty string, so the parameter always
                        // carries a value and matches no row rather than leaving the parameter
                        // unset.
                        cmd.Parameters.Add("@Name", SqlDbType.NVarChar).Value = databaseName ?? "";
                        cmd.Parameters.Add("@Code", SqlDbType.NVarChar).Value = remoteDBCode ?? "";
                        cmd.ExecuteNonQuery();
                    }
                    catch (Exception ex)
                    {
                        message = ex.Message;
                        return false;
                    }
                }
            }

            return true;
        }

        #endregion

        #region General
        /// <summary>
        /// Returns null when no resource has that exact name, which callers check for or pass on to
        /// ExecuteSqlCommand. Text is decoded with code page 1251, so scripts must be saved in that
        /// encoding.
        /// </summary>
        public string GetSqlStatementResource(string path)
        {
            string result = null;
            using (var stream = Assembly.GetExecutingAssembly().GetManifestResourceStream(path))
            {
                if (stream == null)
                    return null;             
                using (System.IO.TextReader reader = new System.IO.StreamReader(stream, System.Text.Encoding.GetEncoding(1251)))
                {
                    result = reader.ReadToEnd();               
                }
            }

            return result;
        }

        /// <summary>
        /// Sorts names with the default string ordering, the same order ExecuteBatch uses to run
        /// scripts.
        /// </summary>
        public string[] GetAllSqlResourceNames()
        {
            return (from f in Assembly.GetExecutingAssembly().GetManifestResourceNames() 
                where f.StartsWith("Telbebex.Database.Services.SQL") 
                orderby f 
                select f).ToArray();
        }

        /// <summary>
        /// Splits the script on GO lines and runs each piece with ExecuteNonQuery on the given
        /// command, so it keeps that command's parameters and transaction. The connection is opened
        /// only if it is not open, letting callers reuse an open connection. It stops at the first
        /// SqlException and returns false with that exception's text.
        /// </summary>
        public bool ExecuteSqlCommand(SqlCommand cmd, string sqlStatement, out string message)
        {
            // A null script, such as a missing resource from GetSqlStatementResource, ends up here
            // and fails with this message instead of an exception.
            if (String.IsNullOrEmpty(sqlStatement))
            {
                message = "DatabaseServices.ExecuteSqlCommand: Argument 'sqlStatement' is not initialized!";
                return false;
            }

            message = "";
            // GO must stand alone on a line with CRLF on both sides; a GO with LF-only endings or
            // at the very end of the file without a following CRLF stays inside the SQL text.
            // RemoveEmptyEntries drops empty pieces between consecutive separators.
            string[] sqlList = sqlStatement.Split(new string[] { "\r\nGO\r\n" }, StringSplitOptions.RemoveEmptyEntries);

            try
            {
                if (cmd.Connection.State != ConnectionState.Open)
                    cmd.Connection.Open();
                foreach (string sql in sqlList)
                {
                    cmd.CommandText = sql;
                    cmd.ExecuteNonQuery();
                }
            }
            catch (SqlException ex)
            {
                message = ex.Message;
                return false;
            }

            return true;
        }

        /// <summary>
        /// Runs every embedded script whose name starts with resourcePath, in sorted name order, so
        /// file names decide execution order. It stops at the first failing script. A prefix that
        /// matches nothing returns true with nothing run.
        /// </summary>
        public bool ExecuteBatch(string resourcePath, SqlCommand cmd, out string message)
        {
            message = "";

            string[] names =
                (from f in Assembly.GetExecutingAssembly().GetManifestResourceNames()
                 where f.StartsWith(resourcePath)
                 orderby f
                 select f).ToArray();
           
            foreach (string f in names)
            {
                string sql = GetSqlStatementResource(f);
                if (!ExecuteSqlCommand(cmd, sql, out message))
                    return false;
            }

            return true;
        }
        #endregion

        public ValidateDatabaseResult ValidateCatalogVersion (out string message)
        {
            // No Initial Catalog is given, so the probe and the creation script run in the login's
            // default database before the connection switches to the catalog.
            string connectionString = String.Format("Data Source={0};user id={1};password={2}", catalogServer, catalogUser, catalogPassword);
            message = "";
            string version;

            using (SqlConnection connection = new SqlConnection(connectionString))
            {
                using (SqlCommand cmd = new SqlCommand())
                {
                    SqlTransaction tran = null;
                    cmd.Connection = connection;

                    try
                    {
                        cmd.Connection.Open();

                        // The probe returns '0' when the catalog database does not exist, '1.00'
                        // when it exists without a CatalogInfo table, and otherwise the stored
                        // CatalogVersion.
                        cmd.CommandText = @"IF NOT EXISTS (
	                    SELECT name FROM master.dbo.sysdatabases 
	                    WHERE name = N'TelbebexDatabasesCatalog')
                    SELECT '0'

                    ELSE IF  NOT EXISTS (
                        SELECT * FROM [TelbebexDatabasesCatalog].[dbo].sysobjects 
                        WHERE id = OBJECT_ID(N'TelbebexDatabasesCatalog.[dbo].[CatalogInfo]') AND type in (N'U')) 
                    SELECT '1.00'

                    ELSE SELECT CatalogVersion FROM TelbebexDatabasesCatalog.[dbo].[CatalogInfo]";

                        // If CatalogInfo holds no row, ExecuteScalar returns null and ToString
                        // throws; the catch turns that into Failed.
                        version = cmd.ExecuteScalar().ToString().Trim();

                        if (catalogVersion == version)
                            return ValidateDatabaseResult.NoChange;

                        // Example: a stored "1.03" sorts after "1.02", so this build refuses to
                        // touch the catalog.
                        if (version.CompareTo(catalogVersion) > 0)
                            return ValidateDatabaseResult.IncompatibleCatalogVersion;

                        string path, sqlStatement;
                        // The creation script runs before any transaction exists. The transaction
                        // then started on the catalog covers only the stored-procedure scripts
                        // below.
                        if (version == "0")
                        {
                            path = "Telbebex.Database.Services.SQL.CatalogDatabase.spCatalogDatabaseCreateTables.sql";
                            sqlStatement = GetSqlStatementResource(path);
                            if (sqlStatement == null)
                            {
                                message = "Missing resource: " + path;
                                throw new Exception(message);
                            }
                            if (!ExecuteSqlCommand(cmd, sqlStatement, out message))
                                throw new Exception(message);

                            // The creation script must have created the catalog database, or this
                            // switch throws and the method returns Failed.
                            cmd.Connection.ChangeDatabase("TelbebexDatabasesCatalog");
                            tran = cmd.Connection.BeginTransaction();
                            cmd.Transaction = tran; 
                        }
                        else
                        {
                            cmd.Connection.ChangeDatabase("TelbebexDatabasesCatalog");
                            tran = cmd.Connection.BeginTransaction();
                            cmd.Transaction = tran;

                            // Update scripts are looked up as this prefix plus ".V<target>.sql". A
                            // missing one is passed to ExecuteSqlCommand as null and fails there.
                            path = "Telbebex.Database.Services.SQL.CatalogDatabase.Update";
                            // Each step rewrites the local version so the next if picks it up, so one
                            // call moves a "1.00" catalog through "1.01" up to "1.02".
                            if (version == "1.00")
                            {
                                sqlStatement = GetSqlStatementResource(path + ".V1.01.sql");
                                if (!ExecuteSqlCommand(cmd, sqlStatement, out message))
                                    throw new Exception(message);
                                version = "1.01";
                            }

                            if (version == "1.01")
                            {
                                sqlStatement = GetSqlStatementResource(path + ".V1.02.sql");
                                if (!ExecuteSqlCommand(cmd, sqlStatement, out message))
                                    throw new Exception(message);
                            }
                        }

                        //Create stored procedures
                        string[] names = (from f in Assembly.GetExecutingAssembly().GetManifestResourceNames()
                                          where f.StartsWith("Telbebex.Database.Services.SQL.CatalogDatabase.Stored_Procedures")
                                          orderby f
                                          select f).ToArray();
                        // Every catalog stored-procedure script runs after both creation and
                        // updates, inside the transaction, so a failure rolls back these scripts
                        // together with any update scripts.
                        foreach (string name in names)
                        {
                            sqlStatement = GetSqlStatementResource(name);
                            if (!ExecuteSqlCommand(cmd, sqlStatement, out message))
                                throw new Exception(message);
                        }
                        tran.Commit();
                    }
                    catch (Exception ex)
                    {
                        message = ex.Message;
                        
                        // tran is null when the failure happened before a transaction started, for
                        // example in the creation script, so there is nothing to roll back.
                        if (cmd.Connection.State == ConnectionState.Open && tran != null)
                            tran.Rollback();
                        
                        return ValidateDatabaseResult.Failed;
                    }
                    
                }
            }

            // On first-time setup, a default database with a fixed company name is created after
            // the catalog commits. Its result is not checked; message gets whatever
            // CreateNewDatabase reports, and the method still returns Success.
            if (version == "0")
            {
                CreateNewDatabase("InvoicePro_default", "Моята фирма", out message);
            }

            return ValidateDatabaseResult.Success;
        }

        /// <summary>
        /// Connects to the catalog database with the product login (server, user, password), not
        /// the catalog* fields. Creation, structure loading and the switch to the new database all
        /// share that one connection.
        /// </summary>
        public CreateDatabaseResult CreateNewDatabase(string databaseName, string companyName, out string message)
        {
            string connectionString = String.Format("Data Source={0};Initial Catalog=TelbebexDatabasesCatalog;user id={1};password={2}", server, user, password);
            message = "";

            CreateDatabaseResult result;

            using (SqlConnection connection = new SqlConnection(connectionString))
            {
                result = CreateEmptyDatabase(databaseName, companyName, connection, out message);
                // DatabaseExists and Failed are returned as-is, so an existing database is never
                // given tables or procedures again here.
                if (result != CreateDatabaseResult.Success)
                    return result;

                // CreateEmptyDatabase left the connection open, so the switch works; later scripts
                // then run against the new database.
                connection.ChangeDatabase(databaseName);

                if (CreateDatabaseStructure(databaseName, companyName, connection, out message))
                    return CreateDatabaseResult.Success;
                else
                    return CreateDatabaseResult.Failed;
            }

        }

        /// <summary>
        /// Connects straight to databaseName and reads its version from the System table. An equal
        /// version only refreshes the catalog; a higher one is refused; a lower one is upgraded
        /// step by step inside one transaction. After any successful path the catalog row is
        /// updated, and the result of that update is not checked.
        /// </summary>
        public ValidateDatabaseResult ValidateDatabaseVersion(string databaseName, string remoteDBCode, out string message)
        {
            message = "";

            string connectionString = String.Format("Data Source={0};Initial Catalog={1};user id={2};password={3}", 
                server, databaseName, user, password);
            using (SqlConnection connection = new SqlConnection(connectionString))
            {
                using (SqlCommand cmd = new SqlCommand())
                {
                    SqlTransaction tran = null;
                    cmd.Connection = connection;

                    try
                    {
                        cmd.Connection.Open();

                        cmd.CommandText = "SELECT [Version] FROM [System]";
                        // A System table with no row gives a null scalar and ToString throws,
                        // which the catch reports as Failed.
                        string version = cmd.ExecuteScalar().ToString().Trim();

                        if (version == productVersion)
                        {
                            // Runs even when nothing changed, so a catalog row left at an older
                            // version is brought up to productVersion.
                            UpdateCatalogInfo(databaseName, remoteDBCode, out message);
                            return ValidateDatabaseResult.NoChange;
                        }

                        // String comparison: "1.02.008" sorts after "1.02.007" and is rejected,
                        // while "1.00" sorts before it and is upgraded.
                        if (version.CompareTo(productVersion) > 0)
                            return ValidateDatabaseResult.IncompatibleDatabaseVersion;

                        tran = cmd.Connection.BeginTransaction();
                        cmd.Transaction = tran;

                        string sqlStatement;
                        string path = "Telbebex.Database.Services.SQL.InvoiceProDatabase.Update";

                        // Each step rewrites the local version, so one call runs all later steps
                        // in turn. Example: a database at "1.00.003" runs V1.01.004, V1.02.005,
                        // V1.02.006 and V1.02.007 in that order. A lower version that matches none
                        // of these values runs no update script but still gets its stored
                        // procedures reloaded.
                        if (version == "1.00")
                        {
                            sqlStatement = GetSqlStatementResource(path + ".V1.00.001.sql");

                            if (!ExecuteSqlCommand(cmd, sqlStatement, out message))
                                throw new Exception(message);
							
                            version = "1.00.001";
                        }
						
                       if (version == "1.00.001")
                        {
                            sqlStatement = GetSqlStatementResource(path + ".V1.00.002.sql");

                            if (!ExecuteSqlCommand(cmd, sqlStatement, out message))
                                throw new Exception(message);
							
							   version = "1.00.002";
                        }
						
                        if (version == "1.00.002")
                        {
                            sqlStatement = GetSqlStatementResource(path + ".V1.00.003.sql");

                            if (!ExecuteSqlCommand(cmd, sqlStatement, out message))
                                throw new Exception(message);
							
							   version = "1.00.003";
                        }
						
                        if (version == "1.00.003")
                        {
                            sqlStatement = GetSqlStatementResource(path + ".V1.01.004.sql");
                            if (!ExecuteSqlCommand(cmd, sqlStatement, out message))
                                throw new Exception(message);
                            
							version = "1.01.004";
                        }

                       if (version == "1.01.004")
                        {
                            sqlStatement = GetSqlStatementResource(path + ".V1.02.005.sql");
                            if (!ExecuteSqlCommand(cmd, sqlStatement, out message))
                                throw new Exception(message);

                            version = "1.02.005";
                        }

                       if (version == "1.02.005")
                        {
                            sqlStatement = GetSqlStatementResource(path + ".V1.02.006.sql");
                            if (!ExecuteSqlCommand(cmd, sqlStatement, out message))
                                throw new Exception(message);

                            version = "1.02.006";
                        }

                        if (version == "1.02.006")
                        {
                            sqlStatement = GetSqlStatementResource(path + ".V1.02.007.sql");
                            if (!ExecuteSqlCommand(cmd, sqlStatement, out message))
                                throw new Exception(message);

                            version = "1.02.007";
                        }

                        // Stored procedures are reloaded after every upgrade, inside the same
                        // transaction, so they match the updated tables or roll back with them.
                        if (!ExecuteBatch("Telbebex.Database.Services.SQL.InvoiceProDatabase.Stored_Procedures", cmd, out message))
                            throw new Exception(message);

                        tran.Commit();

                    }
                    catch (Exception ex)
                    {
                        message = ex.Message;
                        // The transaction starts only after the version checks, so failures while
                        // reading the version leave tran null and skip the rollback.
                        if (cmd.Connection.State == ConnectionState.Open && tran  != null)
                            tran.Rollback();
                        return ValidateDatabaseResult.Failed;
                    }
                }
            }

            // Runs after the connection is disposed and uses its own catalog connection; it
            // overwrites message, which is empty when the catalog update succeeds.
            UpdateCatalogInfo(databaseName, remoteDBCode, out message);
            
            return ValidateDatabaseResult.Success;
        }
    }
}
