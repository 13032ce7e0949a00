''' <summary>
''' Plain data holder for one order line, keyed by IdPedido and NumeroLinea; its price fields are
''' non-nullable Decimal, so an unset value reads as 0.
''' </summary>
Public Class FicheroPedidosDetalleLineas
    Public Property IdPedido As Integer
    Public Property NumeroLinea As Integer
    Public Property CNArticulo As String
    Public Property Denominacion As String
    Public Property Pedidas As Integer
    Public Property Bonificadas As Integer
    Public Property PVP As Decimal
    Public Property PVAlb As Decimal
    Public Property PC As Decimal
    Public Property PCTotal As Decimal
    Public Property Impuesto As Decimal
End Class
