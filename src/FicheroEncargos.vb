' Describes an ENCARGOS export made of a header and a list of FicheroEncargosLineas, and supplies
' the field catalog that IFicheroExportacion requires. The catalog maps a numeric field code to a
' field name and a .NET type. It is built on the first read of dictCampos and kept for the life of
' the instance. tipoFichero and dictCampos carry JsonIgnore, so with default settings Json.NET
' writes only cabecera and Items.
Imports Newtonsoft.Json

<Serializable>
Public Class FicheroEncargos
    Implements IFicheroExportacion

    ''' <summary>
    ''' Cache for the catalog; it stays Nothing until dictCampos is first read, then holds the one
    ''' dictionary that every later read returns.
    ''' </summary>
    Private _dictCampos As Dictionary(Of Integer, Tuple(Of String, Type))

    <JsonIgnore>
    Public ReadOnly Property tipoFichero As EnumDataExtractor.TipoFichero Implements IFicheroExportacion.tipoFichero
        Get
            Return EnumDataExtractor.TipoFichero.ENCARGOS
        End Get
    End Property

    <JsonIgnore>
    Public ReadOnly Property dictCampos As Dictionary(Of Integer, Tuple(Of String, Type)) Implements IFicheroExportacion.dictCampos
        Get
            ' The same instance is returned each time, so a caller that adds or removes entries
            ' changes the catalog for every later reader of this object.
            If _dictCampos Is Nothing Then
                _dictCampos = GenerarDictCampos()
            End If
            Return _dictCampos
        End Get
    End Property

    Public Property cabecera As FicheroEncargosCabecera
    Public Property Items As List(Of FicheroEncargosLineas)

    Private Function GenerarDictCampos() As Dictionary(Of Integer, Tuple(Of String, Type))
        Dim dict As New Dictionary(Of Integer, Tuple(Of String, Type))

        ' Codes run from 70010 to 70240 in steps of 10, one for each FicheroEncargosLineas
        ' property, with the same name and in the same order; Dictionary.Add throws
        ' ArgumentException if a code is repeated.
        dict.Add(70010, Tuple.Create(Of String, Type)("IdEncargo", GetType(Integer)))
        dict.Add(70020, Tuple.Create(Of String, Type)("NumeroEncargo", GetType(Integer)))
        ' Date fields are typed DateTime here, although FicheroEncargosLineas stores them as
        ' String.
        dict.Add(70030, Tuple.Create(Of String, Type)("Fecha", GetType(DateTime)))
        dict.Add(70040, Tuple.Create(Of String, Type)("CNArticulo", GetType(String)))
        dict.Add(70050, Tuple.Create(Of String, Type)("Denominacion", GetType(String)))
        dict.Add(70060, Tuple.Create(Of String, Type)("Unidades", GetType(Integer)))
        ' Integer? marks the vendor and client fields that may have no value, and the matching
        ' properties are nullable too.
        dict.Add(70070, Tuple.Create(Of String, Type)("IdVendedor", GetType(Integer?)))
        dict.Add(70080, Tuple.Create(Of String, Type)("CodVendedor", GetType(Integer?)))
        dict.Add(70090, Tuple.Create(Of String, Type)("NombreVendedor", GetType(String)))
        dict.Add(70100, Tuple.Create(Of String, Type)("IdCliente", GetType(Integer?)))
        dict.Add(70110, Tuple.Create(Of String, Type)("Motivo", GetType(String)))
        dict.Add(70120, Tuple.Create(Of String, Type)("IdProveedor", GetType(Integer)))
        dict.Add(70130, Tuple.Create(Of String, Type)("CodProveedor", GetType(Integer)))
        dict.Add(70140, Tuple.Create(Of String, Type)("NombreProveedor", GetType(String)))
        dict.Add(70150, Tuple.Create(Of String, Type)("Estado", GetType(String)))
        dict.Add(70160, Tuple.Create(Of String, Type)("FEntrega", GetType(DateTime)))
        dict.Add(70170, Tuple.Create(Of String, Type)("DiasCaducidad", GetType(Integer)))
        dict.Add(70180, Tuple.Create(Of String, Type)("AlertaDev", GetType(String)))
        dict.Add(70190, Tuple.Create(Of String, Type)("FPedido", GetType(DateTime)))
        dict.Add(70200, Tuple.Create(Of String, Type)("FRecepcion", GetType(DateTime)))
        dict.Add(70210, Tuple.Create(Of String, Type)("FVenta", GetType(DateTime)))
        dict.Add(70220, Tuple.Create(Of String, Type)("FCaducidad", GetType(DateTime)))
        dict.Add(70230, Tuple.Create(Of String, Type)("FDevolucion", GetType(DateTime)))
        dict.Add(70240, Tuple.Create(Of String, Type)("Observaciones", GetType(String)))

        Return dict
    End Function

End Class

''' <summary>
''' Adds nothing to FicheroCabecera; it gives cabecera a type of its own for this export.
''' </summary>
Public Class FicheroEncargosCabecera
    Inherits FicheroCabecera
End Class
