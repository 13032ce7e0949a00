''' <summary>
''' Header written at the top of every export file. UDataExtractor fills it from the marketplace
''' data and the pharmacy before the items are read.
''' </summary>
Public MustInherit Class FicheroCabecera
    Public Property Nombre_pack As String
    Public Property Fecha_renov As String
    Public Property Fecha As String
    Public Property Tipo As String
    Public Property NIF As String
    Public Property CP As String
End Class
