''' <summary>
''' Describes a transmissions export: tipoFichero always reports TRANSMISIONES, and dictCampos maps
''' numeric field codes to a property name and .NET type. Data is held as a cabecera plus a list of
''' header-level items, and each item nests its own list of article lines. Codes 900xx name
''' FicheroTransmisionesDetalleCabecera properties and 910xx name FicheroTransmisionesDetalleLineas
''' properties. Both interface members carry JsonIgnore, so JSON output carries only cabecera and
''' Items.
''' </summary>
<Serializable()>
Public Class FicheroTransmisiones
    Implements IFicheroExportacion

    <Newtonsoft.Json.JsonIgnore()>
    Public ReadOnly Property tipoFichero As EnumDataExtractor.TipoFichero Implements IFicheroExportacion.tipoFichero
        Get
            Return EnumDataExtractor.TipoFichero.TRANSMISIONES
        End Get
    End Property


    ''' <summary>
    ''' Cache behind dictCampos; it stays Nothing until that property is first read.
    ''' </summary>
    Private _dictCampos As Dictionary(Of Integer, Tuple(Of String, Type))
    <Newtonsoft.Json.JsonIgnore()>
    Public ReadOnly Property dictCampos As Dictionary(Of Integer, Tuple(Of String, Type)) Implements IFicheroExportacion.dictCampos
        Get
            ' Builds the dictionary on first access only; later reads return the same instance.
            If _dictCampos Is Nothing Then
                _dictCampos = GenerarDictCampos()
            End If
            Return _dictCampos
        End Get
    End Property

    Public Property cabecera As FicheroTransmisionesCabecera
    Public Property Items As List(Of FicheroTransmisionesDetalleCabecera)

    ''' <summary>
    ''' Codes step by 10: 90010–90080 give eight header fields and 91010–91070 give seven line
    ''' fields. IdTransmision appears under both 90010 and 91010 with distinct keys; a repeated key
    ''' here would make the From initializer throw ArgumentException on the first read of
    ''' dictCampos.
    ''' </summary>
    Private Function GenerarDictCampos() As Dictionary(Of Integer, Tuple(Of String, Type))
        Return New Dictionary(Of Integer, Tuple(Of String, Type)) From {
            {90010, New Tuple(Of String, Type)("IdTransmision", GetType(String))},
            {90020, New Tuple(Of String, Type)("FechaTrans", GetType(Date))},
            {90030, New Tuple(Of String, Type)("CodProveedor", GetType(Integer))},
            {90040, New Tuple(Of String, Type)("NombreProveedor", GetType(String))},
            {90050, New Tuple(Of String, Type)("TipoTransmision", GetType(String))},
            {90060, New Tuple(Of String, Type)("Lineas", GetType(Integer))},
            {90070, New Tuple(Of String, Type)("TotalUdsPed", GetType(Integer))},
            {90080, New Tuple(Of String, Type)("TotalUdsServ", GetType(Integer))},
            {91010, New Tuple(Of String, Type)("IdTransmision", GetType(String))},
            {91020, New Tuple(Of String, Type)("CNArticulo", GetType(String))},
            {91030, New Tuple(Of String, Type)("Denominacion", GetType(String))},
            {91040, New Tuple(Of String, Type)("Pedidas", GetType(Integer))},
            {91050, New Tuple(Of String, Type)("Servidas", GetType(Integer))},
            {91060, New Tuple(Of String, Type)("Faltas", GetType(Integer))},
            {91070, New Tuple(Of String, Type)("Incidencia", GetType(String))}
            }
    End Function

End Class

''' <summary>
''' Nothing here derives Lineas, TotalUdsPed or TotalUdsServ from lineasItem; whoever fills the
''' object sets them.
''' </summary>
Public Class FicheroTransmisionesDetalleCabecera

    Public Property IdTransmision As String

    Public Property FechaTrans As DateTime

    Public Property CodProveedor As Integer

    Public Property NombreProveedor As String

    Public Property TipoTransmision As String

    Public Property Lineas As Integer

    Public Property TotalUdsPed As Integer

    Public Property TotalUdsServ As Integer

    ''' <summary>
    ''' Stays Nothing until assigned; it is not created by this class.
    ''' </summary>
    Public Property lineasItem As List(Of FicheroTransmisionesDetalleLineas)

End Class

''' <summary>
''' Adds no members, so it only gives the inherited FicheroCabecera a transmissions-specific type.
''' </summary>
Public Class FicheroTransmisionesCabecera
    Inherits FicheroCabecera
End Class

''' <summary>
''' One article line of a transmission, the 910xx fields.
''' </summary>
Public Class FicheroTransmisionesDetalleLineas
    ''' <summary>
    ''' Repeats the header's IdTransmision on each line, which lets a line be matched to its header.
    ''' </summary>
    Public Property IdTransmision As String
    Public Property CNArticulo As String
    Public Property Denominacion As String
    Public Property Pedidas As Integer
    Public Property Servidas As Integer
    ''' <summary>
    ''' Faltas is stored as given; it is not computed from Pedidas and Servidas.
    ''' </summary>
    Public Property Faltas As Integer
    Public Property Incidencia As String
End Class
