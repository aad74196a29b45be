' Builds a new database for MS Access, MySQL or SQL Server, fills it with data, and wraps the open
' connection used to run its scripts. CreateNewDatabase picks a culture from the country and
' switches the shared Dictionary culture so resource strings come out in that language. It then
' creates the empty database from embedded SQL scripts or an embedded template file, and adds
' default values, country currencies and VAT groups, and configuration. Last, it restores the
' culture. Scripts are embedded text split on semicolons, with {execute} standing for a semicolon
' that must survive the split. Database keeps one connection and, in CreateCommand, rewrites
' [bracketed] names and ? markers for each engine.
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Globalization
Imports MySql.Data.MySqlClient
Imports Telbebex.Resources
Imports System.Security.Permissions

#Region "Database factory"
''' <summary>
''' Contains create database functionality, specific for the current software and not used in any other part of the database.
''' </summary>
Public Module DatabaseFactory
    ''' <summary>
    ''' Passed to the MySQL creation script as its third placeholder.
    ''' </summary>
    Private Const defaultCharset As String = "utf8"
    Private m_isRegulation18 As Boolean
    Private m_isBulgaria As Boolean
    ''' <summary>
    ''' Returns the new database with its data filled in. It returns Nothing when the Access file
    ''' could not be written, and then dataBaseAccessIsUsed is True. An unknown DatabaseType throws
    ''' NotImplementedException.
    ''' </summary>
    Public Function CreateNewDatabase(ByVal dbInfo As DatabaseInfo, _
                                      ByVal isRegulation18 As Boolean, _
                                      Optional ByRef dataBaseAccessIsUsed As Boolean = False) As Database
        ' Create a new database with default configuration - predefined values.
        Dim db As Database = Nothing
        ' Kept so the shared Dictionary culture can be put back once the data is written.
        Dim oldCulture As CultureInfo
        oldCulture = Dictionary.Culture

        ' ??? - Quick fix for the issue with the choosen new base language
        m_isRegulation18 = isRegulation18

        ' ??? - quick fix for cultures initialization
        ' Bulgarian culture is not initialized with right number format
        ' 1.23 and 1,23 are parsed equal
        m_isBulgaria = False
        ' ??? - quick fix for Qatar database creation before it becomes part of cultures
        ' Quatar chooses Saudi Arabia currently, but need bigger exchange rate rounded
        ' so create database with Algeria culture, but data with Saudi Arabia, till it
        ' becomes part of .NET cultures
        Select Case dbInfo.Country
            ' dbInfo is a structure passed ByVal, so replacing its Culture here affects only this
            ' call, not the caller's copy. The culture set here later picks the SQL Server
            ' collation; for example, ar-DZ gives Arabic_CI_AS_WS.
            Case "SaudiArabia" : dbInfo.Culture = New CultureInfo("ar-DZ")
            Case "Turkmenistan" : dbInfo.Culture = New CultureInfo("tk-TM")
            Case "Universal" : dbInfo.Culture = New CultureInfo("en-US")
            Case "Kuwait" : dbInfo.Culture = New CultureInfo("ar-KW")
            Case "Bahrain" : dbInfo.Culture = New CultureInfo("ar-BH")
            Case "Bulgaria"
                m_isBulgaria = True
        End Select
        ' The culture is switched only when the language differs, so a current en-GB stays when
        ' en-US is requested. Either way, the resource strings read in InsertDefaultValues come
        ' out in the database's language.
        If Dictionary.Culture.TwoLetterISOLanguageName <> dbInfo.Culture.TwoLetterISOLanguageName Then
            Dictionary.Culture = dbInfo.Culture
        End If

        Select Case dbInfo.DatabaseType
            Case Database.DatabaseTypes.MSAccess
                db = CreateAccessDatabase(dbInfo, dataBaseAccessIsUsed)
                ' The template file could not be written, so the culture is restored and no data
                ' is inserted.
                If dataBaseAccessIsUsed Then
                    Dictionary.Culture = oldCulture
                    Return Nothing
                End If
            Case Database.DatabaseTypes.MySql
                db = CreateMySQLDatabase(dbInfo)
            Case Database.DatabaseTypes.MSSqlServer
                db = CreateMSSQLDatabase(dbInfo)
            Case Else
                Throw New NotImplementedException
        End Select

        ' These steps run on the connection returned above, in this order. ConfigurationSetup
        ' comes last, so its DELETE acts after all the inserts.
        InsertDefaultValues(db)
        InsertCountryDependantData(db, dbInfo.Country)
        ConfigurationSetup(db, dbInfo)

        If Dictionary.Culture.TwoLetterISOLanguageName <> oldCulture.TwoLetterISOLanguageName Then
            Dictionary.Culture = oldCulture
        End If

        Return db
    End Function

    ''' <summary>
    ''' Copies the embedded empty template newbase.mdb to DatabasePath, replacing any existing file,
    ''' and opens it. If the copy hits an IOException, the flag is set and Nothing is returned.
    ''' </summary>
    Private Function CreateAccessDatabase(ByVal dbInfo As DatabaseInfo, _
                                          Optional ByRef dataBaseAccessIsUsed As Boolean = False) As Database
        Dim db As Database = Nothing

        SaveEmbeddedResourceAsFile("newbase.mdb", dbInfo.DatabasePath, dataBaseAccessIsUsed)
        If Not dataBaseAccessIsUsed Then
            db = New Database(dbInfo.DatabasePath)
        End If

        Return db
    End Function

    ''' <summary>
    ''' Connects to the server's built-in mysql database, because the target does not exist yet, and
    ''' runs the creation script. It then returns a second connection opened on the new database.
    ''' </summary>
    Private Function CreateMySQLDatabase(ByVal dbInfo As DatabaseInfo) As Database
        Dim db As Database = Nothing
        Dim defaultEngine As String = "InnoDB"


        db = New Database(dbInfo.Server, dbInfo.UserName, dbInfo.Password, "mysql", Database.DatabaseTypes.MySql, 15)
        If dbInfo.UseTransactions Then
            defaultEngine = "InnoDB"
        End If

        ' The script's {0}, {1} and {2} receive the database name, engine and charset, so any
        ' literal brace in the script must be doubled for String.Format.
        Dim segments As String() = String.Format(GetEmbeddedResource("NewDatabaseScript_MySQL.sql"), _
                                                dbInfo.DatabaseName, defaultEngine, defaultCharset).Split(";"c)

        ' Only segments followed by a semicolon run. Splitting "A;B;" gives three items with an
        ' empty last one, and the loop stops before that item, so text after the final semicolon
        ' is not executed.
        For i As Integer = 0 To UBound(segments) - 1
            Debug.WriteLine(segments(i))
            ' Puts back the semicolons that the script wrote as {execute}, so each one stayed
            ' inside its statement during the split.
            db.ExecuteNonQuerySpecial(segments(i).Replace("{execute}", ";"))
        Next

        Return New Database(dbInfo.Server, dbInfo.UserName, dbInfo.Password, dbInfo.DatabaseName, Database.DatabaseTypes.MySql, 15)
    End Function

    ''' <summary>
    ''' Follows the same flow as the MySQL path but connects through master. It picks a collation by
    ''' culture, runs a second index script chosen by server version, and then turns off AUTO_CLOSE
    ''' and AUTO_SHRINK.
    ''' </summary>
    Private Function CreateMSSQLDatabase(ByVal dbInfo As DatabaseInfo) As Database
        Dim defaultDB As String = String.Empty
        Dim defaultCollation As String = String.Empty
        Dim db As Database = Nothing

        db = New Database(dbInfo.Server, dbInfo.UserName, dbInfo.Password, "master", Database.DatabaseTypes.MSSqlServer, 15)
        ' T-SQL integer division by 0x01000000 keeps the top byte of @@MICROSOFTVERSION, which is
        ' the major version number. A result of 8 selects the index script named for SQL Server
        ' 2000.
        Dim version As Integer = CType(db.ExecuteScalar("SELECT @@MICROSOFTVERSION/ 0x01000000"), Integer)

        Select Case dbInfo.Culture.Name
            Case "el-GR" : defaultCollation = "Greek_CI_AS"
            Case "de-DE" : defaultCollation = "German_PhoneBook_CI_AS"
            Case "hy-AM", "tk-TM" : defaultCollation = "Latin1_General_CI_AS"
            Case "ar-DZ" : defaultCollation = "Arabic_CI_AS_WS"
            Case "fi-FI" : defaultCollation = "Finnish_Swedish_CI_AS"
            ' Any culture not listed, such as the en-US used for Universal, falls back to the
            ' Cyrillic collation.
            Case Else : defaultCollation = "Cyrillic_General_CI_AS"
        End Select

        defaultDB = String.Format(GetEmbeddedResource("NewDatabaseScript_MSSQL.sql"), _
                                  dbInfo.DatabaseName, defaultCollation)
        Dim segments As String() = defaultDB.Split(";"c)
        For i As Integer = 0 To UBound(segments) - 1
            db.ExecuteNonQuerySpecial(segments(i).Replace("{execute}", ";"))
        Next

        ' Creating the indexes in another GO; statement is necessary
        ' because synchronization triggers that are executed through adapters (without GO;) change tables,
        ' and it invalidates indexes
        If version = 8 Then
            defaultDB = String.Format(GetEmbeddedResource("Indexes_MSSQL_2000.sql"), _
                                      dbInfo.DatabaseName)
        Else
            defaultDB = String.Format(GetEmbeddedResource("Indexes_MSSQL.sql"), _
                                      dbInfo.DatabaseName)
        End If
        segments = defaultDB.Split(";"c)
        For i As Integer = 0 To UBound(segments) - 1
            db.ExecuteNonQuerySpecial(segments(i).Replace("{execute}", ";"))
        Next

        ' The database name goes in unquoted, so it must be a plain identifier. These options keep
        ' the database open when idle and stop the server from shrinking its files on its own.
        db.ExecuteNonQuerySpecial(String.Format("ALTER DATABASE {0} SET AUTO_CLOSE OFF", dbInfo.DatabaseName))
        db.ExecuteNonQuerySpecial(String.Format("ALTER DATABASE {0} SET AUTO_SHRINK OFF", dbInfo.DatabaseName))

        Return New Database(dbInfo.Server, dbInfo.UserName, dbInfo.Password, dbInfo.DatabaseName, _
                            Database.DatabaseTypes.MSSqlServer, 15)
    End Function

    ''' <summary>
    ''' Fills DefaultValues.sql: its placeholders {0} to {15} receive the localized names for
    ''' services, measure, partner, user, group and payment types, and {16} receives the assembly
    ''' version.
    ''' </summary>
    Private Sub InsertDefaultValues(ByVal db As Database)
        ' Values are escaped but not quoted, so the script itself must wrap each placeholder in
        ' quotes. A semicolon in a translation becomes {execute} and is restored just before
        ' execution.
        Dim parameters As String() = {db.ParseInputParameter(Dictionary.GetResource("strServiceGoodName"), False), _
                                      db.ParseInputParameter(Dictionary.GetResource("strMeasureName"), False), _
                                      db.ParseInputParameter(Dictionary.GetResource("strServiceObject"), False), _
                                      db.ParseInputParameter(Dictionary.GetResource("strServicePartner"), False), _
                                      db.ParseInputParameter(Dictionary.GetResource("strServiceObjectReg"), False), _
                                      db.ParseInputParameter(Dictionary.GetResource("strServiceUser"), False), _
                                      db.ParseInputParameter(Dictionary.GetResource("strServiceGroupName"), False), _
                                      db.ParseInputParameter(Dictionary.GetResource("strPaymentTypeCash"), False), _
                                      db.ParseInputParameter(Dictionary.GetResource("strPaymentTypeBank"), False), _
                                      db.ParseInputParameter(Dictionary.GetResource("strPaymentTypeCard"), False), _
                                      db.ParseInputParameter(Dictionary.GetResource("strPaymentTypeVoucher"), False), _
                                      db.ParseInputParameter(Dictionary.GetResource("strPaymentTypeElectronicPoints"), False), _
                                      db.ParseInputParameter(Dictionary.GetResource("strPaymentTypeOther1"), False), _
                                      db.ParseInputParameter(Dictionary.GetResource("strPaymentTypeOther2"), False), _
                                      db.ParseInputParameter(Dictionary.GetResource("strPaymentTypeOther3"), False), _
                                      db.ParseInputParameter(Dictionary.GetResource("strPaymentTypeOther4"), False), _
                                      GetAssemblyVersion()}

        Dim data As String = GetEmbeddedResource("DefaultValues.sql")
        If db.DatabaseType = Database.DatabaseTypes.MSSqlServer Then
            ' Puts N before every single-quoted literal so SQL Server stores it as Unicode; for
            ' example, '{0}' becomes N'{0}' before the translation is filled in.
            data = Regex.Replace(data, "(['])(?:(?=(\\?))\2.)*?\1", "N$0")
        ElseIf db.DatabaseType = Database.DatabaseTypes.MySql Then
            ' Asks the MySQL server which OS it was built for. A DBNull answer leaves the script
            ' unchanged.
            Dim _OSVers = db.ExecuteScalar("SELECT @@version_compile_os")
            If Not IsDBNull(_OSVers) AndAlso _OSVers.ToString.ToLowerInvariant.Contains("linux") Then
                ' On a Linux build, lowercases each bracketed name that has whitespace on both
                ' sides, so " [PaymentTypes] " becomes " [paymenttypes] ". CreateCommand later
                ' turns the brackets into backticks.
                data = Regex.Replace(data, "\s\[(.*?)\]\s", Function(x) x.Groups(0).ToString.ToLowerInvariant)
            End If

        End If
        ' Formatting runs after both regex rewrites, so the N prefixes and the lowercasing never
        ' touch the inserted translations.
        data = String.Format(data, parameters)

        Dim segments As String() = data.Split(";"c)

        For i As Integer = 0 To UBound(segments) - 1
            Debug.WriteLine(segments(i))
            db.ExecuteNonQuerySpecial(segments(i).Replace("{execute}", ";"))
        Next
    End Sub

    ''' <summary>
    ''' Loads {country}.xml from the embedded resources and inserts its rows through parameterized
    ''' statements; the XML must hold Currencies and VATGroups tables. A missing resource throws
    ''' NotImplementedException.
    ''' </summary>
    Private Sub InsertCountryDependantData(ByVal db As Database, ByVal country As String)
        Dim currencies As DataSet
        Dim row As DataRow = Nothing
        Dim sql As String = String.Empty

        currencies = ReadEmbeddedResourceAsDataSet(String.Format("{0}.xml", country))

        ' On SQL Server, the three ? markers become @p0, @p1 and @p2 in CreateCommand. Cells are
        ' converted with CStr and CDbl, so an empty or non-numeric cell throws.
        sql = "INSERT INTO [currencies] ([Currency], [Description], [ExchangeRate], [Deleted]) " & _
          "VALUES (?, ?, ?, 0)"
        For Each row In currencies.Tables("Currencies").Rows
            db.ExecuteNonQuery(sql, CStr(row.Item("Currency")), CStr(row.Item("Description")), CDbl(row.Item("ExchangeRate")))
        Next

        sql = "INSERT INTO [vatgroups] ([Code], [Name], [VATValue]) " & _
          "VALUES (?, ?, ?)"
        For Each row In currencies.Tables("VATGroups").Rows
            db.ExecuteNonQuery(sql, CStr(row.Item("Code")), CStr(row.Item("Name")), CDbl(row.Item("VATValue")))
        Next

        ' For USA only, renames the English labels of five operation types by fixed ID and adds an
        ' Invoice payment type with PaymentMethod 4.
        If country = "USA" Then
            db.ExecuteNonQuerySpecial("UPDATE operationtype SET EN = 'Purchase Order' WHERE ID = 12")
            db.ExecuteNonQuerySpecial("UPDATE operationtype SET EN = 'Quote' WHERE ID = 13")
            db.ExecuteNonQuerySpecial("UPDATE operationtype SET EN = 'Invoice' WHERE ID = 14")
            db.ExecuteNonQuerySpecial("UPDATE operationtype SET EN = 'Client Order' WHERE ID = 19")
            db.ExecuteNonQuerySpecial("UPDATE operationtype SET EN = 'Return' WHERE ID = 34")

            db.ExecuteNonQuerySpecial("INSERT INTO paymenttypes ([Name],PaymentMethod) VALUES ('Invoice',4)")
        End If

    End Sub

    Private Sub ConfigurationSetup(ByVal db As Database, ByVal dbInfo As DatabaseInfo)
        ' Lot method index 2 empties the whole store table; other values leave it as created.
        If dbInfo.LotMethodIndex = 2 Then
            db.ExecuteNonQuerySpecial("DELETE FROM store")
        End If
    End Sub

    ''' <summary>
    ''' Reads a manifest resource as Windows-1251 text and returns Nothing when no resource has that
    ''' name. All callers here go on to run Regex.Replace or String.Format on the result, so a
    ''' missing script shows up as an ArgumentNullException.
    ''' </summary>
    Private Function GetEmbeddedResource(ByVal resourceName As String) As String
        Dim resourceValue As String = Nothing
        Using stream As Stream = Assembly.GetExecutingAssembly().GetManifestResourceStream(resourceName)
            If stream IsNot Nothing Then
                Using reader As TextReader = New StreamReader(stream, Encoding.GetEncoding(1251))
                    resourceValue = reader.ReadToEnd()
                End Using
            End If
        End Using
        Return resourceValue
    End Function

    ''' <summary>
    ''' An IOException while opening or writing the file, such as another process holding it, sets
    ''' dataBaseAccessIsUsed instead of throwing. A missing resource throws NotImplementedException.
    ''' </summary>
    Private Sub SaveEmbeddedResourceAsFile(ByVal resourceName As String, ByVal outputPath As String, _
                                           Optional ByRef dataBaseAccessIsUsed As Boolean = False)
        Using stream As Stream = Assembly.GetExecutingAssembly().GetManifestResourceStream(resourceName)
            If stream IsNot Nothing Then
                ' Write data read from resources stream into file
                Try
                    ' Open a new file
                    Using outStream As FileStream = New FileStream(outputPath, FileMode.Create, FileAccess.Write)
                        ' Create a byte array to store the info
                        Dim fileBytes As Byte() = New Byte(CInt(stream.Length) - 1) {}
                        ' Read stream's data into the byte array
                        stream.Read(fileBytes, 0, CInt(stream.Length))
                        ' Write the byte data
                        outStream.Write(fileBytes, 0, fileBytes.Length)
                        ' Close the open write stream
                        outStream.Close()
                    End Using

                    stream.Close()
                Catch ex As IOException
                    dataBaseAccessIsUsed = True
                End Try
            Else
                Throw New NotImplementedException(String.Format("Resource not found - {0}.", resourceName))
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Joins the major version with the minor version padded to two digits; for example, version
    ''' 3.5 gives 3.05.
    ''' </summary>
    Private Function GetAssemblyVersion() As String
        Return Assembly.GetExecutingAssembly().GetName().Version.Major.ToString() & "." & _
              Assembly.GetExecutingAssembly().GetName().Version.Minor.ToString("00")
    End Function

    ''' <summary>
    ''' Declared Friend, so the rest of the assembly can reach it. ReadXml infers the table layout
    ''' from the document, and a missing resource throws NotImplementedException.
    ''' </summary>
    Friend Function ReadEmbeddedResourceAsDataSet(ByVal resourceName As String) As DataSet
        Dim resource As New DataSet

        Using stream As Stream = Assembly.GetExecutingAssembly().GetManifestResourceStream(resourceName)
            If stream IsNot Nothing Then
                resource.ReadXml(stream)
            Else
                Throw New NotImplementedException(String.Format("Resource not found - {0}.", resourceName))
            End If
        End Using

        Return resource
    End Function
End Module
#End Region

#Region "Database"
''' <summary>
''' One connection to an MS Access file, a MySQL or an SQL Server database, opened in the
''' constructor and kept, so a script's USE holds for the statements after it.
''' </summary>
Public Class Database
    Public Enum DatabaseTypes
        MSAccess
        MySql
        MSSqlServer
    End Enum

    ''' <summary>
    ''' Opened once in Open and used by every command; no method in this class closes it.
    ''' </summary>
    Private m_connection As IDbConnection
    Private m_databaseType As DatabaseTypes

    Public Sub New(ByVal path As String)
        Open(New OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & path), DatabaseTypes.MSAccess)
    End Sub

    Public Sub New(ByVal server As String, ByVal user As String, ByVal password As String, _
                   ByVal databaseName As String, ByVal type As DatabaseTypes, ByVal timeout As Integer)
        ' Both providers take the same keys. Connect Timeout is in seconds, and every call in the
        ' factory passes 15.
        Dim connectionString As String = String.Format("Server={0};User ID={1};Password={2};Database={3};Connect Timeout={4}", _
                                                       server, user, password, databaseName, timeout)
        If type = DatabaseTypes.MySql Then
            Open(New MySqlConnection(connectionString), type)
        Else
            ' Any type other than MySql, MSAccess included, gets an SqlClient connection.
            Open(New SqlClient.SqlConnection(connectionString), type)
        End If
    End Sub

    ''' <summary>
    ''' Stores the type before opening. Any failure to open is rethrown as
    ''' DatabaseConnectionException, which carries only the original message.
    ''' </summary>
    Private Sub Open(ByVal connection As IDbConnection, ByVal type As DatabaseTypes)
        m_connection = connection
        m_databaseType = type
        Try
            m_connection.Open()
        Catch ex As Exception
            Throw New DatabaseConnectionException(ex.Message)
        End Try
    End Sub

    Public ReadOnly Property DatabaseType() As DatabaseTypes
        Get
            Return m_databaseType
        End Get
    End Property

    ''' <summary>
    ''' Runs a statement whose values stand for its positional ? markers, in order.
    ''' </summary>
    Public Function ExecuteNonQuery(ByVal sql As String, ByVal ParamArray values() As Object) As Integer
        Return CreateCommand(sql, values).ExecuteNonQuery()
    End Function

    ''' <summary>
    ''' Runs a statement as written, with no parameters.
    ''' </summary>
    Public Function ExecuteNonQuerySpecial(ByVal sql As String) As Integer
        Return CreateCommand(sql).ExecuteNonQuery()
    End Function

    ''' <summary>
    ''' Returns the first column of the first row, which can be DBNull, as the Linux check allows
    ''' for.
    ''' </summary>
    Public Function ExecuteScalar(ByVal sql As String) As Object
        Return CreateCommand(sql).ExecuteScalar()
    End Function

    ''' <summary>
    ''' Returns the value made safe to stand inside a quoted SQL literal, quoted when addQuotes
    ''' is set. A semicolon becomes "{execute}", so scripts split on ";" keep it.
    ''' </summary>
    Public Function ParseInputParameter(ByVal value As Object, ByVal addQuotes As Boolean) As String
        ' For example, O'Neil;1 becomes O''Neil{execute}1, and on MySQL a\b also becomes a\\b.
        Dim result As String = CStr(value).Replace("'", "''").Replace(";", "{execute}")
        If m_databaseType = DatabaseTypes.MySql Then result = result.Replace("\", "\\")
        If addQuotes Then result = "'" & result & "'"
        Return result
    End Function

    ''' <summary>
    ''' [Name] is written as `Name` for MySQL, and the ? of a statement with values as @p0, @p1...
    ''' for SQL Server.
    ''' </summary>
    Private Function CreateCommand(ByVal sql As String, ByVal ParamArray values() As Object) As IDbCommand
        Dim command As IDbCommand = m_connection.CreateCommand()
        Dim index As Integer = 0
        If m_databaseType = DatabaseTypes.MySql Then
            ' Only names made of word characters are converted, so [VATValue] becomes `VATValue`,
            ' while a bracketed name with a space or hyphen is left as it is.
            sql = Regex.Replace(sql, "\[(\w+)\]", "`$1`")
        ElseIf m_databaseType = DatabaseTypes.MSSqlServer AndAlso values.Length > 0 Then
            ' Each ? in turn gets the next number, so VALUES (?, ?, ?, 0) becomes VALUES (@p0,
            ' @p1, @p2, 0), matching the parameter names added below. Without values, the text
            ' keeps any ? as it is.
            sql = Regex.Replace(sql, "\?", Function(m)
                                               index += 1
                                               Return "@p" & (index - 1)
                                           End Function)
        End If
        command.CommandText = sql
        ' Parameters are added in the order of values and named @p0, @p1 and so on; the OLE DB
        ' provider used for Access binds them by position rather than by name.
        For i As Integer = 0 To values.Length - 1
            Dim parameter As IDbDataParameter = command.CreateParameter()
            parameter.ParameterName = "@p" & i
            parameter.Value = values(i)
            command.Parameters.Add(parameter)
        Next
        Return command
    End Function
End Class
#End Region

#Region "Additional exceptions"
''' <summary>
''' Each exception class here only carries a message.
''' </summary>
Public Class DatabaseCorruptedException
    Inherits System.Exception

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
End Class

Public Class DatabaseNoPermissionsException
    Inherits System.Exception

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
End Class

Public Class DatabaseNoSpaceException
    Inherits System.Exception

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
End Class

''' <summary>
''' Thrown by Database.Open when the provider cannot open the connection.
''' </summary>
Public Class DatabaseConnectionException
    Inherits System.Exception

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
End Class

Public Class DatabaseTriggerMessageException
    Inherits System.Exception

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
End Class

Public Class DatabaseWrongLanguageException
    Inherits System.Exception

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
End Class

Public Class ReplicationIdentityRangeException
    Inherits System.Exception
    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
End Class
#End Region
