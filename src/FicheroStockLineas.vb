''' <summary>
''' Holds one article's row of stock data as plain auto-implemented properties, with no logic of its
''' own. Integer? and Decimal? members can carry Nothing for an absent value, while the date-like
''' and flag-like members stay as text exactly as given. Three members are marked so that
''' Newtonsoft.Json leaves them out of serialization.
''' </summary>
Public Class FicheroStockLineas
    Property IdArticulo As Integer
    Property CNArticulo As String
    Property Denominacion As String
    Property Empresa As Integer
    Property Stock As Integer
    ''' <summary>
    ''' Minimo through CodProveedor are nullable, so an unfilled value stays Nothing instead of
    ''' defaulting to 0.
    ''' </summary>
    Property Minimo As Integer?
    Property Lote As Integer?
    Property Ten As Integer?
    Property IdProveedor As Integer?
    Property CodProveedor As Integer?
    Property NombreProveedor As String

    ''' <summary>
    ''' Kept as String, so no date parsing or validation happens in this class and any text is
    ''' accepted.
    ''' </summary>
    Property UltCotejo As String
    Property Caducidad As String

    Property Ubicacion As String
    Property IdFamilia As Integer
    Property CodFamilia As Integer
    Property NombreFamilia As String

    Property IdCategoria As Integer?
    Property CodCategoria As Integer?
    Property NombreCategoria As String

    Property IdSubCategoria As Integer?
    Property CodSubCategoria As Integer?
    Property NombreSubCategoria As String

    Property InclusionSS As String
    Property ExclusionSS As String


    Property Tipo As String
    Property Tags As String
    Property Observaciones As String
    Property PVP As Decimal?
    Property PVP2 As Decimal?
    Property PVPNotific As Decimal?
    Property PValb As Decimal?
    Property PC As Decimal?
    Property PCM As Decimal?
    Property MgAlb As Decimal?
    Property MgPC As Decimal?
    Property Impuesto As Decimal?
    Property RecEquiv As Decimal?
    Property DtoMax As Decimal?
    Property Trabajado As String
    Property EFP As String
    Property Formula As String
    Property Vacuna As String
    Property Fecha_Alta As String
    Property Fecha_Baja As String
    Property UltEntrada As String
    Property UltSalida As String
    Property CodLaboratorio As String
    Property NombreLaboratorio As String
    Property CodGrTer As String
    Property NombreGrTer As String
    ''' <summary>
    ''' UnidadesEnvase is a serialized Integer and is separate from the String UdsEnvase below.
    ''' </summary>
    Property UnidadesEnvase As Integer
    Property CodigoBarrasArticulo As String
    Property GrHomogeneo As String
    Property GrPrecioMen As String
    Property PVPUdMedida As String
    ''' <summary>
    ''' UdsEnvase, UdMedida and PrecioUM carry JsonIgnore: Newtonsoft.Json neither writes them nor
    ''' fills them on deserialization, whereas PVPUdMedida above is serialized.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore()>
    Property UdsEnvase As String
    <Newtonsoft.Json.JsonIgnore()>
    Property UdMedida As String
    <Newtonsoft.Json.JsonIgnore()>
    Property PrecioUM As String
    Property ArtWeb As String


End Class
