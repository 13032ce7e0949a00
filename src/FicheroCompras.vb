Imports Newtonsoft.Json

''' <summary>
''' Delivery-note export: one header a note, each with its received lines in lineasItem.
''' </summary>
<Serializable>
Public Class FicheroCompras
    Implements IFicheroExportacion

    ''' <summary>
    ''' Cache for dictCampos, built on the first read and then reused by this instance.
    ''' </summary>
    Private _dictCampos As Dictionary(Of Integer, Tuple(Of String, Type))

    ''' <summary>
    ''' JsonIgnore keeps this property and dictCampos out of the JSON. Of the public properties,
    ''' only cabecera and Items are written.
    ''' </summary>
    <JsonIgnore>
    Public ReadOnly Property tipoFichero As EnumDataExtractor.TipoFichero Implements IFicheroExportacion.tipoFichero
        Get
            Return EnumDataExtractor.TipoFichero.ALBARANES
        End Get
    End Property

    <JsonIgnore>
    Public ReadOnly Property dictCampos As Dictionary(Of Integer, Tuple(Of String, Type)) Implements IFicheroExportacion.dictCampos
        Get
            ' The dictionary is built lazily on first access. Later reads return the same
            ' instance, so a change made to it by a caller is seen by later reads too.
            If _dictCampos Is Nothing Then
                _dictCampos = GenerarDictCampos()
            End If
            Return _dictCampos
        End Get
    End Property

    ''' <summary>
    ''' cabecera is the shared file header. Items holds one entry per delivery note, as grouped by
    ''' ObtenerLineasCompras.
    ''' </summary>
    Public Property cabecera As FicheroComprasCabecera
    Public Property Items As List(Of FicheroComprasDetalleCabecera)

    ''' <summary>
    ''' Codes 20xxx describe the delivery-note columns and 21xxx the line columns, which start by repeating
    ''' IdAlbaran. Dates and times held as text are typed DateTime and TimeSpan so that filters on them
    ''' are written as dates.
    ''' </summary>
    Private Function GenerarDictCampos() As Dictionary(Of Integer, Tuple(Of String, Type))
        ' The key is the field code and the value is the column name with its type. Each name must
        ' equal a column alias of ObtenerLineasCompras' derived table, because filters are
        ' appended against those aliases.
        Dim dict As New Dictionary(Of Integer, Tuple(Of String, Type))

        ' Within each block the codes rise in steps of 10, in the order of the SELECT's columns.
        dict.Add(20010, Tuple.Create(Of String, Type)("IdAlbaran", GetType(Integer)))
        dict.Add(20020, Tuple.Create(Of String, Type)("Anio", GetType(Integer)))
        dict.Add(20030, Tuple.Create(Of String, Type)("IdProveedor", GetType(Integer?)))
        dict.Add(20040, Tuple.Create(Of String, Type)("CodProveedor", GetType(Integer?)))
        dict.Add(20050, Tuple.Create(Of String, Type)("NombreProveedor", GetType(String)))
        dict.Add(20060, Tuple.Create(Of String, Type)("TipoProveedor", GetType(String)))
        dict.Add(20070, Tuple.Create(Of String, Type)("Empresa", GetType(Integer)))
        dict.Add(20080, Tuple.Create(Of String, Type)("NReferenciaAlb", GetType(String)))
        dict.Add(20090, Tuple.Create(Of String, Type)("NumeroLineas", GetType(Integer)))
        dict.Add(20100, Tuple.Create(Of String, Type)("NumeroUnidades", GetType(Integer)))
        dict.Add(20110, Tuple.Create(Of String, Type)("TotalPVP", GetType(Decimal)))
        dict.Add(20120, Tuple.Create(Of String, Type)("TotalPVAlb", GetType(Decimal)))
        dict.Add(20130, Tuple.Create(Of String, Type)("TotalPC", GetType(Decimal)))
        dict.Add(20140, Tuple.Create(Of String, Type)("TotalMgPC", GetType(Decimal)))
        dict.Add(20150, Tuple.Create(Of String, Type)("TotalBeneficio", GetType(Decimal)))
        dict.Add(20160, Tuple.Create(Of String, Type)("IdUsuario", GetType(Integer?)))
        dict.Add(20170, Tuple.Create(Of String, Type)("CodUsuario", GetType(Integer?)))
        dict.Add(20180, Tuple.Create(Of String, Type)("NombreUsuario", GetType(String)))
        dict.Add(20190, Tuple.Create(Of String, Type)("TipoAlb", GetType(String)))
        dict.Add(20200, Tuple.Create(Of String, Type)("OrigenAlb", GetType(String)))
        ' The four note dates are typed DateTime here, while the header properties hold them as
        ' String.
        dict.Add(20210, Tuple.Create(Of String, Type)("FechaAlb", GetType(DateTime)))
        dict.Add(20220, Tuple.Create(Of String, Type)("FechaRecepcion", GetType(DateTime)))
        dict.Add(20230, Tuple.Create(Of String, Type)("FechaTransmision", GetType(DateTime)))
        dict.Add(20240, Tuple.Create(Of String, Type)("FechaAlta", GetType(DateTime)))
        dict.Add(20250, Tuple.Create(Of String, Type)("NFactura", GetType(String)))
        ' This follows a fixed pattern of code = 20260 + 50 × type + 10 × position, with the
        ' positions Base, PvAlb, PVP, NLineas, NUnidades. For example, NLineasTipo2 is 20260 + 100
        ' + 30 = 20390. The order matches the one in which columnasTipos builds the columns.
        dict.Add(20260, Tuple.Create(Of String, Type)("BaseTipo0", GetType(Decimal)))
        dict.Add(20270, Tuple.Create(Of String, Type)("PvAlbTipo0", GetType(Decimal)))
        dict.Add(20280, Tuple.Create(Of String, Type)("PVPTipo0", GetType(Decimal)))
        dict.Add(20290, Tuple.Create(Of String, Type)("NLineasTipo0", GetType(Integer)))
        dict.Add(20300, Tuple.Create(Of String, Type)("NUnidadesTipo0", GetType(Integer)))
        dict.Add(20310, Tuple.Create(Of String, Type)("BaseTipo1", GetType(Decimal)))
        dict.Add(20320, Tuple.Create(Of String, Type)("PvAlbTipo1", GetType(Decimal)))
        dict.Add(20330, Tuple.Create(Of String, Type)("PVPTipo1", GetType(Decimal)))
        dict.Add(20340, Tuple.Create(Of String, Type)("NLineasTipo1", GetType(Integer)))
        dict.Add(20350, Tuple.Create(Of String, Type)("NUnidadesTipo1", GetType(Integer)))
        dict.Add(20360, Tuple.Create(Of String, Type)("BaseTipo2", GetType(Decimal)))
        dict.Add(20370, Tuple.Create(Of String, Type)("PvAlbTipo2", GetType(Decimal)))
        dict.Add(20380, Tuple.Create(Of String, Type)("PVPTipo2", GetType(Decimal)))
        dict.Add(20390, Tuple.Create(Of String, Type)("NLineasTipo2", GetType(Integer)))
        dict.Add(20400, Tuple.Create(Of String, Type)("NUnidadesTipo2", GetType(Integer)))
        dict.Add(20410, Tuple.Create(Of String, Type)("BaseTipo3", GetType(Decimal)))
        dict.Add(20420, Tuple.Create(Of String, Type)("PvAlbTipo3", GetType(Decimal)))
        dict.Add(20430, Tuple.Create(Of String, Type)("PVPTipo3", GetType(Decimal)))
        dict.Add(20440, Tuple.Create(Of String, Type)("NLineasTipo3", GetType(Integer)))
        dict.Add(20450, Tuple.Create(Of String, Type)("NUnidadesTipo3", GetType(Integer)))
        ' The line block starts again at 21010 with IdAlbaran. A filter on 20010 or on 21010
        ' therefore names the same column of the derived table.
        dict.Add(21010, Tuple.Create(Of String, Type)("IdAlbaran", GetType(Integer)))
        dict.Add(21020, Tuple.Create(Of String, Type)("NLinea", GetType(Integer)))
        dict.Add(21030, Tuple.Create(Of String, Type)("CNArticulo", GetType(String)))
        dict.Add(21040, Tuple.Create(Of String, Type)("DenominacionArticulo", GetType(String)))
        dict.Add(21050, Tuple.Create(Of String, Type)("Pedidas", GetType(Integer)))
        dict.Add(21060, Tuple.Create(Of String, Type)("Bonificadas", GetType(Integer)))
        dict.Add(21070, Tuple.Create(Of String, Type)("Recibidas", GetType(Integer)))
        dict.Add(21080, Tuple.Create(Of String, Type)("PVP", GetType(Decimal)))
        dict.Add(21090, Tuple.Create(Of String, Type)("PVAlb", GetType(Decimal)))
        dict.Add(21100, Tuple.Create(Of String, Type)("PC", GetType(Decimal)))
        ' PCTotal and PVPTotal are not stored columns; the SQL computes them as PC × Recibidas and
        ' PVP × Recibidas.
        dict.Add(21110, Tuple.Create(Of String, Type)("PCTotal", GetType(Decimal)))
        dict.Add(21120, Tuple.Create(Of String, Type)("MgPC", GetType(Decimal)))
        dict.Add(21130, Tuple.Create(Of String, Type)("PVPTotal", GetType(Decimal)))
        dict.Add(21140, Tuple.Create(Of String, Type)("Impuesto", GetType(Decimal)))
        dict.Add(21150, Tuple.Create(Of String, Type)("RecEquiv", GetType(Decimal)))
        dict.Add(21160, Tuple.Create(Of String, Type)("CodigoBarrasArticulo", GetType(String)))
        ' StockFinal is the only nullable line column here, so a NULL value reads as Nothing
        ' rather than 0.
        dict.Add(21170, Tuple.Create(Of String, Type)("StockFinal", GetType(Integer?)))

        Return dict
    End Function
End Class

''' <summary>
''' Adds no members to FicheroCabecera.
''' </summary>
Public Class FicheroComprasCabecera
    Inherits FicheroCabecera
End Class

''' <summary>
''' One delivery note with its lines, including the totals of its four tax-rate groups.
''' </summary>
Public Class FicheroComprasDetalleCabecera
    ''' <summary>
    ''' Copiar fills each property only from a same-named property of identical type on the joined
    ''' row. Changing a type here, for example Integer to Integer?, leaves the field at its default
    ''' with no error.
    ''' </summary>
    Public Property IdAlbaran As Integer
    Public Property Anio As Integer
    Public Property IdProveedor As Integer?
    Public Property CodProveedor As Integer?
    Public Property NombreProveedor As String
    Public Property TipoProveedor As String
    Public Property Empresa As Integer
    Public Property NReferenciaAlb As String
    Public Property NumeroLineas As Integer
    Public Property NumeroUnidades As Integer
    Public Property TotalPVP As Decimal
    Public Property TotalPVAlb As Decimal
    Public Property TotalPC As Decimal
    Public Property TotalMgPC As Decimal
    Public Property TotalBeneficio As Decimal
    Public Property IdUsuario As Integer?
    Public Property CodUsuario As Integer?
    Public Property NombreUsuario As String
    Public Property TipoAlb As String
    Public Property OrigenAlb As String
    ''' <summary>
    ''' The dates are held as text here, so Consultar formats them before Copiar moves them. They
    ''' are filled only if the joined row's property is also String.
    ''' </summary>
    Public Property FechaAlb As String
    Public Property FechaRecepcion As String
    Public Property FechaTransmision As String
    Public Property FechaAlta As String
    Public Property NFactura As String
    ''' <summary>
    ''' Each group's totals arrive already summed in SQL and are repeated on every row of the note;
    ''' Copiar takes them from the group's first row.
    ''' </summary>
    Public Property BaseTipo0 As Decimal
    Public Property PvAlbTipo0 As Decimal
    Public Property PVPTipo0 As Decimal
    Public Property NLineasTipo0 As Integer
    Public Property NUnidadesTipo0 As Integer
    Public Property BaseTipo1 As Decimal
    Public Property PvAlbTipo1 As Decimal
    Public Property PVPTipo1 As Decimal
    Public Property NLineasTipo1 As Integer
    Public Property NUnidadesTipo1 As Integer
    Public Property BaseTipo2 As Decimal
    Public Property PvAlbTipo2 As Decimal
    Public Property PVPTipo2 As Decimal
    Public Property NLineasTipo2 As Integer
    Public Property NUnidadesTipo2 As Integer
    Public Property BaseTipo3 As Decimal
    Public Property PvAlbTipo3 As Decimal
    Public Property PVPTipo3 As Decimal
    Public Property NLineasTipo3 As Integer
    Public Property NUnidadesTipo3 As Integer

    ''' <summary>
    ''' Agrupar sets this property by reflection under this exact name, with case. Renaming it or
    ''' making it read-only makes grouping the purchases fail.
    ''' </summary>
    Public Property lineasItem As List(Of FicheroComprasDetalleLineas)
End Class
