''' <summary>
''' A flat record with no logic that puts sale-level values and per-line values side by side in one
''' object: identifiers, date and time as strings, payments, totals, points, line number, article
''' and prescription data, entity and contribution type, units, line amounts, stock, tax, the
''' family, category and subcategory hierarchy, laboratory and datamatrix fields. Amounts are mostly
''' Nullable(Of Decimal), so a missing value stays Nothing rather than zero. NLinea, IdEntidad,
''' IdTipoAportacion, UnidadesVendidas, Impuesto, IdVenta, Anio, Puesto and Empresa are not
''' nullable, so an unset one reads as 0. Several percentage-like and date-like values are held as
''' plain strings, with no parsing or validation.
''' </summary>
Public Class VentasJoinLineasSQL

    Public Property IdVenta As Integer
    Public Property Anio As Integer
    Public Property FechaVenta As String
    Public Property Hora As String
    Public Property Puesto As Integer
    Public Property Empresa As Integer
    Public Property PagoEfectivo As String
    Public Property PagoTarjeta As String
    Public Property Fidelizacion As String
    Public Property IdCliente As Nullable(Of Integer)
    Public Property IdPerfil As Nullable(Of Integer)
    Public Property Perfil As String
    Public Property Marketing As String
    Public Property IdVendedor As Nullable(Of Integer)
    Public Property CodVendedor As Nullable(Of Integer)
    Public Property NombreVendedor As String
    Public Property NumeroTiquet As String
    Public Property PvpVenta As Nullable(Of Decimal)
    Public Property PvpFactVenta As Nullable(Of Decimal)
    Public Property ImporteBrutoVenta As Nullable(Of Decimal)
    Public Property DescuentoVenta As Nullable(Of Decimal)
    Public Property ImporteNetoVenta As Nullable(Of Decimal)
    Public Property Pago As Nullable(Of Decimal)
    Public Property ImporteFacturadoVenta As Nullable(Of Decimal)
    Public Property CMV As Nullable(Of Decimal)
    Public Property Beneficio As Nullable(Of Decimal)
    Public Property PtoFidVenta As Nullable(Of Decimal)
    Public Property PtoFidTotal As Nullable(Of Decimal)
    Public Property Observaciones As String
    Public Property NLinea As Integer
    Public Property Operacion As String
    Public Property CNvendido As String
    Public Property DenominacionArtVendido As String
    Public Property CodigoBarrasArtVendido As String
    Public Property VL As String
    Public Property RecetaElectronica As String
    Public Property IdReceta As String
    Public Property PActivoMarca As String
    Public Property CNPrescrito As String
    Public Property DenominacionPrescrita As String
    Public Property IdDispensacion As String
    Public Property IdEntidad As Integer
    Public Property CodEntidad As String
    Public Property NombreEntidad As String
    Public Property IdTipoAportacion As Integer
    Public Property CodigoTipoAportacion As String
    Public Property NombreTipoAportacion As String
    Public Property TsiTipoAportacion As String
    Public Property PorcenTipoAport As String
    Public Property UnidadesVendidas As Integer
    Public Property PvpArticulo As Nullable(Of Decimal)
    Public Property PvpFactArticulo As Nullable(Of Decimal)
    Public Property ImporteBruto As Nullable(Of Decimal)
    Public Property Descuento As Nullable(Of Decimal)
    Public Property ImporteNeto As Nullable(Of Decimal)
    Public Property ImporteFacturado As Nullable(Of Decimal)
    Public Property CMVLinea As Nullable(Of Decimal)
    Public Property BeneficioLinea As Nullable(Of Decimal)
    Public Property Factura As String
    Public Property StockIni As Nullable(Of Integer)
    Public Property StockFin As Nullable(Of Integer)
    Public Property Impuesto As Decimal
    Public Property IdFamilia As Nullable(Of Integer)
    Public Property CodFamilia As Nullable(Of Integer)
    Public Property NombreFamilia As String
    Public Property IdCategoria As Nullable(Of Integer)
    Public Property CodCategoria As Nullable(Of Integer)
    Public Property NombreCategoria As String
    Public Property IdSubCategoria As Nullable(Of Integer)
    Public Property CodSubCategoria As Nullable(Of Integer)
    Public Property NombreSubCategoria As String
    Public Property CodLaboratorio As String
    Public Property NombreLaboratorio As String
    Public Property LoteDatamatrix As String
    Public Property CaducidadDatamatrix As String

End Class
