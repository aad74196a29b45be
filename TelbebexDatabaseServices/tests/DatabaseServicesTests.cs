/*
 * Integration tests that drive DatabaseServices against a live SQL Server on a local port: catalog
 * creation and upgrade, creating databases, upgrading their versions, listing embedded scripts,
 * and running scripts and batches. xUnit builds the FreshCatalog fixture once, before any test in
 * the class runs, so its result records how the very first catalog validation went. Scalar opens
 * its own connection for each query, so tests can read or tamper with rows directly, without going
 * through the service. NewDatabase gives each test a uniquely named database, but the catalog
 * database is shared, so tests that change it put it back.
 */
using System;
using System.Data.SqlClient;
using System.Globalization;
using System.Linq;
using Xunit;

namespace Telbebex.Database.Services.Tests
{
    // The first catalog check on the SQL Server stand-in, which must be started on a fresh data folder.
    public class FreshCatalog
    {
        /// <summary>
        /// Set once per test class; later ValidateCatalogVersion calls find the catalog already in
        /// place and return NoChange rather than Success.
        /// </summary>
        public readonly ValidateDatabaseResult Result;

        public FreshCatalog()
        {
            string message;
            // The message is discarded; tests assert only the result value.
            Result = DatabaseServicesTests.Services().ValidateCatalogVersion(out message);
        }
    }

    public class DatabaseServicesTests : IClassFixture<FreshCatalog>
    {
        const string Server = "127.0.0.1,14330";
        /// <summary>
        /// xUnit creates a new class instance for each test, so every test gets its own services
        /// object.
        /// </summary>
        readonly DatabaseServices services = Services();
        readonly FreshCatalog freshCatalog;

        public DatabaseServicesTests(FreshCatalog freshCatalog)
        {
            this.freshCatalog = freshCatalog;
        }

        public static DatabaseServices Services()
        {
            // The bg-BG culture is why a created database's Culture column is expected to read
            // "bg".
            return new DatabaseServices(Server, "sa", "sa", new CultureInfo("bg-BG"));
        }

        static object Scalar(string database, string sql)
        {
            // ExecuteScalar returns the first column of the first row, or null for statements such
            // as DROP or UPDATE, whose result callers ignore.
            using (var connection = new SqlConnection("Data Source=" + Server + ";Initial Catalog=" + database + ";user id=sa;password=sa"))
            using (var cmd = new SqlCommand(sql, connection))
            {
                connection.Open();
                return cmd.ExecuteScalar();
            }
        }

        string NewDatabase()
        {
            // The "N" format gives 32 hex digits without hyphens, so the name (35 characters)
            // needs no brackets when concatenated into SQL.
            string message, name = "Tlb" + Guid.NewGuid().ToString("N");
            Assert.Equal(CreateDatabaseResult.Success, services.CreateNewDatabase(name, "Test Ltd", out message));
            return name;
        }

        [Fact]
        public void CatalogIsCreatedThenClimbsToCurrentVersion()
        {
            string message;
            Assert.Equal(ValidateDatabaseResult.Success, freshCatalog.Result);
            Assert.Equal(1, Scalar("TelbebexDatabasesCatalog", "SELECT COUNT(*) FROM TelbebexDatabases WHERE Name = 'InvoicePro_default'"));
            Assert.Equal("Моята фирма", Scalar("InvoicePro_default", "SELECT CompanyName FROM [System]"));
            Assert.Equal(ValidateDatabaseResult.NoChange, services.ValidateCatalogVersion(out message));

            // With CatalogInfo gone, validation is expected to rebuild it, report Success and
            // stamp version 1.02.
            Scalar("TelbebexDatabasesCatalog", "DROP TABLE CatalogInfo");
            Assert.Equal(ValidateDatabaseResult.Success, services.ValidateCatalogVersion(out message));
            Assert.Equal("1.02", Scalar("TelbebexDatabasesCatalog", "SELECT CatalogVersion FROM CatalogInfo"));

            Scalar("TelbebexDatabasesCatalog", "UPDATE CatalogInfo SET CatalogVersion = '9.99'");
            Assert.Equal(ValidateDatabaseResult.IncompatibleCatalogVersion, services.ValidateCatalogVersion(out message));
            // This restores the version so later catalog validations pass; it does not run if the
            // assertion above fails.
            Scalar("TelbebexDatabasesCatalog", "UPDATE CatalogInfo SET CatalogVersion = '1.02'");
        }

        [Fact]
        public void UnreachableServerFails()
        {
            string message;
            // The extra Connect Timeout=2 key in the server argument shortens the failing
            // connection attempt to port 1.
            var unreachable = new DatabaseServices("127.0.0.1,1;Connect Timeout=2", "sa", "sa", CultureInfo.InvariantCulture);
            Assert.Equal(ValidateDatabaseResult.Failed, unreachable.ValidateCatalogVersion(out message));
            Assert.NotEmpty(message);
            Assert.Equal(CreateDatabaseResult.Failed, unreachable.CreateNewDatabase("Tlb_none", "Test Ltd", out message));
            Assert.NotEmpty(message);
        }

        [Fact]
        public void CreatedDatabaseHasItsTablesAndCatalogRow()
        {
            string message, name = NewDatabase();
            Assert.Equal(DatabaseServices.productVersion, Scalar(name, "SELECT [Version] FROM [System]"));
            Assert.Equal("bg", Scalar(name, "SELECT Culture FROM [System]"));
            Assert.Equal(DatabaseServices.productVersion, Scalar("TelbebexDatabasesCatalog", "SELECT [Version] FROM TelbebexDatabases WHERE Name = '" + name + "'"));
            // Creating a database with the same name a second time reports DatabaseExists instead
            // of failing.
            Assert.Equal(CreateDatabaseResult.DatabaseExists, services.CreateNewDatabase(name, "Test Ltd", out message));
        }

        /// <summary>
        /// Both a two-part and a three-part older version string must be upgraded.
        /// </summary>
        [Theory]
        [InlineData("1.00")]
        [InlineData("1.02.006")]
        public void OldDatabaseClimbsToProductVersion(string version)
        {
            string message, name = NewDatabase();
            // The database's System row and its catalog row are both set back, so the two copies
            // agree before validation.
            Scalar(name, "UPDATE [System] SET [Version] = '" + version + "'");
            Scalar("TelbebexDatabasesCatalog", "UPDATE TelbebexDatabases SET [Version] = '" + version + "' WHERE Name = '" + name + "'");

            Assert.Equal(ValidateDatabaseResult.Success, services.ValidateDatabaseVersion(name, null, out message));
            Assert.Equal(DatabaseServices.productVersion, Scalar(name, "SELECT [Version] FROM [System]"));
            Assert.Equal(DatabaseServices.productVersion, Scalar("TelbebexDatabasesCatalog", "SELECT [Version] FROM TelbebexDatabases WHERE Name = '" + name + "'"));
            // A second validation finds both copies current and returns NoChange.
            Assert.Equal(ValidateDatabaseResult.NoChange, services.ValidateDatabaseVersion(name, null, out message));
        }

        [Fact]
        public void NewerOrMissingDatabaseIsNotUpgraded()
        {
            string message, name = NewDatabase();
            // A version above the product version must be refused, not downgraded.
            Scalar(name, "UPDATE [System] SET [Version] = '9.99.999'");
            Assert.Equal(ValidateDatabaseResult.IncompatibleDatabaseVersion, services.ValidateDatabaseVersion(name, null, out message));
            Assert.Equal(ValidateDatabaseResult.Failed, services.ValidateDatabaseVersion("TlbMissing", null, out message));
            Assert.Contains("TlbMissing", message);
        }

        [Fact]
        public void ScriptsAreReadAndListedInRunOrder()
        {
            string[] names = services.GetAllSqlResourceNames();
            string[] updates = names.Where(n => n.StartsWith("Telbebex.Database.Services.SQL.InvoiceProDatabase.Update.")).ToArray();
            // The seven update scripts are expected in run order, from V1.00.001 first to
            // V1.02.007 last.
            Assert.Equal(7, updates.Length);
            Assert.EndsWith("V1.00.001.sql", updates[0]);
            Assert.EndsWith("V1.02.007.sql", updates[6]);
            Assert.Contains("CREATE PROCEDURE", services.GetSqlStatementResource("Telbebex.Database.Services.SQL.CatalogDatabase.Stored_Procedures.spCreateDatabase.sql"));
            // An unknown resource name yields null rather than throwing.
            Assert.Null(services.GetSqlStatementResource("Telbebex.Database.Services.SQL.None.sql"));
        }

        [Fact]
        public void ScriptsAndBatchesRun()
        {
            string message, name = NewDatabase();
            using (var connection = new SqlConnection("Data Source=" + Server + ";Initial Catalog=" + name + ";user id=sa;password=sa"))
            using (var cmd = new SqlCommand { Connection = connection })
            {
                // This passes only if ExecuteSqlCommand splits the text on GO lines, because the
                // server rejects GO as a statement.
                Assert.True(services.ExecuteSqlCommand(cmd, "CREATE TABLE [Notes] ([Text] nvarchar(50));\r\nGO\r\nINSERT INTO [Notes] ([Text]) VALUES (N'one');", out message));
                // Resetting to 1.00 makes the batch run the whole update chain, which ends at
                // 1.02.007.
                Assert.True(services.ExecuteSqlCommand(cmd, "UPDATE [System] SET [Version] = '1.00';", out message));
                Assert.True(services.ExecuteBatch("Telbebex.Database.Services.SQL.InvoiceProDatabase.Update", cmd, out message));
                // Empty command text returns false, with a message mentioning "not initialized".
                Assert.False(services.ExecuteSqlCommand(cmd, "", out message));
                Assert.Contains("not initialized", message);
            }
            // Checked through a fresh connection after the test's own connection is disposed.
            Assert.Equal("one", Scalar(name, "SELECT [Text] FROM [Notes]"));
            Assert.Equal("1.02.007", Scalar(name, "SELECT [Version] FROM [System]"));
        }
    }
}
