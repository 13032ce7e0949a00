''' <summary>
''' Holds one detail line of a sale as a plain property bag with no logic, carrying IdVenta and
''' NLinea to place it within a sale. Its fields cover the dispensed and the prescribed article, the
''' paying entity and contribution type, units, prices and amounts, stock before and after, tax, the
''' family, category and subcategory codes, the laboratory, and the Datamatrix lot and expiry.
''' Nothing is computed or checked here, so ImporteNeto, BeneficioLinea and the other amounts are
''' only as consistent as whatever fills them. Nullable amounts, stocks and codes can tell absent
''' from zero, but Impuesto and the integer ids read 0 when unset.
''' </summary>
Public Class FicheroVentasDetalleLineas
    Public Property IdVenta As Integer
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
