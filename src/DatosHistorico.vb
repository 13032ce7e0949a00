''' <summary>
''' Holds the parts of a query (fields, tables, condition, date bounds, order) plus an
''' AnuDesde–AnuHasta range; it has no logic of its own.
''' </summary>
Public Class DatosHistorico

    Public Property AnuDesde As Integer
    Public Property AnuHasta As Integer

    Public Property Campos As String
    Public Property Tablas As String
    Public Property Condicion As String
    Public Property CondFDesde As String
    Public Property CondFHasta As String
    Public Property Orden As String
    Public Property CondFecha_Siempre As Boolean

End Class
