' Holds a portfolio export as a header object plus a list of portfolio entries, where each entry
' carries its own list of line records. It also exposes a fixed table that maps integer field
' codes to a property name and a CLR type. The table is built on the first read of dictCampos and
' kept for the life of the instance, so repeated lookups reuse one dictionary. Codes in the 60000s
' name properties of FicheroCarterasDetalleCabecera and codes in the 61000s name properties of
' FicheroCarterasDetalleLineas, so the two code ranges follow the nesting of Items and lineasItem.
' Newtonsoft.Json skips the type marker and the code table, so JSON output carries only cabecera
' and Items.
Imports Newtonsoft.Json
<Serializable> _
Public Class FicheroCarteras
    Implements IFicheroExportacion

    ''' <summary>
    ''' Every instance reports CARTERAS whatever its contents; JsonIgnore keeps this computed value
    ''' out of JSON, so it is neither written nor expected back when deserializing.
    ''' </summary>
    <JsonIgnore()> Public ReadOnly Property tipoFichero() As EnumDataExtractor.TipoFichero Implements IFicheroExportacion.tipoFichero
        Get
            Return EnumDataExtractor.TipoFichero.CARTERAS
        End Get
    End Property

    ''' <summary>
    ''' Cache for the code table; stays Nothing until dictCampos is first read.
    ''' </summary>
    Private _dictCampos As Dictionary(Of Integer, Tuple(Of String, Type))
    ''' <summary>
    ''' The first read calls GenerarDictCampos and stores the result, and later reads return that
    ''' same dictionary object, so any change a caller makes to it is seen by every later reader of
    ''' this instance.
    ''' </summary>
    <JsonIgnore()> Public ReadOnly Property dictCampos() As Dictionary(Of Integer, Tuple(Of String, Type)) Implements IFicheroExportacion.dictCampos
        Get
            If _dictCampos Is Nothing Then
                _dictCampos = GenerarDictCampos()
            End If
            Return _dictCampos
        End Get
    End Property

    ''' <summary>
    ''' Header part; Nothing until assigned, since no default header is created.
    ''' </summary>
    Private _cabecera As FicheroCarterasCabecera
    Public Property cabecera() As FicheroCarterasCabecera
        Get
            Return _cabecera
        End Get
        Set(ByVal value As FicheroCarterasCabecera)
            _cabecera = value
        End Set
    End Property

    ''' <summary>
    ''' Top-level portfolio entries; Nothing until assigned, so code walking Items has to handle a
    ''' missing list as well as an empty one.
    ''' </summary>
    Private _Items As List(Of FicheroCarterasDetalleCabecera)
    Public Property Items() As List(Of FicheroCarterasDetalleCabecera)
        Get
            Return _Items
        End Get
        Set(ByVal value As List(Of FicheroCarterasDetalleCabecera))
            _Items = value
        End Set
    End Property

    ''' <summary>
    ''' Each code maps to a property name and its type, spelled exactly as the item classes spell
    ''' them; for example, 61090 gives ("PVP", Decimal), matching FicheroCarterasDetalleLineas.PVP.
    ''' The From initializer calls Add for each pair, so a repeated code would throw
    ''' ArgumentException on the first read of dictCampos. Repeated names such as IdCartera under
    ''' both 60010 and 61010 are allowed, because only keys must be unique. Codes step by 10, which
    ''' left room for 61031 between 61030 and 61040.
    ''' </summary>
    Private Function GenerarDictCampos() As Dictionary(Of Integer, Tuple(Of String, Type))
        Return New Dictionary(Of Integer, Tuple(Of String, Type)) From
                    {
                        {60010, New Tuple(Of String, Type)("IdCartera", GetType(Integer))},
                        {60020, New Tuple(Of String, Type)("NumeroCartera", GetType(Integer))},
                        {60030, New Tuple(Of String, Type)("NombreCartera", GetType(String))},
                        {60040, New Tuple(Of String, Type)("Caracteristicas", GetType(String))},
                        {60050, New Tuple(Of String, Type)("ListasInteractivas", GetType(String))},
                        {60060, New Tuple(Of String, Type)("Proveedores", GetType(String))},
                        {60070, New Tuple(Of String, Type)("Laboratorios", GetType(String))},
                        {60080, New Tuple(Of String, Type)("Familias", GetType(String))},
                        {60090, New Tuple(Of String, Type)("Categorias", GetType(String))},
                        {61010, New Tuple(Of String, Type)("IdCartera", GetType(Integer))},
                        {61020, New Tuple(Of String, Type)("NumeroLinea", GetType(Integer))},
                        {61030, New Tuple(Of String, Type)("IdProveedor", GetType(Integer))},
                        {61031, New Tuple(Of String, Type)("CodProveedor", GetType(Integer))},
                        {61040, New Tuple(Of String, Type)("NombreProveedor", GetType(String))},
                        {61050, New Tuple(Of String, Type)("Cantidad", GetType(Integer))},
                        {61060, New Tuple(Of String, Type)("Retenido", GetType(Integer))},
                        {61070, New Tuple(Of String, Type)("CNArticulo", GetType(String))},
                        {61080, New Tuple(Of String, Type)("Denominacion", GetType(String))},
                        {61090, New Tuple(Of String, Type)("PVP", GetType(Decimal))},
                        {61100, New Tuple(Of String, Type)("PVPTotal", GetType(Decimal))}
                    }
    End Function
End Class

''' <summary>
''' One portfolio entry; its nine scalar properties match codes 60010 to 60090 one for one, and
''' lineasItem holds the lines that belong to it.
''' </summary>
Public Class FicheroCarterasDetalleCabecera
    Private _IdCartera As Integer
    Private _NumeroCartera As Integer
    Private _NombreCartera As String
    Private _Caracteristicas As String
    Private _ListasInteractivas As String
    Private _Proveedores As String
    Private _Laboratorios As String
    Private _Familias As String
    Private _Categorias As String

    ''' <summary>
    ''' Lines of this entry; Nothing until assigned. Each line also stores its own IdCartera, and
    ''' nothing here copies the entry's value into its lines, so whoever fills them must set both.
    ''' </summary>
    Private _lineasItem As List(Of FicheroCarterasDetalleLineas)

    Public Property IdCartera() As Integer
        Get
            Return _IdCartera
        End Get
        Set(ByVal value As Integer)
            _IdCartera = value
        End Set
    End Property

    Public Property NumeroCartera() As Integer
        Get
            Return _NumeroCartera
        End Get
        Set(ByVal value As Integer)
            _NumeroCartera = value
        End Set
    End Property

    Public Property NombreCartera() As String
        Get
            Return _NombreCartera
        End Get
        Set(ByVal value As String)
            _NombreCartera = value
        End Set
    End Property

    Public Property Caracteristicas() As String
        Get
            Return _Caracteristicas
        End Get
        Set(ByVal value As String)
            _Caracteristicas = value
        End Set
    End Property

    Public Property ListasInteractivas() As String
        Get
            Return _ListasInteractivas
        End Get
        Set(ByVal value As String)
            _ListasInteractivas = value
        End Set
    End Property

    Public Property Proveedores() As String
        Get
            Return _Proveedores
        End Get
        Set(ByVal value As String)
            _Proveedores = value
        End Set
    End Property

    Public Property Laboratorios() As String
        Get
            Return _Laboratorios
        End Get
        Set(ByVal value As String)
            _Laboratorios = value
        End Set
    End Property

    Public Property Familias() As String
        Get
            Return _Familias
        End Get
        Set(ByVal value As String)
            _Familias = value
        End Set
    End Property

    Public Property Categorias() As String
        Get
            Return _Categorias
        End Get
        Set(ByVal value As String)
            _Categorias = value
        End Set
    End Property

    Public Property lineasItem() As List(Of FicheroCarterasDetalleLineas)
        Get
            Return _lineasItem
        End Get
        Set(ByVal value As List(Of FicheroCarterasDetalleLineas))
            _lineasItem = value
        End Set
    End Property

End Class

''' <summary>
''' One line of a portfolio entry; its eleven properties match codes 61010 to 61100, with
''' CodProveedor under 61031.
''' </summary>
Public Class FicheroCarterasDetalleLineas
    Private _IdCartera As Integer
    Private _NumeroLinea As Integer
    Private _IdProveedor As Integer
    Private _CodProveedor As Integer
    Private _NombreProveedor As String
    Private _Cantidad As Integer
    Private _Retenido As Integer
    Private _CNArticulo As String
    Private _Denominacion As String
    ''' <summary>
    ''' PVP and PVPTotal are stored independently: no code here derives PVPTotal from PVP and
    ''' Cantidad, so whatever fills a line must supply both values.
    ''' </summary>
    Private _PVP As Decimal
    Private _PVPTotal As Decimal

    Public Property IdCartera() As Integer
        Get
            Return _IdCartera
        End Get
        Set(ByVal value As Integer)
            _IdCartera = value
        End Set
    End Property

    Public Property NumeroLinea() As Integer
        Get
            Return _NumeroLinea
        End Get
        Set(ByVal value As Integer)
            _NumeroLinea = value
        End Set
    End Property

    Public Property IdProveedor() As Integer
        Get
            Return _IdProveedor
        End Get
        Set(ByVal value As Integer)
            _IdProveedor = value
        End Set
    End Property

    Public Property CodProveedor() As Integer
        Get
            Return _CodProveedor
        End Get
        Set(ByVal value As Integer)
            _CodProveedor = value
        End Set
    End Property

    Public Property NombreProveedor() As String
        Get
            Return _NombreProveedor
        End Get
        Set(ByVal value As String)
            _NombreProveedor = value
        End Set
    End Property

    Public Property Cantidad() As Integer
        Get
            Return _Cantidad
        End Get
        Set(ByVal value As Integer)
            _Cantidad = value
        End Set
    End Property

    Public Property Retenido() As Integer
        Get
            Return _Retenido
        End Get
        Set(ByVal value As Integer)
            _Retenido = value
        End Set
    End Property

    Public Property CNArticulo() As String
        Get
            Return _CNArticulo
        End Get
        Set(ByVal value As String)
            _CNArticulo = value
        End Set
    End Property

    Public Property Denominacion() As String
        Get
            Return _Denominacion
        End Get
        Set(ByVal value As String)
            _Denominacion = value
        End Set
    End Property

    Public Property PVP() As Decimal
        Get
            Return _PVP
        End Get
        Set(ByVal value As Decimal)
            _PVP = value
        End Set
    End Property

    Public Property PVPTotal() As Decimal
        Get
            Return _PVPTotal
        End Get
        Set(ByVal value As Decimal)
            _PVPTotal = value
        End Set
    End Property

End Class

''' <summary>
''' Adds no members; it gives FicheroCarteras.cabecera a type of its own, while all of its content
''' comes from FicheroCabecera.
''' </summary>
Public Class FicheroCarterasCabecera
    Inherits FicheroCabecera
End Class
