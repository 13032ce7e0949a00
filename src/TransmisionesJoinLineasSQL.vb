''' <summary>
''' Holds one flat record joining a transmission's header values (identifier, date, supplier, type,
''' line count, ordered and served unit totals) with one line's values (article code, description,
''' ordered, served and missing units, incidence text). Every property simply reads or writes its
''' private field; nothing is validated, converted or derived here.
''' </summary>
Public Class TransmisionesJoinLineasSQL

    ''' <summary>
    ''' The transmission identifier is a String, not an Integer, so leading zeros or non-numeric
    ''' codes are kept as given.
    ''' </summary>
    Private _IdTransmision As String
    ''' <summary>
    ''' Unlike the order record's string date, the transmission date is a Date; if never set it
    ''' holds Date.MinValue, the default for Date.
    ''' </summary>
    Private _FechaTrans As Date
    ''' <summary>
    ''' The supplier appears three ways, as a free string, an Integer code and a name, and nothing
    ''' ties them together.
    ''' </summary>
    Private _Proveedor As String
    Private _CodProveedor As Integer
    Private _NombreProveedor As String
    Private _TipoTransmision As String
    Private _Lineas As Integer
    ''' <summary>
    ''' Header unit totals are stored independently and are not summed from the line Pedidas and
    ''' Servidas values.
    ''' </summary>
    Private _TotalUdsPed As Integer
    Private _TotalUdsServ As Integer
    Private _CNArticulo As String
    Private _Denominacion As String
    Private _Pedidas As Integer
    Private _Servidas As Integer
    ''' <summary>
    ''' Faltas is stored as given, not derived: with Pedidas 10 and Servidas 7 it does not become 3
    ''' unless the caller sets it.
    ''' </summary>
    Private _Faltas As Integer
    ''' <summary>
    ''' Incidence text is a plain string, so Nothing, empty or any text is accepted without checks.
    ''' </summary>
    Private _Incidencia As String

    Public Property IdTransmision() As String
        Get
            Return Me._IdTransmision
        End Get
        Set(ByVal value As String)
            Me._IdTransmision = value
        End Set
    End Property

    Public Property FechaTrans() As Date
        Get
            Return Me._FechaTrans
        End Get
        Set(ByVal value As Date)
            Me._FechaTrans = value
        End Set
    End Property

    Public Property Proveedor() As String
        Get
            Return Me._Proveedor
        End Get
        Set(ByVal value As String)
            Me._Proveedor = value
        End Set
    End Property

    Public Property CodProveedor() As Integer
        Get
            Return Me._CodProveedor
        End Get
        Set(ByVal value As Integer)
            Me._CodProveedor = value
        End Set
    End Property

    Public Property NombreProveedor() As String
        Get
            Return Me._NombreProveedor
        End Get
        Set(ByVal value As String)
            Me._NombreProveedor = value
        End Set
    End Property

    Public Property TipoTransmision() As String
        Get
            Return Me._TipoTransmision
        End Get
        Set(ByVal value As String)
            Me._TipoTransmision = value
        End Set
    End Property


    Public Property Lineas() As Integer
        Get
            Return Me._Lineas
        End Get
        Set(ByVal value As Integer)
            Me._Lineas = value
        End Set
    End Property

    Public Property TotalUdsPed() As Integer
        Get
            Return Me._TotalUdsPed
        End Get
        Set(ByVal value As Integer)
            Me._TotalUdsPed = value
        End Set
    End Property

    Public Property TotalUdsServ() As Integer
        Get
            Return Me._TotalUdsServ
        End Get
        Set(ByVal value As Integer)
            Me._TotalUdsServ = value
        End Set
    End Property

    Public Property CNArticulo() As String
        Get
            Return Me._CNArticulo
        End Get
        Set(ByVal value As String)
            Me._CNArticulo = value
        End Set
    End Property

    Public Property Denominacion() As String
        Get
            Return Me._Denominacion
        End Get
        Set(ByVal value As String)
            Me._Denominacion = value
        End Set
    End Property

    Public Property Pedidas() As Integer
        Get
            Return Me._Pedidas
        End Get
        Set(ByVal value As Integer)
            Me._Pedidas = value
        End Set
    End Property

    Public Property Servidas() As Integer
        Get
            Return Me._Servidas
        End Get
        Set(ByVal value As Integer)
            Me._Servidas = value
        End Set
    End Property

    Public Property Faltas() As Integer
        Get
            Return Me._Faltas
        End Get
        Set(ByVal value As Integer)
            Me._Faltas = value
        End Set
    End Property

    Public Property Incidencia() As String
        Get
            Return Me._Incidencia
        End Get
        Set(ByVal value As String)
            Me._Incidencia = value
        End Set
    End Property
End Class
