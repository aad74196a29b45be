''' <summary>
''' Example: creates a company database through DatabaseFactory (MySql, MSSqlServer or MSAccess),
''' or keeps the SQL Server catalog and a company database through DatabaseServices.
''' </summary>
Module Program
    ''' <summary>
    ''' Returns 0 on success, 1 when the database file is in use and 2 for unrecognised arguments.
    ''' Seven arguments select creation through DatabaseFactory, and six with "catalog" first select
    ''' DatabaseServices.
    ''' </summary>
    Function Main(ByVal args() As String) As Integer
        If args.Length = 7 Then
            Dim dbInfo As New DatabaseInfo
            ' Enum.Parse here matches names case-sensitively and throws ArgumentException for a
            ' name that is not a DatabaseTypes member.
            dbInfo.DatabaseType = CType([Enum].Parse(GetType(Database.DatabaseTypes), args(0)), Database.DatabaseTypes)
            dbInfo.Server = args(1)
            dbInfo.UserName = args(2)
            dbInfo.Password = args(3)
            dbInfo.DatabaseName = args(4)
            ' The same argument fills both DatabaseName and DatabasePath, so it serves as either a
            ' server database name or a file path, depending on the type.
            dbInfo.DatabasePath = args(4)
            dbInfo.Country = args(5)
            dbInfo.Culture = New CultureInfo(args(6))
            Dim isUsed As Boolean
            Dim db As Database = DatabaseFactory.CreateNewDatabase(dbInfo, False, isUsed)
            ' Nothing comes back when the file is in use, as the Access test expects, so only that
            ' case is reported.
            If db Is Nothing Then
                Console.WriteLine("The file {0} is in use.", dbInfo.DatabasePath)
                Return 1
            End If
            Console.WriteLine("Created {0}: {1} currencies, {2} VAT groups, {3} payment types; first payment type: {4}", _
                              dbInfo.DatabaseName, db.ExecuteScalar("SELECT COUNT(*) FROM [currencies]"), _
                              db.ExecuteScalar("SELECT COUNT(*) FROM [vatgroups]"), _
                              db.ExecuteScalar("SELECT COUNT(*) FROM [paymenttypes]"), _
                              db.ExecuteScalar("SELECT [Name] FROM [paymenttypes] WHERE [PaymentMethod] = 1"))
            For Each currency As String In New String() {"EUR", "USD"}
                Dim rate As Object = db.ExecuteScalar("SELECT [ExchangeRate] FROM [currencies] WHERE [Currency] = '" & currency & "'")
                ' A currency whose lookup gives Nothing is left out of the output.
                If rate IsNot Nothing Then Console.WriteLine("{0} exchange rate: {1}", currency, rate)
            Next
            Return 0
        ElseIf args.Length = 6 AndAlso args(0) = "catalog" Then
            ' The culture is the machine's current culture, not one taken from the arguments.
            Dim services As New DatabaseServices(args(1), args(2), args(3), CultureInfo.CurrentCulture)
            Dim message As String = Nothing
            ' All three calls share message, so each printed message is the one its own call just
            ' set.
            Console.WriteLine("ValidateCatalogVersion: {0} {1}", services.ValidateCatalogVersion(message), message)
            Console.WriteLine("CreateNewDatabase: {0} {1}", services.CreateNewDatabase(args(4), args(5), message), message)
            Console.WriteLine("ValidateDatabaseVersion: {0} {1}", services.ValidateDatabaseVersion(args(4), Nothing, message), message)
            ' Returns 0 whatever the three printed results were.
            Return 0
        End If
        Console.WriteLine("Usage: Example.exe MySql|MSSqlServer|MSAccess server user password database|file country culture")
        Console.WriteLine("       Example.exe catalog server user password database company")
        Return 2
    End Function
End Module
