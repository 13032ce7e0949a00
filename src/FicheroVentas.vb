Imports Newtonsoft.Json

''' <summary>
''' Sales export: one header a sale, each with its sold lines in lineasItem.
''' </summary>
<Serializable>
Public Class FicheroVentas
    Implements IFicheroExportacion

    ''' <summary>
    ''' Cache for dictCampos. It is Nothing until the first read and then holds the same dictionary
    ''' for the life of the instance, because only the getter assigns it.
    ''' </summary>
    Private _dictCampos As Dictionary(Of Integer, Tuple(Of String, Type))

    ''' <summary>
    ''' Always VENTAS, whatever cabecera and Items contain.
    ''' </summary>
    <JsonIgnore>
    Public ReadOnly Property tipoFichero As EnumDataExtractor.TipoFichero Implements IFicheroExportacion.tipoFichero
        Get
            Return EnumDataExtractor.TipoFichero.VENTAS
        End Get
    End Property

    ''' <summary>
    ''' Built on the first read and returned by reference after that. A caller that adds or removes
    ''' entries alters the table seen by every later read on this instance.
    ''' </summary>
    <JsonIgnore>
    Public ReadOnly Property dictCampos As Dictionary(Of Integer, Tuple(Of String, Type)) Implements IFicheroExportacion.dictCampos
        Get
            If _dictCampos Is Nothing Then
                _dictCampos = GenerarDictCampos()
            End If
            Return _dictCampos
        End Get
    End Property

    ''' <summary>
    ''' Neither auto-property carries JsonIgnore. Both start as Nothing until the caller assigns
    ''' them.
    ''' </summary>
    Public Property cabecera As FicheroVentasCabecera
    ''' <summary>
    ''' Each element is one whole sale with its own lines. A sale with three lines is one entry here
    ''' holding a three-element lineasItem, not three entries.
    ''' </summary>
    Public Property Items As List(Of FicheroVentasDetalleCabecera)

    ''' <summary>
    ''' Codes 10xxx describe the sale columns and 11xxx the line columns, which start by repeating
    ''' IdVenta. Dates and times held as text are typed DateTime and TimeSpan so that filters on them
    ''' are written as dates.
    ''' </summary>
    Private Function GenerarDictCampos() As Dictionary(Of Integer, Tuple(Of String, Type))
        ' Holds 76 entries: 29 sale codes from 10010 to 10290 and 47 line codes from 11010 to
        ' 11470, each range in steps of 10. Add throws ArgumentException on a repeated key, so the
        ' next sale column would take 10300 and the next line column 11480.
        Dim dict As New Dictionary(Of Integer, Tuple(Of String, Type))

        dict.Add(10010, Tuple.Create(Of String, Type)("IdVenta", GetType(Integer)))
        dict.Add(10020, Tuple.Create(Of String, Type)("Anio", GetType(Integer)))
        dict.Add(10030, Tuple.Create(Of String, Type)("FechaVenta", GetType(DateTime)))
        dict.Add(10040, Tuple.Create(Of String, Type)("Hora", GetType(TimeSpan)))
        dict.Add(10050, Tuple.Create(Of String, Type)("Puesto", GetType(Integer)))
        dict.Add(10060, Tuple.Create(Of String, Type)("Empresa", GetType(Integer)))
        dict.Add(10070, Tuple.Create(Of String, Type)("PagoEfectivo", GetType(String)))
        dict.Add(10080, Tuple.Create(Of String, Type)("PagoTarjeta", GetType(String)))
        dict.Add(10090, Tuple.Create(Of String, Type)("Fidelizacion", GetType(String)))
        ' These Nullable types mirror the Nullable properties IdCliente, IdPerfil, IdVendedor and
        ' CodVendedor on FicheroVentasDetalleCabecera. A sale without a client, profile or seller
        ' can therefore carry Nothing.
        dict.Add(10100, Tuple.Create(Of String, Type)("IdCliente", GetType(Integer?)))
        dict.Add(10110, Tuple.Create(Of String, Type)("IdPerfil", GetType(Integer?)))
        dict.Add(10120, Tuple.Create(Of String, Type)("Perfil", GetType(String)))
        dict.Add(10130, Tuple.Create(Of String, Type)("Marketing", GetType(String)))
        dict.Add(10140, Tuple.Create(Of String, Type)("IdVendedor", GetType(Integer?)))
        dict.Add(10150, Tuple.Create(Of String, Type)("CodVendedor", GetType(Integer?)))
        dict.Add(10160, Tuple.Create(Of String, Type)("NombreVendedor", GetType(String)))
        dict.Add(10170, Tuple.Create(Of String, Type)("NumeroTiquet", GetType(String)))
        ' Every sale amount from PvpVenta (10180) to PtoFidTotal (10280) is Decimal?, matching the
        ' sale properties. Missing amounts stay Nothing rather than becoming 0.
        dict.Add(10180, Tuple.Create(Of String, Type)("PvpVenta", GetType(Decimal?)))
        dict.Add(10190, Tuple.Create(Of String, Type)("PvpFactVenta", GetType(Decimal?)))
        dict.Add(10200, Tuple.Create(Of String, Type)("ImporteBrutoVenta", GetType(Decimal?)))
        dict.Add(10210, Tuple.Create(Of String, Type)("DescuentoVenta", GetType(Decimal?)))
        dict.Add(10220, Tuple.Create(Of String, Type)("ImporteNetoVenta", GetType(Decimal?)))
        dict.Add(10230, Tuple.Create(Of String, Type)("Pago", GetType(Decimal?)))
        dict.Add(10240, Tuple.Create(Of String, Type)("ImporteFacturadoVenta", GetType(Decimal?)))
        dict.Add(10250, Tuple.Create(Of String, Type)("CMV", GetType(Decimal?)))
        dict.Add(10260, Tuple.Create(Of String, Type)("Beneficio", GetType(Decimal?)))
        dict.Add(10270, Tuple.Create(Of String, Type)("PtoFidVenta", GetType(Decimal?)))
        dict.Add(10280, Tuple.Create(Of String, Type)("PtoFidTotal", GetType(Decimal?)))
        dict.Add(10290, Tuple.Create(Of String, Type)("Observaciones", GetType(String)))
        ' IdVenta appears a second time under a new code. Only the integer key has to be unique,
        ' so Add accepts it. A lookup by name instead of by code would find two entries, 10010 and
        ' this one.
        dict.Add(11010, Tuple.Create(Of String, Type)("IdVenta", GetType(Integer)))
        dict.Add(11020, Tuple.Create(Of String, Type)("NLinea", GetType(Integer)))
        dict.Add(11030, Tuple.Create(Of String, Type)("Operacion", GetType(String)))
        dict.Add(11040, Tuple.Create(Of String, Type)("CNvendido", GetType(String)))
        dict.Add(11050, Tuple.Create(Of String, Type)("DenominacionArtVendido", GetType(String)))
        dict.Add(11060, Tuple.Create(Of String, Type)("CodigoBarrasArtVendido", GetType(String)))
        dict.Add(11070, Tuple.Create(Of String, Type)("VL", GetType(String)))
        dict.Add(11080, Tuple.Create(Of String, Type)("RecetaElectronica", GetType(String)))
        dict.Add(11090, Tuple.Create(Of String, Type)("IdReceta", GetType(String)))
        dict.Add(11100, Tuple.Create(Of String, Type)("PActivoMarca", GetType(String)))
        dict.Add(11110, Tuple.Create(Of String, Type)("CNPrescrito", GetType(String)))
        dict.Add(11120, Tuple.Create(Of String, Type)("DenominacionPrescrita", GetType(String)))
        dict.Add(11130, Tuple.Create(Of String, Type)("IdDispensacion", GetType(String)))
        ' IdEntidad and IdTipoAportacion are plain Integer, unlike the nullable Id fields
        ' elsewhere in the table, so the table gives these two no empty value.
        dict.Add(11140, Tuple.Create(Of String, Type)("IdEntidad", GetType(Integer)))
        dict.Add(11150, Tuple.Create(Of String, Type)("CodEntidad", GetType(String)))
        dict.Add(11160, Tuple.Create(Of String, Type)("NombreEntidad", GetType(String)))
        dict.Add(11170, Tuple.Create(Of String, Type)("IdTipoAportacion", GetType(Integer)))
        dict.Add(11180, Tuple.Create(Of String, Type)("CodigoTipoAportacion", GetType(String)))
        dict.Add(11190, Tuple.Create(Of String, Type)("NombreTipoAportacion", GetType(String)))
        dict.Add(11200, Tuple.Create(Of String, Type)("TsiTipoAportacion", GetType(String)))
        dict.Add(11210, Tuple.Create(Of String, Type)("PorcenTipoAport", GetType(String)))
        dict.Add(11220, Tuple.Create(Of String, Type)("UnidadesVendidas", GetType(Integer)))
        dict.Add(11230, Tuple.Create(Of String, Type)("PvpArticulo", GetType(Decimal?)))
        dict.Add(11240, Tuple.Create(Of String, Type)("PvpFactArticulo", GetType(Decimal?)))
        dict.Add(11250, Tuple.Create(Of String, Type)("ImporteBruto", GetType(Decimal?)))
        dict.Add(11260, Tuple.Create(Of String, Type)("Descuento", GetType(Decimal?)))
        dict.Add(11270, Tuple.Create(Of String, Type)("ImporteNeto", GetType(Decimal?)))
        dict.Add(11280, Tuple.Create(Of String, Type)("ImporteFacturado", GetType(Decimal?)))
        dict.Add(11290, Tuple.Create(Of String, Type)("CMVLinea", GetType(Decimal?)))
        dict.Add(11300, Tuple.Create(Of String, Type)("BeneficioLinea", GetType(Decimal?)))
        dict.Add(11310, Tuple.Create(Of String, Type)("Factura", GetType(String)))
        dict.Add(11320, Tuple.Create(Of String, Type)("StockIni", GetType(Integer?)))
        dict.Add(11330, Tuple.Create(Of String, Type)("StockFin", GetType(Integer?)))
        ' Impuesto is the only amount in the line range listed as plain Decimal rather than
        ' Decimal?.
        dict.Add(11340, Tuple.Create(Of String, Type)("Impuesto", GetType(Decimal)))
        dict.Add(11350, Tuple.Create(Of String, Type)("IdFamilia", GetType(Integer?)))
        dict.Add(11360, Tuple.Create(Of String, Type)("CodFamilia", GetType(Integer?)))
        dict.Add(11370, Tuple.Create(Of String, Type)("NombreFamilia", GetType(String)))
        dict.Add(11380, Tuple.Create(Of String, Type)("IdCategoria", GetType(Integer?)))
        dict.Add(11390, Tuple.Create(Of String, Type)("CodCategoria", GetType(Integer?)))
        dict.Add(11400, Tuple.Create(Of String, Type)("NombreCategoria", GetType(String)))
        dict.Add(11410, Tuple.Create(Of String, Type)("IdSubCategoria", GetType(Integer?)))
        dict.Add(11420, Tuple.Create(Of String, Type)("CodSubCategoria", GetType(Integer?)))
        dict.Add(11430, Tuple.Create(Of String, Type)("NombreSubCategoria", GetType(String)))
        dict.Add(11440, Tuple.Create(Of String, Type)("CodLaboratorio", GetType(String)))
        dict.Add(11450, Tuple.Create(Of String, Type)("NombreLaboratorio", GetType(String)))
        dict.Add(11460, Tuple.Create(Of String, Type)("LoteDatamatrix", GetType(String)))
        ' 11470 is the last code in use and the only DateTime in the line range.
        dict.Add(11470, Tuple.Create(Of String, Type)("CaducidadDatamatrix", GetType(DateTime)))

        Return dict
    End Function
End Class

''' <summary>
''' Adds no members, so the sales header is exactly FicheroCabecera under a type of its own.
''' </summary>
Public Class FicheroVentasCabecera
    Inherits FicheroCabecera
End Class

''' <summary>
''' One sale with its lines. Sale-level values as read from the database.
''' </summary>
Public Class FicheroVentasDetalleCabecera
    ''' <summary>
    ''' The sale's key, declared plain Integer. A sale whose key was never set reports 0, not
    ''' Nothing.
    ''' </summary>
    Public Property IdVenta As Integer
    Public Property Anio As Integer
    ''' <summary>
    ''' The date and the time are kept as text exactly as assigned. Nothing in this class parses
    ''' them or checks their format.
    ''' </summary>
    Public Property FechaVenta As String
    Public Property Hora As String
    Public Property Puesto As Integer
    Public Property Empresa As Integer
    Public Property PagoEfectivo As String
    Public Property PagoTarjeta As String
    Public Property Fidelizacion As String
    ''' <summary>
    ''' Nullable, so a sale without a client holds Nothing rather than 0. The same holds for the
    ''' other Nullable properties below.
    ''' </summary>
    Public Property IdCliente As Nullable(Of Integer)
    Public Property IdPerfil As Nullable(Of Integer)
    Public Property Perfil As String
    Public Property Marketing As String
    Public Property IdVendedor As Nullable(Of Integer)
    Public Property CodVendedor As Nullable(Of Integer)
    Public Property NombreVendedor As String
    Public Property NumeroTiquet As String
    ''' <summary>
    ''' The sale amounts are Decimal?, matching the Decimal? types listed for codes 10180 to 10280
    ''' in FicheroVentas.dictCampos.
    ''' </summary>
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

    ''' <summary>
    ''' Each sale owns its lines in this list. It starts as Nothing, so a sale that was never given
    ''' lines carries Nothing here rather than an empty list.
    ''' </summary>
    Public Property lineasItem As List(Of FicheroVentasDetalleLineas)
End Class
