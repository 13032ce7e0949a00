Imports System.Data.Common
Imports Mono.Data.Sqlite

''' <summary>
''' Stand-in for the pharmacy database engines: an Access or SQL Server connection over a SQLite
''' file. An Access string (it names a Provider) opens its Data Source; a SQL Server string opens
''' its Initial Catalog.
''' </summary>
Public Class BBDDSqliteConnection
    Inherits DbConnection

    Private ReadOnly sqlite As New SqliteConnection
    Private cadena As String

    Shared Sub New()
        SqliteFunction.RegisterFunction(GetType(FormatoNet))
        SqliteFunction.RegisterFunction(GetType(FormatoAccess))
    End Sub

    ''' <summary>
    ''' True when the connection string is an Access (Jet) one; its SQL is then read as Access SQL.
    ''' </summary>
    Friend ReadOnly Property EsAccess As Boolean

    Public Overrides Property ConnectionString As String
        Get
            Return cadena
        End Get
        Set(value As String)
            cadena = value
        End Set
    End Property

    Public Overrides ReadOnly Property Database As String
        Get
            Return sqlite.Database
        End Get
    End Property

    Public Overrides ReadOnly Property DataSource As String
        Get
            Return sqlite.DataSource
        End Get
    End Property

    Public Overrides ReadOnly Property ServerVersion As String
        Get
            Return sqlite.ServerVersion
        End Get
    End Property

    Public Overrides ReadOnly Property State As ConnectionState
        Get
            Return sqlite.State
        End Get
    End Property

    Public Overrides Sub Open()
        Dim partes As New DbConnectionStringBuilder With {.ConnectionString = cadena}
        _EsAccess = partes.ContainsKey("Provider")
        sqlite.ConnectionString = "Data Source=" & CStr(partes(If(EsAccess, "Data Source", "Initial Catalog")))
        sqlite.Open()
    End Sub

    Public Overrides Sub Close()
        sqlite.Close()
    End Sub

    Public Overrides Sub ChangeDatabase(databaseName As String)
        sqlite.ChangeDatabase(databaseName)
    End Sub

    Protected Overrides Function BeginDbTransaction(isolationLevel As IsolationLevel) As DbTransaction
        Return sqlite.BeginTransaction(isolationLevel)
    End Function

    Protected Overrides Function CreateDbCommand() As DbCommand
        Return New BBDDSqliteCommand(Me, sqlite.CreateCommand())
    End Function

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then sqlite.Dispose()
        MyBase.Dispose(disposing)
    End Sub
End Class
