''' <summary>
''' Holds one flat record that mixes order-level values (number, date, time, supplier, user, line
''' count, unit total and order price totals) with the values of a single order line (line number,
''' article code, description, ordered and bonus units, prices, tax). It has no logic: every
''' property reads or writes its private field directly, with no validation, conversion or
''' recalculation. Any consistency between the order-level and line-level values rests with whoever
''' fills the record.
''' </summary>
Public Class PedidosJoinLineasSQL

    Private _NumeroPedido As Integer
    Private _IdPedido As Integer
    ''' <summary>
    ''' Date and time are kept as two separate strings, not as Date, so nothing here parses or
    ''' checks them; the text format is whatever the caller sets.
    ''' </summary>
    Private _FechaPedido As String
    Private _HoraPedido As String
    ''' <summary>
    ''' Supplier identifiers are plain Integer, so an unset value reads as 0 and cannot be told
    ''' apart from a real 0.
    ''' </summary>
    Private _IdProveedor As Integer
    Private _CodProveedor As Integer
    Private _NombreProveedor As String
    ''' <summary>
    ''' User identifiers are nullable: Nothing means no user value, distinct from 0, unlike the
    ''' supplier fields above.
    ''' </summary>
    Private _IdUsuario As Integer?
    Private _CodUsuario As Integer?
    Private _NombreUsuario As String
    Private _Lineas As Integer
    Private _Unidades As Integer ' Unidades pedidas
    ''' <summary>
    ''' Order-level price totals are nullable, while the line-level prices below are plain Decimal
    ''' and read 0 when unset.
    ''' </summary>
    Private _PvpPedido As Decimal?
    Private _PVAlbPedido As Decimal?
    Private _PCPedido As Decimal?
    Private _LP As String
    ''' <summary>
    ''' From here on the fields describe one order line rather than the whole order.
    ''' </summary>
    Private _NumeroLinea As Integer
    Private _CNArticulo As String
    Private _Denominacion As String
    Private _Pedidas As Integer
    Private _Bonificadas As Integer
    Private _PVP As Decimal
    Private _PVAlb As Decimal
    Private _PC As Decimal
    ''' <summary>
    ''' PCTotal is stored as given and is not computed from PC and Pedidas: with PC 2.50 and Pedidas
    ''' 4 it stays whatever was set, not 10.00.
    ''' </summary>
    Private _PCTotal As Decimal
    Private _Impuesto As Decimal

    Public Property NumeroPedido() As Integer
        Get
            Return Me._NumeroPedido
        End Get
        Set(ByVal value As Integer)
            Me._NumeroPedido = value
        End Set
    End Property

    Public Property IdPedido() As Integer
        Get
            Return Me._IdPedido
        End Get
        Set(ByVal value As Integer)
            Me._IdPedido = value
        End Set
    End Property

    Public Property FechaPedido() As String
        Get
            Return Me._FechaPedido
        End Get
        Set(ByVal value As String)
            Me._FechaPedido = value
        End Set
    End Property

    Public Property HoraPedido() As String
        Get
            Return Me._HoraPedido
        End Get
        Set(ByVal value As String)
            Me._HoraPedido = value
        End Set
    End Property

    Public Property IdProveedor() As Integer
        Get
            Return Me._IdProveedor
        End Get
        Set(ByVal value As Integer)
            Me._IdProveedor = value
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

    ''' <summary>
    ''' Returns Nothing when no user was set; reading .Value on that result throws
    ''' InvalidOperationException, so check HasValue first.
    ''' </summary>
    Public Property IdUsuario() As Integer?
        Get
            Return Me._IdUsuario
        End Get
        Set(ByVal value As Integer?)
            Me._IdUsuario = value
        End Set
    End Property

    Public Property CodUsuario() As Integer?
        Get
            Return Me._CodUsuario
        End Get
        Set(ByVal value As Integer?)
            Me._CodUsuario = value
        End Set
    End Property

    Public Property NombreUsuario() As String
        Get
            Return Me._NombreUsuario
        End Get
        Set(ByVal value As String)
            Me._NombreUsuario = value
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

    ''' <summary>
    ''' Order-level unit total; it is not kept in sync with the line-level Pedidas.
    ''' </summary>
    Public Property Unidades() As Integer
        Get
            Return Me._Unidades
        End Get
        Set(ByVal value As Integer)
            Me._Unidades = value
        End Set
    End Property

    ''' <summary>
    ''' VB lifts arithmetic over nullable values, so any sum that includes a Nothing PvpPedido
    ''' yields Nothing rather than a number.
    ''' </summary>
    Public Property PvpPedido() As Decimal?
        Get
            Return Me._PvpPedido
        End Get
        Set(ByVal value As Decimal?)
            Me._PvpPedido = value
        End Set
    End Property

    Public Property PVAlbPedido() As Decimal?
        Get
            Return Me._PVAlbPedido
        End Get
        Set(ByVal value As Decimal?)
            Me._PVAlbPedido = value
        End Set
    End Property

    Public Property PCPedido() As Decimal?
        Get
            Return Me._PCPedido
        End Get
        Set(ByVal value As Decimal?)
            Me._PCPedido = value
        End Set
    End Property

    Public Property LP() As String
        Get
            Return Me._LP
        End Get
        Set(ByVal value As String)
            Me._LP = value
        End Set
    End Property

    Public Property NumeroLinea() As Integer
        Get
            Return Me._NumeroLinea
        End Get
        Set(ByVal value As Integer)
            Me._NumeroLinea = value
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

    ''' <summary>
    ''' Bonus units are kept apart from Pedidas and no combined quantity is derived, so any total of
    ''' ordered plus bonus units must be computed by the caller.
    ''' </summary>
    Public Property Bonificadas() As Integer
        Get
            Return Me._Bonificadas
        End Get
        Set(ByVal value As Integer)
            Me._Bonificadas = value
        End Set
    End Property

    Public Property PVP() As Decimal
        Get
            Return Me._PVP
        End Get
        Set(ByVal value As Decimal)
            Me._PVP = value
        End Set
    End Property

    Public Property PVAlb() As Decimal
        Get
            Return Me._PVAlb
        End Get
        Set(ByVal value As Decimal)
            Me._PVAlb = value
        End Set
    End Property

    Public Property PC() As Decimal
        Get
            Return Me._PC
        End Get
        Set(ByVal value As Decimal)
            Me._PC = value
        End Set
    End Property

    Public Property PCTotal() As Decimal
        Get
            Return Me._PCTotal
        End Get
        Set(ByVal value As Decimal)
            Me._PCTotal = value
        End Set
    End Property

    Public Property Impuesto() As Decimal
        Get
            Return Me._Impuesto
        End Get
        Set(ByVal value As Decimal)
            Me._Impuesto = value
        End Set
    End Property
End Class
