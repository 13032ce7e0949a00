Imports System.Data.Common
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

''' <summary>
''' Stand-in for the pharmacy database engines: an Access or SQL Server command. Before the
''' statement runs on SQLite it turns the forms of those engines that SQLite lacks into SQLite's.
''' Dates are stored as 'yyyy-MM-dd HH:mm:ss' text.
''' </summary>
Public Class BBDDSqliteCommand
    Inherits DbCommand

    Private Const FORMATO_SQLITE As String = "yyyy-MM-dd HH:mm:ss"
    Private ReadOnly conexion As BBDDSqliteConnection
    Private ReadOnly sqlite As SqliteCommand

    Friend Sub New(_conexion As BBDDSqliteConnection, _sqlite As SqliteCommand)
        conexion = _conexion
        sqlite = _sqlite
    End Sub

    Public Overrides Property CommandText As String

    ''' <summary>
    ''' Access: #MM/dd/yyyy[ HH:mm:ss]# and #MM/yyyy# literals, ISNULL(x) and Format(x, 'yyyy mm dd
    ''' hh nn ss'). SQL Server: 'dd/MM/yy[ HH:mm:ss]' strings compared with a column, read day first.
    ''' FORMAT(x, pattern) of SQL Server takes .NET patterns.
    ''' </summary>
    Friend Function TraducirSql(sql As String) As String
        If conexion.EsAccess Then
            sql = Regex.Replace(sql, "#(\d{2}/(?:\d{2}/)?\d{4}(?: \d{2}:\d{2}:\d{2})?)#",
                Function(m) "'" & DateTime.ParseExact(m.Groups(1).Value, {"MM/dd/yyyy", "MM/dd/yyyy HH:mm:ss", "MM/yyyy"}, CultureInfo.InvariantCulture, DateTimeStyles.None).ToString(FORMATO_SQLITE) & "'")
            sql = Regex.Replace(sql, "\bISNULL\(([^()]+)\)", "($1 IS NULL)", RegexOptions.IgnoreCase)
            Return Regex.Replace(sql, "\bFORMAT\(", "FORMATO_ACCESS(", RegexOptions.IgnoreCase)
        End If
        Return Regex.Replace(sql, "([\w\]]\s*(?:<=|>=|<>|!=|=|<|>)\s*)'(\d{2}/\d{2}/\d{2}(?: \d{2}:\d{2}:\d{2})?)'",
            Function(m) m.Groups(1).Value & "'" & DateTime.ParseExact(m.Groups(2).Value, {"dd/MM/yy", "dd/MM/yy HH:mm:ss"}, CultureInfo.InvariantCulture, DateTimeStyles.None).ToString(FORMATO_SQLITE) & "'")
    End Function

    Private Function Preparar() As SqliteCommand
        sqlite.CommandText = TraducirSql(CommandText)
        Return sqlite
    End Function

    Public Overrides Property CommandTimeout As Integer
    Public Overrides Property CommandType As CommandType
    Public Overrides Property DesignTimeVisible As Boolean
    Public Overrides Property UpdatedRowSource As UpdateRowSource

    Protected Overrides Property DbConnection As DbConnection
        Get
            Return conexion
        End Get
        Set(value As DbConnection)
            Throw New NotSupportedException
        End Set
    End Property

    Protected Overrides ReadOnly Property DbParameterCollection As DbParameterCollection
        Get
            Return sqlite.Parameters
        End Get
    End Property

    Protected Overrides Property DbTransaction As DbTransaction
        Get
            Return sqlite.Transaction
        End Get
        Set(value As DbTransaction)
            sqlite.Transaction = CType(value, SqliteTransaction)
        End Set
    End Property

    Public Overrides Sub Cancel()
        sqlite.Cancel()
    End Sub

    Public Overrides Sub Prepare()
    End Sub

    Protected Overrides Function CreateDbParameter() As DbParameter
        Return sqlite.CreateParameter()
    End Function

    Protected Overrides Function ExecuteDbDataReader(behavior As CommandBehavior) As DbDataReader
        Return Preparar().ExecuteReader(behavior)
    End Function

    Public Overrides Function ExecuteNonQuery() As Integer
        Return Preparar().ExecuteNonQuery()
    End Function

    Public Overrides Function ExecuteScalar() As Object
        Return Preparar().ExecuteScalar()
    End Function
End Class

''' <summary>
''' SQL Server's FORMAT(value, pattern) with a .NET pattern, over a stored date.
''' </summary>
<SqliteFunction(Name:="FORMAT", Arguments:=2, FuncType:=FunctionType.Scalar)>
Public Class FormatoNet
    Inherits SqliteFunction

    Public Overrides Function Invoke(args() As Object) As Object
        If args(0) Is Nothing OrElse IsDBNull(args(0)) Then Return DBNull.Value
        Return DateTime.Parse(CStr(args(0)), CultureInfo.InvariantCulture).ToString(Patron(CStr(args(1))), CultureInfo.InvariantCulture)
    End Function

    Protected Overridable Function Patron(_patron As String) As String
        Return _patron
    End Function
End Class

''' <summary>
''' Access's Format(value, pattern): y year, m month, d day, h hour, n minute, s second.
''' </summary>
<SqliteFunction(Name:="FORMATO_ACCESS", Arguments:=2, FuncType:=FunctionType.Scalar)>
Public Class FormatoAccess
    Inherits FormatoNet

    Protected Overrides Function Patron(_patron As String) As String
        Return _patron.ToLowerInvariant().Replace("m", "M").Replace("h", "H").Replace("n", "m")
    End Function
End Class
