''' <summary>
''' The database holding the message store. PostgreSQL is 1001, the number the message store
''' summary query tests for; any other value is read as SQL Server syntax.
''' </summary>
Public Enum eDatabaseTypes
    SQLite = 1000
    PostgreSQL = 1001
End Enum
