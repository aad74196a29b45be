Imports Telbebex.Resources

Public Class DatabaseFactoryTests
    ''' <summary>
    ''' Builds a MySql DatabaseInfo on the local server with the given database name and country and
    ''' always a bg-BG culture. The tests below then change only the type, server or lot method they
    ''' need.
    ''' </summary>
    Private Shared Function MySqlInfo(ByVal name As String, ByVal country As String) As DatabaseInfo
        Dim dbInfo As New DatabaseInfo
        dbInfo.DatabaseType = Database.DatabaseTypes.MySql
        dbInfo.Server = "localhost"
        dbInfo.UserName = "telbebex"
        dbInfo.Password = "telbebex"
        dbInfo.DatabaseName = name
        dbInfo.Country = country
        dbInfo.Culture = New CultureInfo("bg-BG")
        Return dbInfo
    End Function

    ''' <summary>
    ''' Drops the named database through a connection to the server's mysql system database, so each
    ''' MySql test starts without it. IF EXISTS keeps the first run from failing.
    ''' </summary>
    Private Shared Sub Drop(ByVal name As String)
        Dim admin As New Database("localhost", "telbebex", "telbebex", "mysql", Database.DatabaseTypes.MySql, 15)
        admin.ExecuteNonQuerySpecial("DROP DATABASE IF EXISTS " & name)
    End Sub

    <Fact>
    Public Sub MySqlDatabaseGetsDefaultsInItsLanguageAndTheCountryData()
        Drop("tlb_test_bg")
        ' Dictionary.Culture is English while the database culture is bg-BG. The assertions expect
        ' Bulgarian default names in the new database and Dictionary.Culture still English after
        ' creation.
        Dictionary.Culture = New CultureInfo("en-US")
        Dim db As Database = DatabaseFactory.CreateNewDatabase(MySqlInfo("tlb_test_bg", "Bulgaria"), False)

        Assert.Equal("en", Dictionary.Culture.TwoLetterISOLanguageName)
        Assert.Equal("В брой", db.ExecuteScalar("SELECT Name FROM paymenttypes WHERE PaymentMethod = 1"))
        Assert.Equal(1.95583, db.ExecuteScalar("SELECT ExchangeRate FROM currencies WHERE Currency = 'EUR'"))
        ' MySQL returns COUNT(*) as BIGINT, so the expected counts are Long (3L, 1L); the SQL
        ' Server test compares against Integer instead, because there COUNT(*) is INT.
        Assert.Equal(3L, db.ExecuteScalar("SELECT COUNT(*) FROM vatgroups"))
        Assert.Equal(1L, db.ExecuteScalar("SELECT COUNT(*) FROM store"))
    End Sub

    <Fact>
    Public Sub UsaGetsItsOperationNamesAndLotMethodTwoEmptiesTheStore()
        Drop("tlb_test_usa")
        Dim dbInfo As DatabaseInfo = MySqlInfo("tlb_test_usa", "USA")
        ' With LotMethodIndex set to 2 before creation, the store table is expected to stay empty,
        ' where the default case above expects one row.
        dbInfo.LotMethodIndex = 2
        Dim db As Database = DatabaseFactory.CreateNewDatabase(dbInfo, False)

        Assert.Equal("Quote", db.ExecuteScalar("SELECT EN FROM operationtype WHERE ID = 13"))
        Assert.Equal(4, db.ExecuteScalar("SELECT PaymentMethod FROM paymenttypes WHERE Name = 'Invoice'"))
        Assert.Equal(0L, db.ExecuteScalar("SELECT COUNT(*) FROM store"))
    End Sub

    <Fact>
    Public Sub SqlServerDatabaseGetsDefaultsInItsLanguageAndTheCountryData()
        ' A new GUID in "N" form (32 hex digits, no dashes) makes the database name unique on each
        ' run, so this test needs no drop step.
        Dim dbInfo As DatabaseInfo = MySqlInfo("Tlb" & Guid.NewGuid().ToString("N"), "Bulgaria")
        dbInfo.DatabaseType = Database.DatabaseTypes.MSSqlServer
        dbInfo.Server = "127.0.0.1,14330"
        Dim db As Database = DatabaseFactory.CreateNewDatabase(dbInfo, False)

        Assert.Equal("В брой", db.ExecuteScalar("SELECT [Name] FROM [PaymentTypes] WHERE [PaymentMethod] = 1"))
        Assert.Equal(1.95583, db.ExecuteScalar("SELECT [ExchangeRate] FROM [Currencies] WHERE [Currency] = 'EUR'"))
        Assert.Equal(3, db.ExecuteScalar("SELECT COUNT(*) FROM [VATGroups]"))
    End Sub

    <Fact>
    Public Sub CountryWithoutDataFileThrows()
        Drop("tlb_test_none")
        Assert.Throws(Of NotImplementedException)(Function() DatabaseFactory.CreateNewDatabase(MySqlInfo("tlb_test_none", "Atlantis"), False))
    End Sub

    <Fact>
    Public Sub AccessFileInUseGivesNothing()
        Dim dbInfo As New DatabaseInfo
        dbInfo.DatabaseType = Database.DatabaseTypes.MSAccess
        ' GetTempFileName creates an empty file, and opening it with FileShare.None holds it
        ' exclusively. CreateNewDatabase is then expected to return Nothing and set the third
        ' argument, passed by reference, to True.
        dbInfo.DatabasePath = Path.GetTempFileName()
        dbInfo.Culture = CultureInfo.InvariantCulture
        Dim isUsed As Boolean = False
        Using File.Open(dbInfo.DatabasePath, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
            Assert.Null(DatabaseFactory.CreateNewDatabase(dbInfo, False, isUsed))
        End Using
        ' Checked after the Using block has released the file.
        Assert.True(isUsed)
    End Sub
End Class
