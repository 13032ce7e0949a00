' Holds a stock export as a header (cabecera) and a list of line items (Items), and through
' IFicheroExportacion exposes a fixed file type and a map from integer field codes to a column
' name and CLR type. The map is built on the first read of dictCampos and then cached in
' _dictCampos for the life of the instance. The JsonIgnore attributes keep both interface
' properties out of Json.NET output. FicheroStockCabecera is a FicheroCabecera with no added
' members.
Imports Newtonsoft.Json

<Serializable()> Public Class FicheroStock : Implements IFicheroExportacion

    ''' <summary>
    ''' Cache for dictCampos; it stays Nothing until the property is first read.
    ''' </summary>
    Private _dictCampos As Dictionary(Of Integer, Tuple(Of String, Type))

    ''' <summary>
    ''' Returns the same constant for every instance, whatever cabecera and Items contain.
    ''' </summary>
    <JsonIgnore()> Public ReadOnly Property tipoFichero() As EnumDataExtractor.TipoFichero Implements IFicheroExportacion.tipoFichero
        Get
            Return EnumDataExtractor.TipoFichero.ARTICULOS
        End Get
    End Property

    <JsonIgnore()> Public ReadOnly Property dictCampos() As Dictionary(Of Integer, Tuple(Of String, Type)) Implements IFicheroExportacion.dictCampos
        Get
            ' The map is built lazily, so GenerarDictCampos runs once per instance; later reads
            ' return the same dictionary object, and changes made to it by a caller persist.
            If _dictCampos Is Nothing Then _dictCampos = GenerarDictCampos()
            Return _dictCampos
        End Get
    End Property

    ''' <summary>
    ''' Builds a new map of 57 entries, one per column, with keys ascending from 30009 to 30490.
    ''' Dictionary.Add throws ArgumentException on a repeated key, so a new column needs an unused
    ''' code. Columns with similar names can carry different types, such as IdFamilia as Integer and
    ''' IdCategoria as Nullable(Of Integer); readers of the map get that type exactly as listed.
    ''' </summary>
    Private Function GenerarDictCampos() As Dictionary(Of Integer, Tuple(Of String, Type))
        Dim dict As New Dictionary(Of Integer, Tuple(Of String, Type))
        ' Example: dictCampos(30020) yields ("Denominacion", GetType(String)), while the indexer
        ' throws KeyNotFoundException for a code that is not listed, such as 30015.
        dict.Add(30009, New Tuple(Of String, Type)("IdArticulo", GetType(Integer)))
        dict.Add(30010, New Tuple(Of String, Type)("CNArticulo", GetType(Integer)))
        dict.Add(30020, New Tuple(Of String, Type)("Denominacion", GetType(String)))
        dict.Add(30030, New Tuple(Of String, Type)("Empresa", GetType(Integer)))
        dict.Add(30040, New Tuple(Of String, Type)("Stock", GetType(Integer)))
        dict.Add(30050, New Tuple(Of String, Type)("Minimo", GetType(Nullable(Of Integer))))
        dict.Add(30060, New Tuple(Of String, Type)("Lote", GetType(Nullable(Of Integer))))
        dict.Add(30070, New Tuple(Of String, Type)("Ten", GetType(Nullable(Of Integer))))
        dict.Add(30080, New Tuple(Of String, Type)("IdProveedor", GetType(Nullable(Of Integer))))
        dict.Add(30090, New Tuple(Of String, Type)("CodProveedor", GetType(Nullable(Of Integer))))
        dict.Add(30100, New Tuple(Of String, Type)("NombreProveedor", GetType(String)))
        dict.Add(30110, New Tuple(Of String, Type)("UltCotejo", GetType(DateTime)))
        dict.Add(30120, New Tuple(Of String, Type)("Caducidad", GetType(DateTime)))
        dict.Add(30130, New Tuple(Of String, Type)("Ubicacion", GetType(String)))
        dict.Add(30140, New Tuple(Of String, Type)("IdFamilia", GetType(Integer)))
        dict.Add(30150, New Tuple(Of String, Type)("CodFamilia", GetType(Integer)))
        dict.Add(30160, New Tuple(Of String, Type)("NombreFamilia", GetType(String)))
        dict.Add(30170, New Tuple(Of String, Type)("IdCategoria", GetType(Nullable(Of Integer))))
        dict.Add(30180, New Tuple(Of String, Type)("CodCategoria", GetType(Nullable(Of Integer))))
        dict.Add(30190, New Tuple(Of String, Type)("NombreCategoria", GetType(String)))
        dict.Add(30200, New Tuple(Of String, Type)("IdSubCategoria", GetType(Nullable(Of Integer))))
        dict.Add(30210, New Tuple(Of String, Type)("CodSubCategoria", GetType(Nullable(Of Integer))))
        dict.Add(30220, New Tuple(Of String, Type)("NombreSubCategoria", GetType(String)))
        dict.Add(30225, New Tuple(Of String, Type)("InclusionSS", GetType(String)))
        dict.Add(30226, New Tuple(Of String, Type)("ExclusionSS", GetType(String)))
        dict.Add(30230, New Tuple(Of String, Type)("Tipo", GetType(String)))
        dict.Add(30240, New Tuple(Of String, Type)("Tags", GetType(String)))
        dict.Add(30241, New Tuple(Of String, Type)("Observaciones", GetType(String)))
        dict.Add(30250, New Tuple(Of String, Type)("PVP", GetType(Nullable(Of Decimal))))
        dict.Add(30260, New Tuple(Of String, Type)("PVPNotific", GetType(Nullable(Of Decimal))))
        dict.Add(30261, New Tuple(Of String, Type)("PVP2", GetType(Nullable(Of Decimal))))
        dict.Add(30270, New Tuple(Of String, Type)("PValb", GetType(Nullable(Of Decimal))))
        dict.Add(30280, New Tuple(Of String, Type)("PC", GetType(Nullable(Of Decimal))))
        dict.Add(30290, New Tuple(Of String, Type)("PCM", GetType(Nullable(Of Decimal))))
        dict.Add(30300, New Tuple(Of String, Type)("MgAlb", GetType(Nullable(Of Decimal))))
        dict.Add(30310, New Tuple(Of String, Type)("MgPC", GetType(Nullable(Of Decimal))))
        dict.Add(30320, New Tuple(Of String, Type)("Impuesto", GetType(Nullable(Of Decimal))))
        dict.Add(30321, New Tuple(Of String, Type)("RecEquiv", GetType(Nullable(Of Decimal))))
        dict.Add(30330, New Tuple(Of String, Type)("DtoMax", GetType(Nullable(Of Decimal))))
        dict.Add(30331, New Tuple(Of String, Type)("PVPUdMedida", GetType(String)))
        dict.Add(30340, New Tuple(Of String, Type)("Trabajado", GetType(String)))
        dict.Add(30350, New Tuple(Of String, Type)("EFP", GetType(String)))
        dict.Add(30360, New Tuple(Of String, Type)("Formula", GetType(String)))
        dict.Add(30370, New Tuple(Of String, Type)("Vacuna", GetType(String)))
        dict.Add(30380, New Tuple(Of String, Type)("Fecha_Alta", GetType(DateTime)))
        dict.Add(30390, New Tuple(Of String, Type)("Fecha_Baja", GetType(DateTime)))
        dict.Add(30400, New Tuple(Of String, Type)("UltEntrada", GetType(DateTime)))
        dict.Add(30410, New Tuple(Of String, Type)("UltSalida", GetType(DateTime)))
        dict.Add(30420, New Tuple(Of String, Type)("CodLaboratorio", GetType(String)))
        dict.Add(30430, New Tuple(Of String, Type)("NombreLaboratorio", GetType(String)))
        dict.Add(30440, New Tuple(Of String, Type)("CodGrTer", GetType(String)))
        dict.Add(30450, New Tuple(Of String, Type)("NombreGrTer", GetType(String)))
        dict.Add(30451, New Tuple(Of String, Type)("UnidadesEnvase", GetType(Integer)))
        dict.Add(30460, New Tuple(Of String, Type)("CodigoBarrasArticulo", GetType(String)))
        dict.Add(30470, New Tuple(Of String, Type)("GrHomogeneo", GetType(Integer)))
        dict.Add(30480, New Tuple(Of String, Type)("GrPrecioMen", GetType(Integer)))
        dict.Add(30490, New Tuple(Of String, Type)("ArtWeb", GetType(String)))

        ' A new dictionary is returned on each call, so instances never share the map.
        Return dict

    End Function

    ''' <summary>
    ''' Header for the export; its members come from FicheroCabecera.
    ''' </summary>
    Public Property cabecera As FicheroStockCabecera
    ''' <summary>
    ''' Not initialized here, so it is Nothing until a caller assigns a list.
    ''' </summary>
    Public Property Items As List(Of FicheroStockLineas)

End Class

''' <summary>
''' Adds no members; it exists as a distinct header type for stock exports.
''' </summary>
Public Class FicheroStockCabecera
    Inherits FicheroCabecera
End Class
