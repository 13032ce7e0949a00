''' <summary>
''' String-only carrier for contract, pack, activation, renewal and API settings; dates are kept
''' unparsed.
''' </summary>
Public Class DatosMarketplace

    Public Property idContrato As String
    Public Property idPack As String
    Public Property NombrePack As String
    Public Property FechaActivacion As String
    Public Property ProximaRenovacion As String
    Public Property ConfigApi As String
    Public Property ClaveApi As String
    Public Property ParametroApi As String

End Class
