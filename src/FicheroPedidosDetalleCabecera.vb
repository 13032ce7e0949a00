''' <summary>
''' Plain data holder for the header of one order: identifiers, date and time kept as strings,
''' supplier and user data, counts and nullable price totals. lineasItem carries the order's line
''' objects, which also have an IdPedido property, though nothing here checks that the two match.
''' </summary>
Public Class FicheroPedidosDetalleCabecera
    Public Property IdPedido As Integer
    Public Property NumeroPedido As Integer
    Public Property FechaPedido As String
    Public Property HoraPedido As String
    Public Property IdProveedor As Integer
    Public Property CodProveedor As Integer
    Public Property NombreProveedor As String
    Public Property IdUsuario As Nullable(Of Integer)
    Public Property CodUsuario As Nullable(Of Integer)
    Public Property NombreUsuario As String
    Public Property Lineas As Integer
    Public Property Unidades As Integer
    Public Property PvpPedido As Nullable(Of Decimal)
    Public Property PVAlbPedido As Nullable(Of Decimal)
    Public Property PCPedido As Nullable(Of Decimal)
    Public Property LP As String

    Public Property lineasItem As List(Of FicheroPedidosDetalleLineas)
End Class
