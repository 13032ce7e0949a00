''' <summary>
''' Holds two string values in private fields, each exposed through a property whose getter returns
''' the stored value and whose setter replaces it without any check.
''' </summary>
Public Class ConfiguracionFuncional

#Region "VARIABLES_PRIVADAS"
    Private _MarketplaceUsuario As String
    Private _MarketplaceClave As String
#End Region

#Region "PROPIEDADES"

    Public Property MarketplaceUsuario() As String
        Get
            Return _MarketplaceUsuario
        End Get
        Set(ByVal value As String)
            _MarketplaceUsuario = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the string last set, or Nothing if it was never assigned; the setter applies no
    ''' encoding or transformation.
    ''' </summary>
    Public Property MarketplaceClave() As String
        Get
            Return _MarketplaceClave
        End Get
        Set(ByVal value As String)
            _MarketplaceClave = value
        End Set
    End Property

#End Region

End Class
