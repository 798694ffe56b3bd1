' Contract for a settable connection string plus a read-only string from BuildSQLConnection.
Imports System.Data.SqlClient
Public Interface DatabaseConnectionInterface

    Property ConnectionString() As String
    ReadOnly Property BuildSQLConnection() As String



End Interface
