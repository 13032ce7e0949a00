''' <summary>
''' Holds one flat record of auto-implemented properties with no logic of its own: a first group of
''' cartera identity and text fields, then a second group of per-line fields such as provider,
''' quantities, article and prices.
''' </summary>
Public Class CarterasJoinLineasSQL

#Region "PROPIEDADES"
    Property IdCartera As Integer
    Property NumeroCartera As Integer
    Property NombreCartera As String
    Property Caracteristicas As String
    Property ListasInteractivas As String
    Property Proveedores As String
    Property Laboratorios As String
    Property Familias As String
    Property Categorias As String

    Property NumeroLinea As Integer
    Property IdProveedor As Integer
    Property CodProveedor As Integer
    Property NombreProveedor As String
    Property Cantidad As Integer
    Property Retenido As Integer
    Property CNArticulo As String
    Property Denominacion As String
    Property PVP As Decimal
    ''' <summary>
    ''' Stored exactly as assigned; nothing here derives it from PVP and Cantidad, so keeping the
    ''' two consistent is up to whoever fills the record.
    ''' </summary>
    Property PVPTotal As Decimal

#End Region
End Class
