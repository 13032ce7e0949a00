' Describes a PEDIDOS export made of a header and a list of FicheroPedidosDetalleCabecera, with
' the same JsonIgnore pattern and the same catalog built on first read and then cached as the
' ENCARGOS export. The catalog holds two code ranges: 50xxx entries with names such as
' NumeroPedido, Lineas and PCPedido, and 51xxx entries with per-line names such as NumeroLinea,
' Pedidas and PC.
Imports Newtonsoft.Json

<Serializable>
Public Class FicheroPedidos
    Implements IFicheroExportacion

    ''' <summary>
    ''' Stays Nothing until dictCampos is first read; after that it holds the single catalog that
    ''' every read shares.
    ''' </summary>
    Private _dictCampos As Dictionary(Of Integer, Tuple(Of String, Type))

    <JsonIgnore>
    Public ReadOnly Property tipoFichero As EnumDataExtractor.TipoFichero Implements IFicheroExportacion.tipoFichero
        Get
            Return EnumDataExtractor.TipoFichero.PEDIDOS
        End Get
    End Property

    <JsonIgnore>
    Public ReadOnly Property dictCampos As Dictionary(Of Integer, Tuple(Of String, Type)) Implements IFicheroExportacion.dictCampos
        Get
            If _dictCampos Is Nothing Then
                _dictCampos = GenerarDictCampos()
            End If
            Return _dictCampos
        End Get
    End Property

    Public Property cabecera As FicheroPedidosCabecera
    Public Property Items As List(Of FicheroPedidosDetalleCabecera)

    Private Function GenerarDictCampos() As Dictionary(Of Integer, Tuple(Of String, Type))
        Dim dict As New Dictionary(Of Integer, Tuple(Of String, Type))

        ' IdPedido appears here and again under 51010, both times as String, so a lookup by name
        ' alone matches two entries and only the numeric code tells them apart.
        dict.Add(50010, Tuple.Create(Of String, Type)("IdPedido", GetType(String)))
        dict.Add(50020, Tuple.Create(Of String, Type)("NumeroPedido", GetType(Integer)))
        dict.Add(50030, Tuple.Create(Of String, Type)("FechaPedido", GetType(DateTime)))
        ' FechaPedido and HoraPedido are separate entries: DateTime for 50030 and TimeSpan for
        ' 50040.
        dict.Add(50040, Tuple.Create(Of String, Type)("HoraPedido", GetType(TimeSpan)))
        dict.Add(50050, Tuple.Create(Of String, Type)("IdProveedor", GetType(Integer)))
        dict.Add(50060, Tuple.Create(Of String, Type)("CodProveedor", GetType(Integer)))
        dict.Add(50070, Tuple.Create(Of String, Type)("NombreProveedor", GetType(String)))
        ' Integer? marks the user fields that may have no value, as the vendor fields do in the
        ' ENCARGOS catalog.
        dict.Add(50080, Tuple.Create(Of String, Type)("IdUsuario", GetType(Integer?)))
        dict.Add(50090, Tuple.Create(Of String, Type)("CodUsuario", GetType(Integer?)))
        dict.Add(50100, Tuple.Create(Of String, Type)("NombreUsuario", GetType(String)))
        dict.Add(50110, Tuple.Create(Of String, Type)("Lineas", GetType(Integer)))
        dict.Add(50120, Tuple.Create(Of String, Type)("Unidades", GetType(Integer)))
        ' The amounts from 50130 to 50150 are Decimal? and may be empty, whereas the per-line
        ' amounts from 51070 on are plain Decimal.
        dict.Add(50130, Tuple.Create(Of String, Type)("PvpPedido", GetType(Decimal?)))
        dict.Add(50140, Tuple.Create(Of String, Type)("PVAlbPedido", GetType(Decimal?)))
        dict.Add(50150, Tuple.Create(Of String, Type)("PCPedido", GetType(Decimal?)))
        dict.Add(50170, Tuple.Create(Of String, Type)("LP", GetType(String)))
        ' The 51xxx range starts here and holds the per-line fields.
        dict.Add(51010, Tuple.Create(Of String, Type)("IdPedido", GetType(String)))
        dict.Add(51020, Tuple.Create(Of String, Type)("NumeroLinea", GetType(Integer)))
        dict.Add(51030, Tuple.Create(Of String, Type)("CNArticulo", GetType(String)))
        dict.Add(51040, Tuple.Create(Of String, Type)("Denominacion", GetType(String)))
        dict.Add(51050, Tuple.Create(Of String, Type)("Pedidas", GetType(Integer)))
        dict.Add(51060, Tuple.Create(Of String, Type)("Bonificadas", GetType(Integer)))
        dict.Add(51070, Tuple.Create(Of String, Type)("PVP", GetType(Decimal)))
        dict.Add(51080, Tuple.Create(Of String, Type)("PVAlb", GetType(Decimal)))
        dict.Add(51090, Tuple.Create(Of String, Type)("PC", GetType(Decimal)))
        dict.Add(51100, Tuple.Create(Of String, Type)("PCTotal", GetType(Decimal)))
        dict.Add(51120, Tuple.Create(Of String, Type)("Impuesto", GetType(Decimal)))


        Return dict
    End Function
End Class

''' <summary>
''' Adds nothing to FicheroCabecera; it gives cabecera a type of its own for this export.
''' </summary>
Public Class FicheroPedidosCabecera
    Inherits FicheroCabecera
End Class
