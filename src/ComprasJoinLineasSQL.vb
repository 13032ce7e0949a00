''' <summary>
''' Holds one flat record of auto-implemented properties with no logic: albaran-level fields and
''' totals, four parallel per-tipo breakdowns, then the fields of a single line. Nothing here
''' computes or checks a value, so totals such as TotalPVP match line values only if the code
''' filling the record makes them match.
''' </summary>
Public Class ComprasJoinLineasSQL

#Region "PROPIEDADES"
    Property IdAlbaran As Integer
    Property Anio As Integer
    ''' <summary>
    ''' Nullable, so a record can carry no provider; reading Value while HasValue is False throws
    ''' InvalidOperationException.
    ''' </summary>
    Property IdProveedor As Integer?
    Property CodProveedor As Integer?
    Property NombreProveedor As String
    Property TipoProveedor As String
    Property Empresa As Integer
    Property NReferenciaAlb As String
    Property NumeroLineas As Integer
    Property NumeroUnidades As Integer
    Property TotalPVP As Decimal
    Property TotalPVAlb As Decimal
    Property TotalPC As Decimal
    Property TotalMgPC As Decimal
    Property TotalBeneficio As Decimal
    Property IdUsuario As Integer?
    Property CodUsuario As Integer?
    Property NombreUsuario As String
    Property TipoAlb As String
    Property OrigenAlb As String
    ''' <summary>
    ''' All four dates are kept as strings, so no parsing or validation happens here and any
    ''' comparison on them is textual.
    ''' </summary>
    Property FechaAlb As String
    Property FechaRecepcion As String
    Property FechaTransmision As String
    Property FechaAlta As String
    Property NFactura As String

    ''' <summary>
    ''' Four parallel sets with suffixes 0 to 3, each with base, PvAlb, PVP, line count and unit
    ''' count; adding another tipo means adding all five properties.
    ''' </summary>
    Property BaseTipo0 As Decimal
    Property PvAlbTipo0 As Decimal
    Property PVPTipo0 As Decimal
    Property NLineasTipo0 As Integer
    Property NUnidadesTipo0 As Integer
    Property BaseTipo1 As Decimal
    Property PvAlbTipo1 As Decimal
    Property PVPTipo1 As Decimal
    Property NLineasTipo1 As Integer
    Property NUnidadesTipo1 As Integer
    Property BaseTipo2 As Decimal
    Property PvAlbTipo2 As Decimal
    Property PVPTipo2 As Decimal
    Property NLineasTipo2 As Integer
    Property NUnidadesTipo2 As Integer
    Property BaseTipo3 As Decimal
    Property PvAlbTipo3 As Decimal
    Property PVPTipo3 As Decimal
    Property NLineasTipo3 As Integer
    Property NUnidadesTipo3 As Integer

    Property NLinea As Integer
    Property CNArticulo As String
    Property DenominacionArticulo As String

    Property Pedidas As Integer
    Property Bonificadas As Integer
    Property Recibidas As Integer

    Property PVP As Decimal
    Property PvAlb As Decimal
    Property PC As Decimal
    Property PCTotal As Decimal
    Property MgPC As Decimal
    Property PVPTotal As Decimal

    Property Impuesto As Decimal
    Property RecEquiv As Decimal
    Property CodigoBarrasArticulo As String
    ''' <summary>
    ''' Nullable unlike the other counts, so a missing stock stays Nothing rather than reading as 0.
    ''' </summary>
    Property StockFinal As Integer?
#End Region

End Class
