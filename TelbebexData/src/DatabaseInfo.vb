' Holds the settings CreateNewDatabase reads: connection details or an Access file path, country,
' culture, and setup options such as the lot method.
Imports System.Globalization

Public Structure DatabaseInfo
    Public DatabaseName As String
    Public DatabaseType As Database.DatabaseTypes
    Public Server As String
    Public UserName As String
    Public Password As String
    Public UseTransactions As Boolean
    Public LotMethodIndex As Integer
    Public Country As String
    Public Culture As CultureInfo
    Public DatabasePath As String
End Structure
