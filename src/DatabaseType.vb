''' <summary>
''' Numbers database engine kinds from SQLServer at 0 to Embedded at 11.
''' </summary>
Public Enum DatabaseType
    SQLServer
    SQLServerAzure
    MySQL
    SQLite
    Oracle
    PostgreSQL
    DB2
    Firebird
    Access
    ODBC
    OleDB
    Embedded
End Enum
