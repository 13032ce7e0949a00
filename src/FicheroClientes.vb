' Holds a customer export as a header plus a flat list of customer records, and exposes a fixed
' table that maps integer field codes 80010 to 80280 to a property name and a CLR type. Unlike the
' portfolio export there is only one level, and every code names a property of
' FicheroClientesLineas directly. The table is built on the first read of dictCampos and reused
' for the life of the instance. Newtonsoft.Json skips the type marker and the code table, so JSON
' output carries cabecera and Items only.
Imports Newtonsoft.Json
<Serializable> _
Public Class FicheroClientes
    Implements IFicheroExportacion

    ''' <summary>
    ''' Always CLIENTES for this class regardless of content; excluded from JSON, so it is never
    ''' written out or read back.
    ''' </summary>
    <JsonIgnore()> Public ReadOnly Property tipoFichero() As EnumDataExtractor.TipoFichero Implements IFicheroExportacion.tipoFichero
        Get
            Return EnumDataExtractor.TipoFichero.CLIENTES
        End Get
    End Property

    ''' <summary>
    ''' Cache for the code table; Nothing until dictCampos is first read.
    ''' </summary>
    Private _dictCampos As Dictionary(Of Integer, Tuple(Of String, Type))
    ''' <summary>
    ''' The first read builds the table through GenerarDictCampos, and every later read returns that
    ''' same object, so a caller's changes to it persist for this instance.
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
    ''' Header part; Nothing until assigned.
    ''' </summary>
    Private _cabecera As FicheroClientesCabecera
    Public Property cabecera() As FicheroClientesCabecera
        Get
            Return _cabecera
        End Get
        Set(ByVal value As FicheroClientesCabecera)
            _cabecera = value
        End Set
    End Property

    ''' <summary>
    ''' Customer records; Nothing until assigned, so a reader must tell a missing list apart from an
    ''' empty one.
    ''' </summary>
    Private _Items As List(Of FicheroClientesLineas)
    Public Property Items() As List(Of FicheroClientesLineas)
        Get
            Return _Items
        End Get
        Set(ByVal value As List(Of FicheroClientesLineas))
            _Items = value
        End Set
    End Property

    ''' <summary>
    ''' Lists 28 entries, one per property of FicheroClientesLineas, in the same order the fields
    ''' are declared, with codes stepping by 10 from 80010 to 80280. For example, 80150 gives
    ''' ("idPerfil", Nullable(Of Integer)), with the lowercase i kept exactly as the property spells
    ''' it. The From initializer adds each pair in turn, so a repeated code would throw
    ''' ArgumentException the first time dictCampos is read.
    ''' </summary>
    Private Function GenerarDictCampos() As Dictionary(Of Integer, Tuple(Of String, Type))
        Return New Dictionary(Of Integer, Tuple(Of String, Type)) From
                    {
                        {80010, New Tuple(Of String, Type)("IdCliente", GetType(Integer))},
                        {80020, New Tuple(Of String, Type)("CodCliente", GetType(Integer))},
                        {80030, New Tuple(Of String, Type)("Nombre", GetType(String))},
                        {80040, New Tuple(Of String, Type)("Genero", GetType(String))},
                        {80050, New Tuple(Of String, Type)("FNacimiento", GetType(Date))},
                        {80060, New Tuple(Of String, Type)("CP", GetType(String))},
                        {80070, New Tuple(Of String, Type)("FAlta", GetType(Date))},
                        {80080, New Tuple(Of String, Type)("FBaja", GetType(Date))},
                        {80090, New Tuple(Of String, Type)("Telefono", GetType(String))},
                        {80100, New Tuple(Of String, Type)("Movil", GetType(String))},
                        {80110, New Tuple(Of String, Type)("Email", GetType(String))},
                        {80120, New Tuple(Of String, Type)("Direccion", GetType(String))},
                        {80130, New Tuple(Of String, Type)("Localidad", GetType(String))},
                        {80140, New Tuple(Of String, Type)("Provincia", GetType(String))},
                        {80150, New Tuple(Of String, Type)("idPerfil", GetType(System.Nullable(Of Integer)))},
                        {80160, New Tuple(Of String, Type)("Perfil", GetType(String))},
                        {80170, New Tuple(Of String, Type)("Marketing", GetType(String))},
                        {80180, New Tuple(Of String, Type)("CIP", GetType(String))},
                        {80190, New Tuple(Of String, Type)("DNI", GetType(String))},
                        {80200, New Tuple(Of String, Type)("PermiteDescuentos", GetType(String))},
                        {80210, New Tuple(Of String, Type)("DtoPorDefecto", GetType(System.Nullable(Of Decimal)))},
                        {80220, New Tuple(Of String, Type)("UltVenta", GetType(Date))},
                        {80230, New Tuple(Of String, Type)("Creditos", GetType(System.Nullable(Of Decimal)))},
                        {80240, New Tuple(Of String, Type)("Depositos", GetType(System.Nullable(Of Decimal)))},
                        {80250, New Tuple(Of String, Type)("LOPD", GetType(String))},
                        {80260, New Tuple(Of String, Type)("Clave", GetType(String))},
                        {80270, New Tuple(Of String, Type)("PuntosFidelidad", GetType(Decimal))},
                        {80280, New Tuple(Of String, Type)("EstadoCivil", GetType(String))}
                    }
    End Function
End Class

''' <summary>
''' One customer record held as plain storage: every setter keeps the value exactly as given, with
''' no validation, trimming or conversion. Adding a property here does not make it reachable by
''' code; GenerarDictCampos must list it as well.
''' </summary>
Public Class FicheroClientesLineas
    Private _IdCliente As Integer
    Private _CodCliente As Integer
    Private _Nombre As String
    Private _Genero As String
    ''' <summary>
    ''' FNacimiento, FAlta, FBaja and UltVenta are held as String, so their text is kept exactly as
    ''' assigned, with no parsing or format check in this class.
    ''' </summary>
    Private _FNacimiento As String
    Private _CP As String
    Private _FAlta As String
    Private _FBaja As String
    Private _Telefono As String
    Private _Movil As String
    Private _Email As String
    Private _Direccion As String
    Private _Localidad As String
    Private _Provincia As String
    ''' <summary>
    ''' Nullable so that a record without a profile keeps Nothing instead of reading as 0; the table
    ''' lists the same Nullable type under 80150.
    ''' </summary>
    Private _idPerfil As System.Nullable(Of Integer)
    Private _Perfil As String
    Private _Marketing As String
    Private _CIP As String
    Private _DNI As String
    Private _PermiteDescuentos As String
    ''' <summary>
    ''' DtoPorDefecto, Creditos and Depositos are Nullable for the same reason, so an absent amount
    ''' stays Nothing and is not confused with an amount of 0.
    ''' </summary>
    Private _DtoPorDefecto As System.Nullable(Of Decimal)
    Private _UltVenta As String
    Private _Creditos As System.Nullable(Of Decimal)
    Private _Depositos As System.Nullable(Of Decimal)
    Private _LOPD As String
    Private _Clave As String
    ''' <summary>
    ''' Plain Decimal, unlike the amounts above: an unset value reads as 0, so a record with no
    ''' points set and one with zero points look the same.
    ''' </summary>
    Private _PuntosFidelidad As Decimal
    Private _EstadoCivil As String

    Public Property IdCliente() As Integer
        Get
            Return _IdCliente
        End Get
        Set(ByVal value As Integer)
            _IdCliente = value
        End Set
    End Property

    Public Property CodCliente() As Integer
        Get
            Return _CodCliente
        End Get
        Set(ByVal value As Integer)
            _CodCliente = value
        End Set
    End Property

    Public Property Nombre() As String
        Get
            Return _Nombre
        End Get
        Set(ByVal value As String)
            _Nombre = value
        End Set
    End Property

    Public Property Genero() As String
        Get
            Return _Genero
        End Get
        Set(ByVal value As String)
            _Genero = value
        End Set
    End Property

    Public Property FNacimiento() As String
        Get
            Return _FNacimiento
        End Get
        Set(ByVal value As String)
            _FNacimiento = value
        End Set
    End Property

    Public Property CP() As String
        Get
            Return _CP
        End Get
        Set(ByVal value As String)
            _CP = value
        End Set
    End Property

    Public Property FAlta() As String
        Get
            Return _FAlta
        End Get
        Set(ByVal value As String)
            _FAlta = value
        End Set
    End Property

    Public Property FBaja() As String
        Get
            Return _FBaja
        End Get
        Set(ByVal value As String)
            _FBaja = value
        End Set
    End Property

    Public Property Telefono() As String
        Get
            Return _Telefono
        End Get
        Set(ByVal value As String)
            _Telefono = value
        End Set
    End Property

    Public Property Movil() As String
        Get
            Return _Movil
        End Get
        Set(ByVal value As String)
            _Movil = value
        End Set
    End Property

    Public Property Email() As String
        Get
            Return _Email
        End Get
        Set(ByVal value As String)
            _Email = value
        End Set
    End Property

    Public Property Direccion() As String
        Get
            Return _Direccion
        End Get
        Set(ByVal value As String)
            _Direccion = value
        End Set
    End Property

    Public Property Localidad() As String
        Get
            Return _Localidad
        End Get
        Set(ByVal value As String)
            _Localidad = value
        End Set
    End Property

    Public Property Provincia() As String
        Get
            Return _Provincia
        End Get
        Set(ByVal value As String)
            _Provincia = value
        End Set
    End Property

    ''' <summary>
    ''' Returns Nothing when no profile was assigned, so callers must check HasValue before using
    ''' .Value.
    ''' </summary>
    Public Property idPerfil() As System.Nullable(Of Integer)
        Get
            Return _idPerfil
        End Get
        Set(ByVal value As System.Nullable(Of Integer))
            _idPerfil = value
        End Set
    End Property

    Public Property Perfil() As String
        Get
            Return _Perfil
        End Get
        Set(ByVal value As String)
            _Perfil = value
        End Set
    End Property

    Public Property Marketing() As String
        Get
            Return _Marketing
        End Get
        Set(ByVal value As String)
            _Marketing = value
        End Set
    End Property

    Public Property CIP() As String
        Get
            Return _CIP
        End Get
        Set(ByVal value As String)
            _CIP = value
        End Set
    End Property

    Public Property DNI() As String
        Get
            Return _DNI
        End Get
        Set(ByVal value As String)
            _DNI = value
        End Set
    End Property

    Public Property PermiteDescuentos() As String
        Get
            Return _PermiteDescuentos
        End Get
        Set(ByVal value As String)
            _PermiteDescuentos = value
        End Set
    End Property

    ''' <summary>
    ''' Nothing when no default discount was assigned; reading .Value without checking HasValue
    ''' throws InvalidOperationException.
    ''' </summary>
    Public Property DtoPorDefecto() As System.Nullable(Of Decimal)
        Get
            Return _DtoPorDefecto
        End Get
        Set(ByVal value As System.Nullable(Of Decimal))
            _DtoPorDefecto = value
        End Set
    End Property

    Public Property UltVenta() As String
        Get
            Return _UltVenta
        End Get
        Set(ByVal value As String)
            _UltVenta = value
        End Set
    End Property

    Public Property Creditos() As System.Nullable(Of Decimal)
        Get
            Return _Creditos
        End Get
        Set(ByVal value As System.Nullable(Of Decimal))
            _Creditos = value
        End Set
    End Property

    Public Property Depositos() As System.Nullable(Of Decimal)
        Get
            Return _Depositos
        End Get
        Set(ByVal value As System.Nullable(Of Decimal))
            _Depositos = value
        End Set
    End Property

    Public Property LOPD() As String
        Get
            Return _LOPD
        End Get
        Set(ByVal value As String)
            _LOPD = value
        End Set
    End Property

    Public Property Clave() As String
        Get
            Return _Clave
        End Get
        Set(ByVal value As String)
            _Clave = value
        End Set
    End Property

    ''' <summary>
    ''' Always has a value; a new record starts at 0 until it is set.
    ''' </summary>
    Public Property PuntosFidelidad() As Decimal
        Get
            Return _PuntosFidelidad
        End Get
        Set(ByVal value As Decimal)
            _PuntosFidelidad = value
        End Set
    End Property

    ''' <summary>
    ''' Last field, matched by code 80280 in GenerarDictCampos.
    ''' </summary>
    Public Property EstadoCivil() As String
        Get
            Return _EstadoCivil
        End Get
        Set(ByVal value As String)
            _EstadoCivil = value
        End Set
    End Property
End Class

''' <summary>
''' Adds no members; it gives FicheroClientes.cabecera a type of its own, while all of its content
''' comes from FicheroCabecera.
''' </summary>
Public Class FicheroClientesCabecera
    Inherits FicheroCabecera
End Class
