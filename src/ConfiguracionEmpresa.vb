''' <summary>
''' Holds six values, each in a private backing field that is read and written only through its
''' matching property. The accessors pass values straight through, so no check, trimming or default
''' beyond the type's own is applied.
''' </summary>
Public Class ConfiguracionEmpresa

#Region "VARIABLES_PRIVADAS"
    ''' <summary>
    ''' Integer, so it reads as 0 until a value is set.
    ''' </summary>
    Private _IdComunidadAutonoma As Integer
    ''' <summary>
    ''' String, so any text is accepted unchanged; nothing enforces its length or that it holds only
    ''' digits.
    ''' </summary>
    Private _CP As String
    Private _RazonSocial As String
    Private _NIF As String
    ''' <summary>
    ''' Nullable Decimal, where Nothing means unset and differs from 0; callers must check HasValue
    ''' before reading Value.
    ''' </summary>
    Private _NFarmacia As Decimal?
    Private _NumLicencia As String
#End Region

#Region "PROPIEDADES"

    Public Property IdComunidadAutonoma() As Integer
        Get
            Return _IdComunidadAutonoma
        End Get
        Set(ByVal value As Integer)
            _IdComunidadAutonoma = value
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

    Public Property RazonSocial() As String
        Get
            Return _RazonSocial
        End Get
        Set(ByVal value As String)
            _RazonSocial = value
        End Set
    End Property

    Public Property NIF() As String
        Get
            Return _NIF
        End Get
        Set(ByVal value As String)
            _NIF = value
        End Set
    End Property

    Public Property NFarmacia() As Decimal?
        Get
            Return _NFarmacia
        End Get
        Set(ByVal value As Decimal?)
            _NFarmacia = value
        End Set
    End Property

    Public Property NumLicencia() As String
        Get
            Return _NumLicencia
        End Get
        Set(ByVal value As String)
            _NumLicencia = value
        End Set
    End Property

#End Region

End Class
