Imports System.Data.Common

''' <summary>
''' Stand-in for the pharmacy database engines (Access through OleDb, SQL Server through SqlClient):
''' an ADO.NET provider that hands the repositories' SQL on to SQLite. Registered in app.config
''' under its own invariant name, since Mono keeps the real providers' names.
''' </summary>
Public Class BBDDSqliteFactory
    Inherits DbProviderFactory

    Public Shared ReadOnly Instance As New BBDDSqliteFactory

    Public Overrides Function CreateConnection() As DbConnection
        Return New BBDDSqliteConnection
    End Function
End Class
